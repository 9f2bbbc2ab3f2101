' Builds printable HTML reports by loading a template from the site's html folder and replacing
' bracketed placeholders such as [Report] or [PatientName] with values read through the
' business-layer classes. LoadAssessmentStayIncrease reads the template and fills the hospital,
' heading, date and user fields. It then builds a table of inpatients whose current stay exceeds
' their assessed or approved room days, choosing between the two by the Type query value, and
' shows the result in PrintAreaDiv. PatientDetails fills patient placeholders in a template string
' passed by reference. Data values go through HtmlText before insertion, and RunScript sends
' client script, which is used here to report failures.
#Region "Namespce Referred"

Imports System
Imports System.Configuration.ConfigurationManager
Imports System.Data
Imports System.Web
Imports System.IO
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Services
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Common
Imports Cylaza.Mediware.CAS.Core
Imports System.Globalization
Imports CylazaFx40.Mediware.CAS.Common
Imports CylazaFx40.Mediware.CAS.Domain
Imports CylazaFx40.Mediware.CAS.Core
Imports System.Linq

#End Region

Partial Public Class Assessment_PrintPreview
    Inherits System.Web.UI.Page

#Region "Controls"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Registers a script block for the next response; when addScriptTag is set, the script is
    ''' wrapped in a jQuery document-ready handler so it runs after the page has loaded.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        If addScriptTag Then
            Script = "$(document).ready(function() {   " & Script & "});"
        End If
        ' The key joins a second-resolution timestamp with a Rnd value, so two blocks registered
        ' in the same second still get different keys and are both emitted.
        ScriptManager.RegisterClientScriptBlock(Me, [GetType](), DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
    End Sub

    ''' <summary>
    ''' Convert.ToString turns Nothing and DBNull into an empty string, so null columns print as
    ''' blanks, and HtmlEncode escapes markup characters before the value goes into the report HTML.
    ''' </summary>
    Private Function HtmlText(ByVal value As Object) As String
        Return HttpUtility.HtmlEncode(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' Replaces patient placeholders in _FileData using the first row returned for the PT_NO
    ''' request value. If no row is found, the placeholders are left as they are. The result is True
    ''' in both cases, so callers learn of problems only through exceptions.
    ''' </summary>
    Private Function PatientDetails(ByRef _FileData As String) As Boolean
        Dim PatientDetailsBLL As New PatientBLL
        Dim dtPatDetails As New DataTable
        dtPatDetails = PatientDetailsBLL.GetPatientById(Request("PT_NO"), "", "", "", "")
        If dtPatDetails.Rows.Count > 0 Then
            _FileData = _FileData.Replace("[CurDate]", Today.Date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            _FileData = _FileData.Replace("[PatientID]", HtmlText(CStr(dtPatDetails.Rows(0).Item("PT_NO"))))
            _FileData = _FileData.Replace("[PatientName]", HtmlText(CStr(dtPatDetails.Rows(0).Item("PTC_PTNAME"))))
            ' The comma is added only when both address parts are present. Otherwise
            ' DBNull.ToString gives an empty string, so only the part that exists is shown, e.g.
            ' LOADD1 "A" with a null LOADD2 gives "A".
            If Not IsDBNull(dtPatDetails.Rows(0).Item("PTC_LOADD1")) And Not IsDBNull(dtPatDetails.Rows(0).Item("PTC_LOADD2")) Then
                _FileData = _FileData.Replace("[Address1]", HtmlText(dtPatDetails.Rows(0).Item("PTC_LOADD1").ToString & "," & dtPatDetails.Rows(0).Item("PTC_LOADD2").ToString))
            Else
                _FileData = _FileData.Replace("[Address1]", HtmlText(dtPatDetails.Rows(0).Item("PTC_LOADD1").ToString & dtPatDetails.Rows(0).Item("PTC_LOADD2").ToString))
            End If
            If Not IsDBNull(dtPatDetails.Rows(0).Item("PTC_LOADD3")) And Not IsDBNull(dtPatDetails.Rows(0).Item("PTC_LOADD4")) Then
                _FileData = _FileData.Replace("[Address2]", HtmlText(dtPatDetails.Rows(0).Item("PTC_LOADD3").ToString & "," & dtPatDetails.Rows(0).Item("PTC_LOADD4").ToString))
            Else
                _FileData = _FileData.Replace("[Address2]", HtmlText(dtPatDetails.Rows(0).Item("PTC_LOADD3").ToString & dtPatDetails.Rows(0).Item("PTC_LOADD4").ToString))
            End If
            _FileData = _FileData.Replace("[Sex]", HtmlText(GetGender(CStr(dtPatDetails.Rows(0).Item("PTC_SEX")))))
            _FileData = _FileData.Replace("[Age]", HtmlText(dtPatDetails.Rows(0).Item("PtAge").ToString))
            Dim DOB As String
            ' A null birth date leaves [DOB] blank. A present one is formatted as dd/MM/yyyy with
            ' the invariant culture, so the output does not depend on the server's locale.
            If IsDBNull(dtPatDetails.Rows(0).Item("PTD_DOB")) Then
                DOB = ""
            Else
                DOB = CDate(dtPatDetails.Rows(0).Item("PTD_DOB")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
            End If
            _FileData = _FileData.Replace("[DOB]", DOB)
            _FileData = _FileData.Replace("[Home]", HtmlText(dtPatDetails.Rows(0).Item("PTC_LOPHONE").ToString))
            Dim IPPTType As String
            ' The patient type is looked up only when PTCODE is present, because CStr of a DBNull
            ' value would throw.
            If Not IsDBNull(dtPatDetails.Rows(0).Item("PTCODE")) Then
                IPPTType = (New PAssessmentBLL).GetPatientType(CStr(dtPatDetails.Rows(0).Item("PTCODE")))
                _FileData = _FileData.Replace("[PatType]", HtmlText(IPPTType))
            Else
                _FileData = _FileData.Replace("[PatType]", "")
            End If
            _FileData = _FileData.Replace("[Email]", HtmlText(dtPatDetails.Rows(0).Item("PTC_EMAIL").ToString))
            _FileData = _FileData.Replace("[Mobile]", HtmlText(dtPatDetails.Rows(0).Item("PTC_MOBILE").ToString))
            _FileData = _FileData.Replace("[Occupation]", HtmlText(dtPatDetails.Rows(0).Item("Occupation").ToString))
            _FileData = _FileData.Replace("[MStatus]", HtmlText(dtPatDetails.Rows(0).Item("MarritalStatus").ToString))
            _FileData = _FileData.Replace("[Religion]", HtmlText(dtPatDetails.Rows(0).Item("Religion").ToString))
            _FileData = _FileData.Replace("[Nationality]", HtmlText(dtPatDetails.Rows(0).Item("PTC_Nationality").ToString))
            _FileData = _FileData.Replace("[NextKin]", HtmlText(dtPatDetails.Rows(0).Item("NextOfKin").ToString))
            ' The leading comma is added only when both the next-of-kin name and the relation are
            ' non-empty, so the template reads "Name, Relation" and has no stray comma when either
            ' is missing.
            If dtPatDetails.Rows(0).Item("NextOfKin").ToString <> "" And dtPatDetails.Rows(0).Item("KinRelation").ToString <> "" Then
                _FileData = _FileData.Replace("[Relation]", ", " + HtmlText(dtPatDetails.Rows(0).Item("KinRelation").ToString))
            Else
                _FileData = _FileData.Replace("[Relation]", HtmlText(dtPatDetails.Rows(0).Item("KinRelation").ToString))
            End If
            _FileData = _FileData.Replace("[RegDate]", If(IsDBNull(dtPatDetails.Rows(0).Item("PTD_DATE")), "", CDate(dtPatDetails.Rows(0).Item("PTD_DATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)))
            _FileData = _FileData.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
            ' ProperCase capitalises the first letter of each word, e.g. "ADMIN USER" becomes
            ' "Admin User".
            _FileData = _FileData.Replace("[UserName]", HtmlText(StrConv(CStr(Session("UserName")), VbStrConv.ProperCase)))
        End If
        Return True
    End Function

    ''' <summary>
    ''' Left empty so that server controls can be rendered outside a server form without the page
    ''' raising its form check.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As System.Web.UI.Control)
    End Sub

    ''' <summary>
    ''' Builds a BoundField that uses the same alignment for the header and item cells. strFormat is
    ''' applied as the DataFormatString, and boolVisible hides the column when it is False.
    ''' </summary>
    Private Function CreateBoundField(ByVal strData As String, ByVal strHeader As String, ByVal strFormat As String, ByVal Align As HorizontalAlign, ByVal boolVisible As Boolean) As BoundField
        Dim bField As New BoundField
        bField.DataField = strData
        bField.HeaderText = strHeader
        bField.DataFormatString = strFormat
        bField.ItemStyle.HorizontalAlign = Align
        bField.HeaderStyle.HorizontalAlign = Align
        bField.Visible = boolVisible
        Return bField
    End Function

    ''' <summary>
    ''' Loads AssessmentIncreaseReport.htm, fills its placeholders and writes the finished HTML into
    ''' PrintAreaDiv. Any exception, including a missing template file, is logged and shown to the
    ''' user as a client-side error message.
    ''' </summary>
    Private Sub LoadAssessmentStayIncrease()
        Dim dtAssessment As New DataTable
        Dim strFileData As String = ""
        Dim objAssessmentBLL As PAssessmentBLL
        Dim sbReport As New StringBuilder
        Dim objGenFunction As New GenFunction
        objAssessmentBLL = New PAssessmentBLL
        sbReport.Append("")
        Try
            spTitle.InnerText = "Patient Assessment"
            Dim strPath As String = Server.MapPath("~") & "\html\"
            Dim fInfo As New FileInfo(strPath & "AssessmentIncreaseReport.htm")
            Dim sReader As StreamReader = fInfo.OpenText()
            ' The template is HTML-decoded before any replacement, so values that HtmlText has
            ' already encoded are inserted afterwards and are not decoded again.
            strFileData = Server.HtmlDecode(sReader.ReadToEnd())
            sReader.Close()
            objGenFunction.HospitalInformation(strFileData, "")
            strFileData = strFileData.Replace("[Heading]", "Assessment Stay Increase Report")
            strFileData = strFileData.Replace("[CurDate]", DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            Dim objUserProfileBLL As New UserProfileBLL
            Dim dtUsers As DataTable = objUserProfileBLL.GetDatatable("")
            ' Single quotes in the session user code are doubled so the value fits inside the
            ' DataTable.Select string literal. If no user matches, indexing (0) on the empty
            ' result throws, and the Catch block handles it.
            Dim objUserName As Object = dtUsers.Select("[UserCode]='" & Replace(CStr(Session("UserCode")), "'", "''") & "'")(0)("UserName")
            strFileData = strFileData.Replace("[EnterBy]", HtmlText(CStr(objUserName)))
            dtAssessment = objAssessmentBLL.GetFinalAssessmentOfInPatients("", Session("HoCode").ToString().Trim(), "")
            If dtAssessment.Rows.Count > 0 Then
                sbReport.AppendLine("<table  class='TableData CommonTable' CellSpacing='0' CellPadding='0' style='width:100%;'>")
                sbReport.AppendLine("<tr>")
                sbReport.AppendLine("<th  align='left'>Sl#</th>")
                sbReport.AppendLine("<th  align='left'>Patient ID</th>")
                sbReport.AppendLine("<th  align='left'>Patient Name</th>")
                sbReport.AppendLine("<th  align='left'>Ip#</th>")
                sbReport.AppendLine("<th  align='left'>Assessment#</th>")
                sbReport.AppendLine("<th  align='left'>Ass. Status</th>")
                sbReport.AppendLine("<th  align='left'>Room Category</th>")
                ' When Type is "CA", the column shows assessed room days; any other value, or a
                ' missing value, shows approved room days. The same test chooses the row filter
                ' below.
                If Not IsNothing(Request("Type")) AndAlso Request("Type").Trim = "CA" Then
                    sbReport.AppendLine("<th  align='left'>Ass. Room Days</th>")
                Else
                    sbReport.AppendLine("<th  align='left'>Approved Room Days</th>")
                End If
                sbReport.AppendLine("<th  align='left'>Current Stay</th>")
                sbReport.AppendLine("</tr>")
                Dim intSlNo As Integer = 0
                If Not IsNothing(Request("Type")) AndAlso Request("Type").Trim = "CA" Then
                    strFileData = strFileData.Replace("[SubHead]", "Based on probable no. of days in hospital by doctor")
                    For Each drRow As DataRow In dtAssessment.Rows
                        ' Lists cash-paying patients whose assessed room days are fewer than the
                        ' days stayed, e.g. 5 assessed days with DateDif 7 and PAC_PAYCASH "Y" is
                        ' listed with the next serial number.
                        If drRow("PAN_PNROOMDAYS") < drRow("DateDif") And drRow("PAC_PAYCASH") = "Y" Then
                            intSlNo = intSlNo + 1
                            sbReport.AppendLine("<tr>")
                            sbReport.AppendLine("<td  align='left'>" & intSlNo & "</td>")
                            sbReport.AppendLine("<td  align='left'>" & HtmlText(drRow("PT_NO")) & "</td>")
                            sbReport.AppendLine("<td  align='left'>" & HtmlText(drRow("PTC_PTNAME")) & "</td>")
                            sbReport.AppendLine("<td  align='left'>" & HtmlText(drRow("IP_NO")) & "</td>")
                            sbReport.AppendLine("<td  align='left'>" & HtmlText(drRow("PAC_ASSMENTNO")) & "</td>")
                            ' Assessment status is not passed through HtmlText because only the
                            ' fixed words Pending or Completed can appear.
                            sbReport.AppendLine("<td  align='left'>" & IIf(drRow("PAC_ASSESSMENTPENDING") = "Y", "Pending", "Completed") & "</td>")
                            sbReport.AppendLine("<td  align='left'>" & HtmlText(drRow("RCC_DESC")) & "</td>")
                            sbReport.AppendLine("<td  align='left'>" & HtmlText(drRow("PAN_PNROOMDAYS")) & "</td>")
                            sbReport.AppendLine("<td  align='left'>" & HtmlText(drRow("DateDif")) & "</td>")
                            sbReport.AppendLine("</tr>")
                        End If
                    Next
                Else
                    strFileData = strFileData.Replace("[SubHead]", "Based on probable no. of days in hospital by corporate or insurance approval days")
                    For Each drRow As DataRow In dtAssessment.Rows
                        Dim dblApprovalDays As Double = 0
                        ' A null approval day becomes 0, which the test below rejects, so patients
                        ' with no recorded approval never appear.
                        dblApprovalDays = CDbl(IIf(IsDBNull(drRow("PAN_APPROVALDAY")), 0, drRow("PAN_APPROVALDAY")))
                        ' Lists non-cash patients with approval days greater than zero and fewer
                        ' than the days stayed, e.g. 3 approved days with DateDif 4 and
                        ' PAC_PAYCASH "N" is listed, while 4 approved days with DateDif 4 is not.
                        If dblApprovalDays > 0 And dblApprovalDays < drRow("DateDif") And drRow("PAC_PAYCASH") <> "Y" Then
                            intSlNo = intSlNo + 1
                            sbReport.AppendLine("<tr>")
                            sbReport.AppendLine("<td  align='left'>" & intSlNo & "</td>")
                            sbReport.AppendLine("<td  align='left'>" & HtmlText(drRow("PT_NO")) & "</td>")
                            sbReport.AppendLine("<td  align='left'>" & HtmlText(drRow("PTC_PTNAME")) & "</td>")
                            sbReport.AppendLine("<td  align='left'>" & HtmlText(drRow("IP_NO")) & "</td>")
                            sbReport.AppendLine("<td  align='left'>" & HtmlText(drRow("PAN_CODE")) & "</td>")
                            sbReport.AppendLine("<td  align='left'>" & IIf(drRow("PAC_ASSESSMENTPENDING") = "Y", "Pending", "Completed") & "</td>")
                            sbReport.AppendLine("<td  align='left'>" & HtmlText(drRow("RCC_DESC")) & "</td>")
                            sbReport.AppendLine("<td  align='left'>" & HtmlText(drRow("PAN_APPROVALDAY")) & "</td>")
                            sbReport.AppendLine("<td  align='left'>" & HtmlText(drRow("DateDif")) & "</td>")
                            sbReport.AppendLine("</tr>")
                        End If
                    Next
                End If
                ' If no row passes the filter, the table still appears with only its header row,
                ' because the header was appended before the loop.
                sbReport.AppendLine("</table>")
                strFileData = strFileData.Replace("[Report]", sbReport.ToString())
            Else
                ' With no assessments at all, both [Report] and [SubHead] are cleared so that no
                ' placeholder text remains on the printout.
                strFileData = strFileData.Replace("[Report]", "")
                strFileData = strFileData.Replace("[SubHead]", "")
            End If
            PrintAreaDiv.InnerHtml = strFileData
            PrintAreaDiv.Visible = True
        Catch ex As Exception
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The second argument wraps the ShowError call in a document-ready handler, so the
            ' error dialog opens only after the client page has loaded.
            RunScript("ShowError('Error','Something Wrong Happens ')", True)
        End Try
    End Sub

#End Region

End Class
