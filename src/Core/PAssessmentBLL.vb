Imports Cylaza.Sysatro.CAS.Domain

Namespace Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' Patient assessments, and the in-patient bills and diagnoses that their printouts read.
    ''' </summary>
    Public Class PAssessmentBLL

        ''' <summary>
        ''' Final assessments of the admitted (not discharged) patients of a branch.
        ''' </summary>
        Private Const FinalAssessmentsOfInPatients As String = " FROM PASSESSMENT A JOIN INPATIENT I ON I.IP_NO = A.IP_NO JOIN PATIENT P ON P.PT_NO = I.PT_NO" &
            " LEFT JOIN ROOM_CATEGORY R ON R.RC_CODE = A.RC_CODE LEFT JOIN CUSTOMER C ON C.CU_CODE = I.CU_CODE" &
            " WHERE A.FINAL_ASSESSMENT = 'Y' AND I.IPD_DISCHARGE IS NULL AND I.HO_CODE = @p0"

        Private Const AdvanceCategories As String = "('IP Advance Receipt Details', 'IP Advance Refund Details')"

        Public Function GetPatientAssessment(ByVal criteria As Criteria) As PAssessmentDto
            Dim values As New List(Of Object)
            Dim dtAssessment As DataTable = GetTable("SELECT A.*, P.PTC_PTNAME AS PtName, D.DOCNAME, A.DO_CODE AS DOCODE, R.RCC_DESC AS ROOMCATEGORY" &
                " FROM PASSESSMENT A LEFT JOIN PATIENT P ON P.PT_NO = A.PT_NO LEFT JOIN DOCTOR D ON D.DO_CODE = A.DO_CODE" &
                " LEFT JOIN ROOM_CATEGORY R ON R.RC_CODE = A.RC_CODE WHERE 1 = 1" & criteria.ToSql("A.", values), values.ToArray)
            If dtAssessment.Rows.Count = 0 Then Return New PAssessmentDto
            Dim objDto As PAssessmentDto = FillDto(Of PAssessmentDto)(dtAssessment.Rows(0))
            objDto.AssSurgeryDtoList = GetList(Of AssessmentSurgeryDto)("SELECT * FROM PASSESSMENT_SURGERY WHERE AssessmentCode = @p0 ORDER BY rowid", objDto.AssessmentCode)
            objDto.AssInvestDtoList = GetList(Of AssessmentInvestigationDto)("SELECT * FROM PASSESSMENT_INVESTIGATION WHERE AssessmentCode = @p0 ORDER BY rowid", objDto.AssessmentCode)
            objDto.AssRoomDtoList = GetList(Of AssessmentRoomsDto)("SELECT * FROM PASSESSMENT_ROOM WHERE AssessmentCode = @p0 ORDER BY rowid", objDto.AssessmentCode)
            Return objDto
        End Function

        ''' <summary>
        ''' The first argument is blank at every call and is not used; strWhere is appended to the
        ''' query as given.
        ''' </summary>
        Public Function GetInsurenceSchemes(ByVal strCode As String, ByVal strWhere As String) As DataTable
            Return GetTable("SELECT SC_CODE, SCC_DESC FROM SCHEME WHERE 1 = 1 " & strWhere)
        End Function

        Public Function GetSavedAllRomCategoryWiseRateDetails(ByVal strAssessmentCode As String) As DataTable
            Return GetTable("SELECT R.RCC_DESC, S.ARN_TOTALAMT FROM PASSESSMENT_RATE S JOIN ROOM_CATEGORY R ON R.RC_CODE = S.RC_CODE WHERE S.AssessmentCode = @p0 ORDER BY S.rowid", strAssessmentCode)
        End Function

        Public Function GetPatientType(ByVal strPtCode As String) As String
            Dim dtType As DataTable = GetTable("SELECT PTC_DESC FROM PATIENT_TYPE WHERE PTCODE = @p0", strPtCode)
            Return If(dtType.Rows.Count > 0, Convert.ToString(dtType.Rows(0)("PTC_DESC")), "")
        End Function

        ''' <summary>
        ''' DateDif is the days of stay so far. The first and last arguments are blank at every call
        ''' and are not used.
        ''' </summary>
        Public Function GetFinalAssessmentOfInPatients(Optional ByVal strPtNo As String = "", Optional ByVal strHoCode As String = "", Optional ByVal strIpNo As String = "") As DataTable
            Return GetTable("SELECT I.PT_NO, P.PTC_PTNAME, I.IP_NO, A.AssessmentNo AS PAC_ASSMENTNO, A.AssessmentCode AS PAN_CODE, A.ASSESSMENTPENDING AS PAC_ASSESSMENTPENDING," &
                " A.PAYCASH AS PAC_PAYCASH, R.RCC_DESC, A.PNROOMDAYS AS PAN_PNROOMDAYS, A.APPROVALDAY AS PAN_APPROVALDAY," &
                " CAST(julianday(date('now', 'localtime')) - julianday(date(I.IPD_FROM)) AS INTEGER) AS DateDif," &
                " A.ESTAMOUNT AS PAN_ESTAMOUNT, A.APPROVALAMT AS PAN_APPROVALAMT, A.TOTAL AS PAN_TOTAL" & FinalAssessmentsOfInPatients & " ORDER BY I.IP_NO", strHoCode)
        End Function

        ''' <summary>
        ''' The charges of the admission billed up to that date, less their discounts; advance
        ''' receipts and refunds are not charges.
        ''' </summary>
        Public Function GetApproxAmountUptoDate(ByVal strIpNo As String, ByVal dtUpto As Date, ByVal hoCode As Object) As Decimal
            Return Convert.ToDecimal(GetTable("SELECT IFNULL(SUM(D.ITN_AMOUNT - IFNULL(D.ITN_DISAMOUNT, 0)), 0) FROM IP_BILL_DETAIL D JOIN INPATIENT I ON I.IP_NO = D.IP_NO" &
                " WHERE D.IP_NO = @p0 AND date(D.BMD_DATE) <= @p1 AND I.HO_CODE = @p2 AND D.PC_DESCRIPTION NOT IN " & AdvanceCategories,
                strIpNo, dtUpto.ToString("yyyy-MM-dd"), Convert.ToString(hoCode).Trim).Rows(0)(0))
        End Function

        ''' <summary>
        ''' Final assessments of the branch's admitted credit patients whose estimate passed the
        ''' admission's credit limit. The first argument is blank at every call and is not used.
        ''' </summary>
        Public Function GetCreditLimitIncreaseList(Optional ByVal strPtNo As String = "", Optional ByVal strHoCode As String = "") As DataTable
            Return GetTable("SELECT I.PT_NO, P.PTC_PTNAME, I.IP_NO, A.AssessmentCode AS PAN_CODE, A.ASSESSMENTPENDING AS PAC_ASSESSMENTPENDING, C.CUC_NAME," &
                " A.TOTAL AS PAN_TOTAL, A.ESTAMOUNT AS PAN_ESTAMOUNT, I.CREDIT_LIMIT" & FinalAssessmentsOfInPatients &
                " AND C.CU_CODE IS NOT NULL AND A.ESTAMOUNT > I.CREDIT_LIMIT ORDER BY I.IP_NO", strHoCode)
        End Function

        Public Function GetOPDiagnosis(ByVal strPtNo As String, ByVal strDoCode As String) As DataTable
            Return GetTable("SELECT C.ICC_DESC FROM PATIENT_DIAGNOSIS G JOIN ICD C ON C.ICD_CODE = G.ICD_CODE WHERE G.PT_NO = @p0 AND G.IP_NO IS NULL AND G.DO_CODE = @p1 ORDER BY G.VSD_DATE", strPtNo, strDoCode)
        End Function

        Public Function GetIPDiagnosis(ByVal strIpNo As String, ByVal strDoCode As String) As DataTable
            Return GetTable("SELECT C.ICC_DESC FROM PATIENT_DIAGNOSIS G JOIN ICD C ON C.ICD_CODE = G.ICD_CODE WHERE G.IP_NO = @p0 AND G.DO_CODE = @p1 ORDER BY G.VSD_DATE", strIpNo, strDoCode)
        End Function

        ''' <summary>
        ''' The approximate bill's header. The first two arguments are blank at every call and are
        ''' not used.
        ''' </summary>
        Public Function GetApproxCalculationDataView(ByVal strPtNo As String, ByVal strHoCode As String, ByVal strIpNo As String) As DataTable
            Return GetTable("SELECT I.IPD_FROM, B.IPD_UPTO, I.PT_NO, I.IP_NO, D.DOCNAME AS DOCTOR, D.DPC_DESC, B.IPN_NETAMT, B.IPN_GROSS, B.IPN_OTHER, B.IPN_TOTCOPAYMENT," &
                " B.IPN_ADVANCE, B.IPN_PTPAYABLE, B.IPN_NONINSURED, B.IPN_CREDIT, U.UserName AS usc_name, B.IPN_DISCOUNT, C.CUC_NAME" &
                " FROM IP_BILL B JOIN INPATIENT I ON I.IP_NO = B.IP_NO LEFT JOIN DOCTOR D ON D.DO_CODE = I.DO_CODE" &
                " LEFT JOIN USERS U ON U.UserCode = B.UserCode LEFT JOIN CUSTOMER C ON C.CU_CODE = I.CU_CODE WHERE B.IP_NO = @p0", strIpNo)
        End Function

        Public Function GetIpDetails(ByVal strIpNo As String) As DataTable
            Return GetTable("SELECT I.BDC_NO, T.PTC_DESC, I.IPC_MLC, P.PTC_PTNAME AS name, I.IPC_PRADD1, I.IPC_PRADD2, I.IPC_PRADD3 AS address" &
                " FROM INPATIENT I JOIN PATIENT P ON P.PT_NO = I.PT_NO LEFT JOIN PATIENT_TYPE T ON T.PTCODE = I.PTCODE WHERE I.IP_NO = @p0", strIpNo)
        End Function

        ''' <summary>
        ''' The approximate bill's lines, advance receipts and refunds among them.
        ''' </summary>
        Public Function GetApproxCalculationDetailDataView(ByVal strIpNo As String) As DataTable
            Return GetTable("SELECT PC_DESCRIPTION, MOC_CODE, ITC_DESC, BMD_DATE, ORDERNO, QTY, ITN_RATE, ITN_AMOUNT, ITN_DISAMOUNT, RPC_SCHEME FROM IP_BILL_DETAIL WHERE IP_NO = @p0 ORDER BY rowid", strIpNo)
        End Function

    End Class

End Namespace
