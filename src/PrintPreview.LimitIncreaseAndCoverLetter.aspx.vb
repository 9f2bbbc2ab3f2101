Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Globalization
Imports System.IO
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.Text

Partial Class Assessment_PrintPreview
    Inherits System.Web.UI.Page

#Region "Load Assessment Limit IncreaseReport"

    Private Sub LoadAssessmentLimitIncrease(ByVal Type As String)
        Dim oFunction As GenFunction = New GenFunction
        Dim PAssBO As PAssessmentBLL = New PAssessmentBLL
        Dim lstrTemplate As String = ""
        Dim ldtbList As DataTable = New DataTable
        Dim lSBFields As StringBuilder = New StringBuilder
        lSBFields.Append("")
        Try
            oFunction.CheckSession()
            spTitle.InnerText = "Patient Assessment"
            Dim mstrHtmlFolderPath As String = Server.MapPath("~") & "\html\"
            Dim objfStream As StreamReader
            Dim ofile_def As FileInfo
            ofile_def = New FileInfo(mstrHtmlFolderPath & "AssessmentIncreaseReport.htm")
            objfStream = ofile_def.OpenText
            ' The template is HTML-decoded before any value is put into it, so entity-encoded
            ' tokens become literal placeholders such as [Heading]. Values inserted afterwards are
            ' HtmlEncoded and stay encoded because no later decode runs.
            lstrTemplate = Server.HtmlDecode(objfStream.ReadToEnd)
            objfStream.Close()

            oFunction.HospitalInformation(lstrTemplate)
            lstrTemplate = lstrTemplate.Replace("[Heading]", "Assessment Limit Increase Report")
            ' With a custom format, "/" is the culture's date separator. InvariantCulture keeps it
            ' as "/" on any server culture.
            lstrTemplate = lstrTemplate.Replace("[CurDate]", DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            Dim oUBO As UserProfileBLL = New UserProfileBLL
            Dim ldtb As DataTable = oUBO.GetDatatable()
            ' Looks up the display name of the logged-in user in the full user table. If no row
            ' has that UserCode, indexing (0) throws, and the Catch block logs it and shows the
            ' error script.
            Dim lOUser = ldtb.Select("[UserCode]='" & Session("UserCode") & "'")(0)("UserName")
            lstrTemplate = lstrTemplate.Replace("[EnterBy]", Server.HtmlEncode(lOUser.ToString()))
            ' The first optional argument is left out, so only the session's hospital code narrows
            ' the list. A missing "HoCode" in session throws here and ends in the Catch block.
            ldtbList = PAssBO.GetFinalAssessmentOfInPatients(, Session("HoCode").ToString().Trim())
            If ldtbList.Rows.Count > 0 Then

                lSBFields.AppendLine("<table  class='TableData CommonTable' style='width:100%;'>")
                lSBFields.AppendLine("<tr>")
                lSBFields.AppendLine("<th  align='left'>Sl#</th>")
                lSBFields.AppendLine("<th  align='left'>Patient#</th>")
                lSBFields.AppendLine("<th  align='left'>Patient Name</th>")
                lSBFields.AppendLine("<th  align='left'>Ip#</th>")
                lSBFields.AppendLine("<th  align='left'>Assessment#</th>")
                lSBFields.AppendLine("<th  align='left'>Ass. Status</th>")
                lSBFields.AppendLine("<th  align='left'>Room Category</th>")
                lSBFields.AppendLine("<th style='text-align: right;'  align='right'>Ass. Total</th>")
                ' Type chooses the comparison. "CA" (after trimming) compares against the
                ' assessment's estimated amount. Any other value, including empty, compares
                ' against the insurer or corporate approval amount.
                If Type.Trim = "CA" Then
                    lSBFields.AppendLine("<th style='text-align: right;'  align='right'>Ass. Estimated Amount</th>")
                Else
                    lSBFields.AppendLine("<th style='text-align: right;'  align='right'>Approved Amount</th>")
                End If
                lSBFields.AppendLine("<th style='text-align: right;'  align='right'>Current Approximate Amount</th>")
                lSBFields.AppendLine("</tr>")
                Dim I As Integer = 0
                Dim lngApproxAmount As Long
                ' The [SubHead] text is set inside each branch so it matches the column chosen
                ' above.
                If Type.Trim = "CA" Then
                    lstrTemplate = lstrTemplate.Replace("[SubHead]", "Based on probable amount in hospital by doctor")

                    For Each dr As DataRow In ldtbList.Rows
                        ' The approximate amount is worked out for each in-patient up to the
                        ' current moment, so the same report can list different patients on
                        ' different days.
                        lngApproxAmount = PAssBO.GetApproxAmountUptoDate(dr("IP_NO").ToString().Trim(), DateTime.Now, Session("HoCode"))
                        ' Lists cash patients whose estimate has been overtaken by the running
                        ' amount. For example, an estimate of 50000 against an approximate 62000
                        ' with PAC_PAYCASH "Y" is listed, while an estimate of 70000 against 62000
                        ' is not.
                        If dr("PAN_ESTAMOUNT") < lngApproxAmount And dr("PAC_PAYCASH") = "Y" Then
                            I += 1

                            lSBFields.AppendLine("<tr>")
                            lSBFields.AppendLine("<td  align='left'>" & I & "</td>")
                            lSBFields.AppendLine("<td  align='left'>" & Server.HtmlEncode(dr("PT_NO").ToString()) & "</td>")
                            lSBFields.AppendLine("<td  align='left'>" & Server.HtmlEncode(dr("PTC_PTNAME").ToString()) & "</td>")
                            lSBFields.AppendLine("<td  align='left'>" & Server.HtmlEncode(dr("IP_NO").ToString()) & "</td>")
                            lSBFields.AppendLine("<td  align='left'>" & Server.HtmlEncode(dr("PAN_CODE").ToString()) & "</td>")
                            ' PAC_ASSESSMENTPENDING "Y" prints Pending. Any other value prints
                            ' Completed.
                            lSBFields.AppendLine("<td  align='left'>" & IIf(dr("PAC_ASSESSMENTPENDING") = "Y", "Pending", "Completed") & "</td>")
                            lSBFields.AppendLine("<td  align='left'>" & Server.HtmlEncode(dr("RCC_DESC").ToString()) & "</td>")
                            ' PAN_TOTAL and PAN_ESTAMOUNT are written as stored, without the
                            ' "0.00" formatting, so their decimals follow the data.
                            lSBFields.AppendLine("<td  align='right'>" & dr("PAN_TOTAL") & "</td>")
                            lSBFields.AppendLine("<td  align='right'>" & dr("PAN_ESTAMOUNT") & "</td>")
                            lSBFields.AppendLine("<td  align='right'>" & lngApproxAmount & "</td>")
                            lSBFields.AppendLine("</tr>")
                        End If
                    Next
                Else
                    lstrTemplate = lstrTemplate.Replace("[SubHead]", "Based on probable amount in hospital by corporate or insurance approval Amount")
                    Dim dblApprovalAmount As Double
                    For Each dr As DataRow In ldtbList.Rows
                        ' A DBNull approval amount becomes 0, which the check below then excludes.
                        dblApprovalAmount = IIf(IsDBNull(dr("PAN_APPROVALAMT")), 0, dr("PAN_APPROVALAMT"))
                        lngApproxAmount = PAssBO.GetApproxAmountUptoDate(dr("IP_NO").ToString().Trim(), DateTime.Now, Session("HoCode"))
                        ' Only non-cash patients with a positive approval below the running amount
                        ' are listed. For example, an approval of 40000 against an approximate
                        ' 45000 is listed, while a row with no approval (0) never is.
                        If dblApprovalAmount > 0 AndAlso dblApprovalAmount < lngApproxAmount And dr("PAC_PAYCASH") <> "Y" Then
                            I += 1
                            lSBFields.AppendLine("<tr>")
                            lSBFields.AppendLine("<td  align='left'>" & I & "</td>")
                            lSBFields.AppendLine("<td  align='left'>" & Server.HtmlEncode(dr("PT_NO").ToString()) & "</td>")
                            lSBFields.AppendLine("<td  align='left'>" & Server.HtmlEncode(dr("PTC_PTNAME").ToString()) & "</td>")
                            lSBFields.AppendLine("<td  align='left'>" & Server.HtmlEncode(dr("IP_NO").ToString()) & "</td>")
                            lSBFields.AppendLine("<td  align='left'>" & Server.HtmlEncode(dr("PAN_CODE").ToString()) & "</td>")
                            lSBFields.AppendLine("<td  align='left'>" & IIf(dr("PAC_ASSESSMENTPENDING") = "Y", "Pending", "Completed") & "</td>")
                            lSBFields.AppendLine("<td  align='left'>" & Server.HtmlEncode(dr("RCC_DESC").ToString()) & "</td>")
                            lSBFields.AppendLine("<td  align='right'>" & dr("PAN_TOTAL") & "</td>")
                            lSBFields.AppendLine("<td  align='right'>" & dr("PAN_APPROVALAMT") & "</td>")
                            lSBFields.AppendLine("<td  align='right'>" & lngApproxAmount & "</td>")
                            lSBFields.AppendLine("</tr>")
                        End If
                    Next
                End If
                lSBFields.AppendLine("</table>")
                ' The whole table, header included, replaces the single [Report] token.
                lstrTemplate = lstrTemplate.Replace("[Report]", lSBFields.ToString())
            Else
                ' With no rows from the data layer, both tokens are blanked so no placeholder text
                ' reaches the printout.
                lstrTemplate = lstrTemplate.Replace("[Report]", "")
                lstrTemplate = lstrTemplate.Replace("[SubHead]", "")
            End If
            ' The print area is filled only at the end. An exception earlier leaves it unassigned.
            PrintAreaDiv.InnerHtml = lstrTemplate
            PrintAreaDiv.Visible = True
        Catch ex As Exception
            ' The log records the method name, the message and the raw request URL. The exception
            ' is not rethrown, and the user sees only the generic ShowError script.
            oFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex)
            RunScript("ShowError('Error','Something Wrong Happens ')", True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the credit limit report from the same template as the assessment increase report. It
    ''' lists every row returned for the session's hospital, showing the customer and credit limit
    ''' instead of the room category and running amount.
    ''' </summary>
    Private Sub LoadAssessmentCreditLimitIncrease()
        Dim oFunction As GenFunction = New GenFunction
        Dim PAssBO As PAssessmentBLL = New PAssessmentBLL
        Dim lstrTemplate As String = ""
        Dim ldtbList As DataTable = New DataTable
        Dim lSBFields As StringBuilder = New StringBuilder
        lSBFields.Append("")
        Try
            oFunction.CheckSession()
            spTitle.InnerText = "Patient Assessment"
            Dim mstrHtmlFolderPath As String = Server.MapPath("~") & "\html\"
            Dim objfStream As StreamReader
            Dim ofile_def As FileInfo
            ofile_def = New FileInfo(mstrHtmlFolderPath & "AssessmentIncreaseReport.htm")
            objfStream = ofile_def.OpenText
            lstrTemplate = Server.HtmlDecode(objfStream.ReadToEnd)
            objfStream.Close()

            oFunction.HospitalInformation(lstrTemplate)
            ' Only the heading differs from the other report. The template file is shared.
            lstrTemplate = lstrTemplate.Replace("[Heading]", "Credit Limit Increase Report")
            lstrTemplate = lstrTemplate.Replace("[CurDate]", DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            Dim oUBO As UserProfileBLL = New UserProfileBLL
            Dim ldtb As DataTable = oUBO.GetDatatable()
            Dim lOUser = ldtb.Select("[UserCode]='" & Session("UserCode") & "'")(0)("UserName")
            lstrTemplate = lstrTemplate.Replace("[EnterBy]", Server.HtmlEncode(lOUser.ToString()))
            ' This report has no subheading, so [SubHead] is cleared before any row is read.
            lstrTemplate = lstrTemplate.Replace("[SubHead]", "")
            ldtbList = PAssBO.GetCreditLimitIncreaseList(, Session("HoCode").ToString().Trim())
            If ldtbList.Rows.Count > 0 Then

                lSBFields.AppendLine("<table  class='TableData CommonTable' style='width:100%;'>")
                lSBFields.AppendLine("<tr>")
                lSBFields.AppendLine("<th  align='left'>Sl#</th>")
                lSBFields.AppendLine("<th  align='left'>Patient#</th>")
                lSBFields.AppendLine("<th  align='left'>Patient Name</th>")
                lSBFields.AppendLine("<th  align='left'>Ip#</th>")
                lSBFields.AppendLine("<th  align='left'>Assessment#</th>")
                lSBFields.AppendLine("<th  align='left'>Ass. Status</th>")
                lSBFields.AppendLine("<th  align='left'>Customer</th>")
                lSBFields.AppendLine("<th style='text-align: right;'  align='right'>Ass. Total</th>")
                lSBFields.AppendLine("<th style='text-align: right;'  align='right'>Ass. Estimated Amount</th>")
                lSBFields.AppendLine("<th style='text-align: right;'  align='right'>Credit Limit</th>")
                lSBFields.AppendLine("</tr>")
                Dim I As Integer = 0

                ' Unlike the increase report, no filter applies here. Every returned row gets a
                ' serial number and a line.
                For Each dr As DataRow In ldtbList.Rows
                    I += 1
                    lSBFields.AppendLine("<tr>")
                    lSBFields.AppendLine("<td  align='left'>" & I & "</td>")
                    lSBFields.AppendLine("<td  align='left'>" & Server.HtmlEncode(dr("PT_NO").ToString()) & "</td>")
                    lSBFields.AppendLine("<td  align='left'>" & Server.HtmlEncode(dr("PTC_PTNAME").ToString()) & "</td>")
                    lSBFields.AppendLine("<td  align='left'>" & Server.HtmlEncode(dr("IP_NO").ToString()) & "</td>")
                    lSBFields.AppendLine("<td  align='left'>" & Server.HtmlEncode(dr("PAN_CODE").ToString()) & "</td>")
                    lSBFields.AppendLine("<td  align='left'>" & IIf(dr("PAC_ASSESSMENTPENDING") = "Y", "Pending", "Completed") & "</td>")
                    lSBFields.AppendLine("<td  align='left'>" & Server.HtmlEncode(dr("CUC_NAME").ToString()) & "</td>")
                    lSBFields.AppendLine("<td  align='right'>" & dr("PAN_TOTAL") & "</td>")
                    lSBFields.AppendLine("<td  align='right'>" & dr("PAN_ESTAMOUNT") & "</td>")
                    ' CREDIT_LIMIT is printed as stored, with no number formatting.
                    lSBFields.AppendLine("<td  align='right'>" & dr("CREDIT_LIMIT") & "</td>")
                    lSBFields.AppendLine("</tr>")
                Next
                lSBFields.AppendLine("</table>")
                lstrTemplate = lstrTemplate.Replace("[Report]", lSBFields.ToString())
                lstrTemplate = lstrTemplate.Replace("[SubHead]", "")
            Else
                lstrTemplate = lstrTemplate.Replace("[Report]", "")
                lstrTemplate = lstrTemplate.Replace("[SubHead]", "")
            End If
            PrintAreaDiv.InnerHtml = lstrTemplate
            PrintAreaDiv.Visible = True
        Catch ex As Exception
            oFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex)
            RunScript("ShowError('Error','Something Wrong Happens ')", True)
        End Try
    End Sub
#End Region

#Region "Cover Letter for Insurance/TPA approval"
    ''' <summary>
    ''' Fills the insurance/TPA cover letter template for the assessment given by the "PanNo"
    ''' request value. It inserts patient, diagnosis, surgery, stay, admission date and estimated
    ''' amount, and falls back to underscore blanks where data is empty.
    ''' </summary>
    Private Sub LoadCoverLetter()
        Dim oFunction As GenFunction = New GenFunction
        Dim PAssBO As PAssessmentBLL = New PAssessmentBLL
        Dim PAssDto As PAssessmentDto = New PAssessmentDto
        Dim criteria As New Criteria
        Dim lstrTemplate As String = ""
        Try
            oFunction.CheckSession()
            Dim mstrHtmlFolderPath As String = Server.MapPath("~") & "\html\"
            Dim objfStream As StreamReader
            Dim ofile_def As FileInfo
            ' Uses a different template from the reports, with an ".html" extension.
            ofile_def = New FileInfo(mstrHtmlFolderPath & "PatientAssessmentInsCoverLetter.html")
            objfStream = ofile_def.OpenText
            lstrTemplate = Server.HtmlDecode(objfStream.ReadToEnd)
            objfStream.Close()
            oFunction.HospitalInformation(lstrTemplate)
            Dim strAdmDate, strAdminReason, strSurgName As String
            ' The lookup is by the assessment code from the request alone.
            criteria.Add("AssessmentCode", "=", Request("PanNo"))
            PAssDto = PAssBO.GetPatientAssessment(criteria)
            ' When no assessment is found, nothing is replaced, and the letter shows the template
            ' with its placeholders as literal text.
            If Not IsNothing(PAssDto) Then
                lstrTemplate = lstrTemplate.Replace("[PatientName]", Server.HtmlEncode(PAssDto.PtName))
                lstrTemplate = lstrTemplate.Replace("[PatNo]", Server.HtmlEncode(PAssDto.Pt_No))
                lstrTemplate = lstrTemplate.Replace("[IpNo]", Server.HtmlEncode(PAssDto.Ip_No))
                ' An empty informer/relative name leaves a line of underscores for filling in by
                ' hand.
                If PAssDto.RINAME.Trim.Length > 0 Then
                    lstrTemplate = lstrTemplate.Replace("[Relative]", Server.HtmlEncode(PAssDto.RINAME))
                Else
                    lstrTemplate = lstrTemplate.Replace("[Relative]", "________________________________")
                End If

                Dim ldtbDiag As DataTable = New DataTable
                ' For reason codes "AD" or "SR" with no IP number yet, diagnoses come from the
                ' out-patient record by patient number. Every other case reads in-patient
                ' diagnoses by IP number. Both are limited to the assessing doctor's code.
                If (PAssDto.ASSREASONCODE.Trim = "AD" Or PAssDto.ASSREASONCODE.Trim = "SR") And PAssDto.Ip_No.Trim.Length <= 0 Then
                    ldtbDiag = PAssBO.GetOPDiagnosis(PAssDto.Pt_No, PAssDto.DOCODE)
                Else
                    ldtbDiag = PAssBO.GetIPDiagnosis(PAssDto.Ip_No, PAssDto.DOCODE)
                End If
                strAdminReason = ""
                ' Each diagnosis is encoded and followed by a comma. The trailing comma is trimmed
                ' below, so "Fever,Cough," becomes "Fever,Cough".
                For Each drDiag In ldtbDiag.Rows
                    strAdminReason = strAdminReason & Server.HtmlEncode(drDiag("ICC_DESC").ToString()) & ","
                Next
                If strAdminReason.Trim.Length > 0 Then
                    lstrTemplate = lstrTemplate.Replace("[AdmnReason]", strAdminReason.TrimEnd(","))
                Else
                    lstrTemplate = lstrTemplate.Replace("[AdmnReason]", "______________________________________")
                End If
                strSurgName = ""
                ' Surgery names are joined the same way. With no surgeries, the string stays empty
                ' and the blank line is used.
                For Each OSurg As AssessmentSurgeryDto In PAssDto.AssSurgeryDtoList
                    strSurgName &= Server.HtmlEncode(OSurg.SurgeryDesc) & ","

                Next
                If strSurgName.Trim.Length > 0 Then
                    lstrTemplate = lstrTemplate.Replace("[SurgName]", strSurgName.Trim.TrimEnd(","))
                Else
                    lstrTemplate = lstrTemplate.Replace("[SurgName]", "_________________________________________")
                End If
                ' Room days are inserted as stored, with no suffix or formatting.
                lstrTemplate = lstrTemplate.Replace("[StayDuration]", PAssDto.PNROOMDAYS)
                strAdmDate = "__________"
                ' An unset admission date equals the default date and keeps the underscore blank
                ' instead of printing 01/01/0001.
                If PAssDto.EXADMDATE <> Nothing Then
                    strAdmDate = PAssDto.EXADMDATE.Date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                End If
                lstrTemplate = lstrTemplate.Replace("[Admndate]", strAdmDate)
                ' The figure is shown with two decimals without grouping, so 125000 becomes
                ' "125000.00". The same stored amount is passed for the words line.
                lstrTemplate = lstrTemplate.Replace("[AssessmentAmount]", Format(Convert.ToDouble(PAssDto.ESTAMOUNT), "0.00"))
                lstrTemplate = lstrTemplate.Replace("[AmountWords]", NumberToWords(PAssDto.ESTAMOUNT))
                lstrTemplate = lstrTemplate.Replace("[CurentDate]", DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))

            End If
            ' The template is shown even when no assessment was found.
            PrintAreaDiv.InnerHtml = lstrTemplate
            PrintAreaDiv.Visible = True
        Catch ex As Exception
            oFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex)
            RunScript("ShowError('Error','Something Wrong Happens ')", True)
        End Try
    End Sub
#End Region
End Class
