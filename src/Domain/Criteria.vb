Imports System.Text

Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' The conditions of a BLL query's WHERE clause: each a column, an operator and a value. An
    ''' empty Criteria selects all rows.
    ''' </summary>
    Public Class Criteria
        Private ReadOnly mConditions As New List(Of String())

        ''' <summary>
        ''' The last argument is blank at every call and is not used.
        ''' </summary>
        Public Sub Add(ByVal strField As String, ByVal strOperator As String, ByVal strValue As String, Optional ByVal strJoin As String = "")
            mConditions.Add(New String() {strField, strOperator, strValue})
        End Sub

        ''' <summary>
        ''' Returns " AND column op @pN" for each condition, the column under the given table alias;
        ''' each value is added to values as the parameter @pN.
        ''' </summary>
        Friend Function ToSql(ByVal strAlias As String, ByVal values As List(Of Object)) As String
            Dim sbWhere As New StringBuilder
            For Each condition As String() In mConditions
                sbWhere.Append(" AND " & strAlias & condition(0) & " " & condition(1) & " @p" & values.Count)
                values.Add(condition(2))
            Next
            Return sbWhere.ToString
        End Function
    End Class

End Namespace
