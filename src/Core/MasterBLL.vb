Imports Cylaza.Sysatro.CAS.Domain

Namespace Cylaza.Sysatro.CAS.Core

    Public Class PatientBLL
        ''' <summary>
        ''' The registered patient, with PtAge in whole years. The other four arguments are blank at
        ''' every call and are not used.
        ''' </summary>
        Public Function GetPatientById(ByVal strPtNo As String, ByVal strA As String, ByVal strB As String, ByVal strC As String, ByVal strD As String) As DataTable
            Return GetTable("SELECT P.*, CAST((julianday('now', 'localtime') - julianday(P.PTD_DOB)) / 365.25 AS INTEGER) AS PtAge FROM PATIENT P WHERE P.PT_NO = @p0", strPtNo)
        End Function
    End Class

    Public Class InPatientBLL
        ''' <summary>
        ''' All diagnoses on the patient's record, oldest first.
        ''' </summary>
        Public Function GetNSDiagnosisList(ByVal strPtNo As String) As DataTable
            Return GetTable("SELECT D.DOCNAME, C.ICC_DESC AS DIAGNOSIS, G.ICD_CODE, G.STATUS, G.VSD_DATE FROM PATIENT_DIAGNOSIS G JOIN ICD C ON C.ICD_CODE = G.ICD_CODE" &
                " LEFT JOIN DOCTOR D ON D.DO_CODE = G.DO_CODE WHERE G.PT_NO = @p0 ORDER BY G.VSD_DATE", strPtNo)
        End Function
    End Class

    Public Class UserProfileBLL
        ''' <summary>
        ''' All users. The argument is blank at every call and is not used.
        ''' </summary>
        Public Function GetDatatable(Optional ByVal strFilter As String = "") As DataTable
            Return GetTable("SELECT UserCode, UserName FROM USERS")
        End Function
    End Class

    Public Class ParameterSettingsBLL
        Public Function RetrieveparamData(ByVal strHoCode As String) As DataTable
            Return GetTable("SELECT IPN_BILLFORM FROM PARAMETER_SETTINGS WHERE HO_CODE = @p0", strHoCode)
        End Function
    End Class

    Public Class HospitalBLL
        Public Function Retrieve(ByVal criteria As Criteria) As List(Of HospitalDto)
            Dim values As New List(Of Object)
            Return GetList(Of HospitalDto)("SELECT * FROM HOSPITAL WHERE 1 = 1" & criteria.ToSql("", values) & " ORDER BY HospitalCode", values.ToArray)
        End Function
    End Class

    Public Class PharmacyStoreBLL
        Public Function GetCurrency() As DataTable
            Return GetTable("SELECT CURRANCY, COINNOTATION FROM CURRENCY")
        End Function
    End Class

End Namespace
