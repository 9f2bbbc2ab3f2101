Imports System.Configuration
Imports System.Reflection
Imports Mono.Data.Sqlite

Namespace Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' Runs the BLL queries against the site's database, the connection string "CAS" of
    ''' Web.config.
    ''' </summary>
    Friend Module DataAccess

        ''' <summary>
        ''' Runs a query whose values are the parameters @p0, @p1, ... in order.
        ''' </summary>
        Friend Function GetTable(ByVal strSql As String, ByVal ParamArray values() As Object) As DataTable
            Dim dtResult As New DataTable
            Using con As New SqliteConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
                Using cmd As New SqliteCommand(strSql, con)
                    For i As Integer = 0 To values.Length - 1
                        cmd.Parameters.AddWithValue("@p" & i, values(i))
                    Next
                    Using adapter As New SqliteDataAdapter(cmd)
                        adapter.Fill(dtResult)
                    End Using
                End Using
            End Using
            Return dtResult
        End Function

        ''' <summary>
        ''' Copies each column of the row into the DTO property of the same name, ignoring case;
        ''' null columns leave the property as it was.
        ''' </summary>
        Friend Function FillDto(Of T As New)(ByVal drRow As DataRow) As T
            Dim dto As New T
            For Each col As DataColumn In drRow.Table.Columns
                Dim prop As PropertyInfo = GetType(T).GetProperty(col.ColumnName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If prop IsNot Nothing AndAlso Not IsDBNull(drRow(col)) Then
                    prop.SetValue(dto, Convert.ChangeType(drRow(col), prop.PropertyType), Nothing)
                End If
            Next
            Return dto
        End Function

        Friend Function GetList(Of T As New)(ByVal strSql As String, ByVal ParamArray values() As Object) As List(Of T)
            Return GetTable(strSql, values).Rows.Cast(Of DataRow).Select(Function(drRow) FillDto(Of T)(drRow)).ToList
        End Function

    End Module

End Namespace
