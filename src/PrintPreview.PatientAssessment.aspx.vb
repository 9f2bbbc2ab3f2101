' Builds a printable patient assessment page. It reads an HTML template from the application's
' html folder and passes it to GenFunction.HospitalInformation and PatientDetails. It then loads
' one assessment, matched by the PAssNo request value and the session's HoCode, and writes its
' sections as HTML into a StringBuilder. That fragment replaces the template's [Details]
' placeholder, and the finished text is placed in PrintAreaDiv. The surgery loop fills charge
' totals that the later Estimate section reads, so the surgery section must be built before the
' estimate. Any exception is logged and swallowed, which leaves the print area unfilled.
Imports System.Web.UI
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports System.Web.HttpContext
Imports System.Text

Partial Class Assessment_PrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Does all its work through side effects: it sets spTitle first and assigns PrintAreaDiv only
    ''' as the last step inside the Try. A failure at any point (missing template, missing session
    ''' value, bad data row) therefore skips that assignment, while the title stays set.
    ''' </summary>
    Private Sub LoadPatientAssessment()
        ' Created before the Try so the Catch block can still use it for logging. The same
        ' instance also fills the template's hospital details and formats the diagnosis dates.
        Dim gen As New GenFunction
        Try
            spTitle.InnerText = "Patient Assessment"
            ' Holds the whole template text. Each later Replace call returns a new string that is
            ' assigned back here, so the placeholders are filled one after another in this
            ' variable.
            Dim layoutHeader1 As String = ""

            ' Server.MapPath("~") gives the physical root of the application, so the template must
            ' sit at <root>\html\PatientAssessment.html. If it is absent, OpenText throws and the
            ' Catch block logs the error.
            Dim templatePath As String = Server.MapPath("~") & "\html\"
            Dim layoutFile As New System.IO.FileInfo(templatePath & "PatientAssessment.html")
            Dim ReadFile As StreamReader = layoutFile.OpenText
            ' Collects only the details fragment that later replaces [Details]; the header and
            ' patient parts of the template stay in layoutHeader1.
            Dim layouttxt As New System.Text.StringBuilder

            ' The whole template is HTML-decoded before any placeholder is replaced, so entities
            ' written in the file (for example &lt;) become literal characters in the final
            ' markup.
            layoutHeader1 = Server.HtmlDecode(ReadFile.ReadToEnd())
            ReadFile.Close()

            ' Runs before the details are built, so the hospital placeholders in the template are
            ' handled separately from the [Details] content.
            gen.HospitalInformation(layoutHeader1, "")

            PatientDetails(layoutHeader1)

            Dim objPA As New PAssessmentBLL
            Dim objPADto As New PAssessmentDto
            Dim criteria As New Criteria

            ' Request(...) searches the query string, form, cookies and server variables in turn,
            ' so PAssNo may arrive by any of them. A missing key yields Nothing as the criterion
            ' value.
            criteria.Add("AssessmentCode", "=", Request("PAssNo"), "")

            ' If the session has no HoCode entry, ToString on Nothing throws a
            ' NullReferenceException. That exception goes to the Catch block, and the page shows
            ' no details.
            criteria.Add("MHCODE", "=", Session.Item("HoCode").ToString().Trim(), "")
            objPADto = objPA.GetPatientAssessment(criteria)
            ' An assessment counts as found only when Pt_No differs from Nothing. For a String, VB
            ' also treats an empty string as equal to Nothing. When nothing is found, every
            ' section is skipped and [Details] is replaced with an empty string.
            If Not objPADto.Pt_No = Nothing Then
                ' The placeholder is matched with this exact spelling, so it must match the
                ' template character for character. It is replaced only when an assessment is
                ' found; otherwise it stays in the output as literal text.
                layoutHeader1 = layoutHeader1.Replace("[opdcategoerty]", HttpUtility.HtmlEncode(objPADto.ROOMCATEGORY))
                Dim objSurgDto As New List(Of AssessmentSurgeryDto)
                Dim objInvestDto As New List(Of AssessmentInvestigationDto)
                Dim objRoomDto As New List(Of AssessmentRoomsDto)
                Dim dtNSDiagnosis As New DataTable

                layouttxt.Append("")
                layouttxt.AppendLine("<h1 style='font-family: Arial, sans-serif;text-transform: uppercase;padding: 0px !important;width: 100%;display: block;color: rgba(0, 0, 0, 0.81) !important;line-height: 25px !important;font-size: 1.5em !important;font-weight: bold;background: #ffffff;'>Assessment</h1>")

                layouttxt.AppendLine("<table class='TableData' style='width:100%;'>")
                layouttxt.AppendLine("<tr>")
                ' Each entry is a two-element array: index 0 is the fixed label and index 1 is the
                ' display value. A field is added only when it has a value, so the grid below
                ' shows present fields only.
                Dim ItemList As New List(Of String())
                If objPADto.AssessmentNo <> "" Then ItemList.Add(New String() {"Assesssment No.", objPADto.AssessmentNo})
                If objPADto.DOCNAME <> "" Then ItemList.Add(New String() {"Doctor", objPADto.DOCNAME})
                ' The stored reason code is not printed; the text shown comes from
                ' GetAssessmentReasonDescription.
                If objPADto.ASSREASONCODE <> "" Then ItemList.Add(New String() {"Assessment Reason", GetAssessmentReasonDescription(objPADto.ASSREASONCODE)})
                ' A Date equal to Nothing is the type's default value, which marks an unset
                ' admission date; the empty If branch then adds nothing. Set dates are printed as
                ' day/month/year with the invariant culture, so the slash separator does not
                ' depend on the server's locale.
                If objPADto.EXADMDATE = Nothing Then
                Else
                    ItemList.Add(New String() {"Expected Date of Admission", objPADto.EXADMDATE.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)})
                End If


                If objPADto.ADMREASON <> "" Then ItemList.Add(New String() {"Reason for Admission", objPADto.ADMREASON})
                If objPADto.SPECIALIMPLANTS <> "" Then ItemList.Add(New String() {"Special Implants. If any", objPADto.SPECIALIMPLANTS})
                ' Val reads the leading numeric part of the value and Format with "0.00" gives two
                ' decimals and no thousands separator. For example, 1250.5 becomes "1250.50" and
                ' 800 becomes "800.00".
                If Not objPADto.ESTIMPLANTSCOST = Nothing Then ItemList.Add(New String() {"Estimated Cost of Implants", Format(Val(objPADto.ESTIMPLANTSCOST), "0.00")})
                If objPADto.SPECIALDISPOSABLES <> "" Then ItemList.Add(New String() {"Special Disposables. If any", objPADto.SPECIALDISPOSABLES})
                If Not objPADto.ESTDISPOSABLESCOST = Nothing Then ItemList.Add(New String() {"Estimated Cost of Special Disposables", Format(Val(objPADto.ESTDISPOSABLESCOST), "0.00")})
                ' Only "Y" prints Yes; any other non-empty flag value prints No, and an empty flag
                ' hides the row. The Mediclaim and Special Investigation flags below follow the
                ' same rule.
                If CStr(objPADto.VENTILATOR) <> "" Then ItemList.Add(New String() {"Ventilator", If(CStr(objPADto.VENTILATOR) = "Y", "Yes", "No")})
                ' A count of zero hides the row. A count of 2 is shown as "2 Units".
                If objPADto.BLOODTRANSUNITS <> 0 Then ItemList.Add(New String() {"Blood Transfusion", CStr(objPADto.BLOODTRANSUNITS) & " Units"})
                ' The & operator converts the number to text implicitly, so 5 shows as "5 Days",
                ' the same as with the explicit CStr used on the neighbouring rows.
                If objPADto.PNROOMDAYS <> 0 Then ItemList.Add(New String() {"Probable No. Days in Hospital (Room)", (objPADto.PNROOMDAYS) & " Days"})
                If objPADto.ICUROOMDAYS <> 0 Then ItemList.Add(New String() {"ICU Semi ICUP. Op.", CStr(objPADto.ICUROOMDAYS) & " Days"})
                If CStr(objPADto.MEDICASHLESS) <> "" Then ItemList.Add(New String() {"Mediclaim Cashless Case", If(CStr(objPADto.MEDICASHLESS) = "Y", "Yes", "No")})
                If objPADto.TPAINSDESC <> "" Then ItemList.Add(New String() {"Name of the Insurance Co/TPA", objPADto.TPAINSDESC})
                ' The row appears when SC_CODE is set, but the text shown comes from
                ' GetInsuranceSchemeDescription, which receives the whole DTO.
                If objPADto.SC_CODE <> "" Then ItemList.Add(New String() {"Scheme", GetInsuranceSchemeDescription(objPADto)})
                If CStr(objPADto.SPECIALINVESTIGATION) <> "" Then ItemList.Add(New String() {"Special Investigation", If(CStr(objPADto.SPECIALINVESTIGATION) = "Y", "Yes", "No")})
                If objPADto.DOCTORREMARKS <> "" Then ItemList.Add(New String() {"Doctors Remarks", objPADto.DOCTORREMARKS})


                ' Lays out the label/value pairs in rows of four cells. For example, 10 items give
                ' rows of 4, 4 and 2. The last row is padded with two &nbsp; cells so every row
                ' keeps four columns.
                For i As Integer = 0 To ItemList.Count - 1 Step 4
                    ' Each pass of the outer loop takes the next group of up to four entries,
                    ' starting at indexes 0, 4, 8 and so on, and opens one table row for them.
                    layouttxt.AppendLine("<tr>")
                    For j As Integer = 0 To 3
                        If i + j < ItemList.Count Then
                            ' An entry whose value turns out empty (for example a description
                            ' lookup that returns "") gets no cell at all. Such a row can
                            ' therefore have fewer than four cells, since padding below is added
                            ' only past the end of the list.
                            If Not ItemList(i + j)(1) = "" Then
                                layouttxt.AppendLine("    <td style='width:auto; padding: 5px; border: 1px solid #ddd; height:auto;'>")
                                layouttxt.AppendLine("        <div style='display:flex; align-items:left;'>")
                                ' Labels are fixed literals written by this method, so only the
                                ' value on the next line goes through HtmlEncode.
                                layouttxt.AppendLine("            <span>" & ItemList(i + j)(0) & ":</span>")
                                layouttxt.AppendLine("            <span style='flex:1;'>" & HttpUtility.HtmlEncode(ItemList(i + j)(1)) & "</span>")
                                layouttxt.AppendLine("        </div>")
                                layouttxt.AppendLine("    </td>")
                            Else
                                Continue For
                            End If
                            ' Moves straight to the next j; the Else branch below is reached only
                            ' when i + j is past the end of ItemList.
                            Continue For
                        Else
                            layouttxt.AppendLine("    <td style='width:auto; padding: 5px; border: 1px solid #ddd;'>&nbsp;</td>")
                        End If
                    Next
                    layouttxt.AppendLine("</tr>")
                Next
                layouttxt.AppendLine("</table>")

                ' Declared outside the surgery block so the Estimate section can read them later.
                ' When there are no surgeries they stay 0 and the related estimate rows are
                ' hidden.
                Dim SurgeryTotalAnes As Double = 0
                Dim SurgeryTotalAmount As Double = 0
                Dim SurgeryTotalTheatre As Double = 0
                ' The IsNothing check keeps a missing list from throwing, and the Count check
                ' hides the whole section, heading included, when the list is empty.
                If Not IsNothing(objPADto.AssSurgeryDtoList) AndAlso objPADto.AssSurgeryDtoList.Count > 0 Then
                    layouttxt.AppendLine("<br/><h2 class='PrintSubTitle' style='color:rgba(0, 0, 0, 0.81) !important;'>Surgery Details</h2>")
                    layouttxt.AppendLine("<table class='TableData' style='width:90%;padding-left: 29px;'>")
                    layouttxt.AppendLine("<tr>")
                    layouttxt.AppendLine("<td class='TableHead' align='left' style='width:5px;'>Sl No.</td>")
                    layouttxt.AppendLine("<td class='TableHead' align='left' >Expected Date</td>")
                    layouttxt.AppendLine("<td class='TableHead' align='left' >Surgery</td>")
                    layouttxt.AppendLine("<td class='TableHead' align='left' >Surgeon</td>")

                    layouttxt.AppendLine("<td class='TableHead' align='left' >Type Of Anesthesia</td>")

                    layouttxt.AppendLine("<td class='TableHead' align='right' >Total Amount</td>")
                    layouttxt.AppendLine("</tr>")
                    objSurgDto = objPADto.AssSurgeryDtoList
                    Dim iCount As Integer = 1
                    For Each surgery As AssessmentSurgeryDto In objSurgDto
                        ' Charges are summed across all surgeries. For example, anesthesia charges
                        ' of 1000 and 500 give 1500, which the estimate prints as "1500.00". The
                        ' amount total sums SurgeryBalenceAmount, not the TotalAmount shown in
                        ' each row, so the two figures can differ.
                        SurgeryTotalAnes = SurgeryTotalAnes + surgery.AnesthesiaCharge
                        SurgeryTotalAmount = SurgeryTotalAmount + surgery.SurgeryBalenceAmount
                        SurgeryTotalTheatre = SurgeryTotalTheatre + surgery.TheatreCharge
                        ' Adds an empty spacer row before every surgery row.
                        layouttxt.AppendLine("<tr ><td style='width:5px;'></td><td colspan='3' style='margin-left:-37px;' class='TableData'></td><td>&nbsp;</td></tr>")
                        layouttxt.AppendLine("<tr>")
                        ' The serial number comes from iCount, which starts at 1 and counts the
                        ' rows written, not any stored sequence.
                        layouttxt.AppendLine("<td class='TableData'>" & iCount & "</td>")
                        layouttxt.AppendLine("<td class='TableData' >" & surgery.AssSurgeryExptDate.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "</td>")
                        ' StrConv with ProperCase capitalises the first letter of each word and
                        ' lowercases the rest, so "KNEE REPLACEMENT" becomes "Knee Replacement".
                        ' The result is encoded afterwards so markup characters in the data are
                        ' shown as text.
                        layouttxt.AppendLine("<td class='TableData' style='white-space:normal;' >" & HttpUtility.HtmlEncode(StrConv(surgery.SurgeryDesc.ToString, VbStrConv.ProperCase)) & "</td>")
                        ' The "Dr." prefix is joined directly to the proper-cased name with no
                        ' space in between.
                        layouttxt.AppendLine("<td class='TableData' style='white-space:normal;' >Dr." & HttpUtility.HtmlEncode(StrConv(surgery.SurgName, VbStrConv.ProperCase)) & "</td>")

                        layouttxt.AppendLine("<td class='TableData' style='white-space:normal;' >" & HttpUtility.HtmlEncode(StrConv(surgery.AnathesiaType.ToString, VbStrConv.ProperCase)) & "</td>")

                        layouttxt.AppendLine("<td class='TableData' align='right' >" & Format(Val(surgery.TotalAmount), "0.00") & "</td>")
                        layouttxt.AppendLine("</tr>")
                        iCount = iCount + 1
                    Next
                    layouttxt.AppendLine("</table>")
                End If

                ' Uses the same guard as the surgery section: a missing or empty list hides the
                ' heading and the table.
                If Not IsNothing(objPADto.AssInvestDtoList) AndAlso objPADto.AssInvestDtoList.Count > 0 Then
                    layouttxt.AppendLine("<br/><h2 class='PrintSubTitle' style='color:rgba(0, 0, 0, 0.81) !important;'>Investigation(if any)</h2>")
                    layouttxt.AppendLine("<table class='TableData' style='width:90%;padding-left: 29px;'>")
                    layouttxt.AppendLine("<tr>")
                    layouttxt.AppendLine("<td class='TableHead' align='left' style='width:5px;'>Sl No.</td>")
                    layouttxt.AppendLine("<td class='TableHead' align='left' >Investigation</td>")
                    layouttxt.AppendLine("<td class='TableHead' align='right' >Rate</td>")
                    layouttxt.AppendLine("</tr>")
                    objInvestDto = objPADto.AssInvestDtoList
                    ' Each section declares its own iCount inside its If block, so every table
                    ' starts its numbering at 1.
                    Dim iCount As Integer = 1
                    For Each investigation As AssessmentInvestigationDto In objInvestDto

                        layouttxt.AppendLine("<tr>")
                        layouttxt.AppendLine("<td class='TableData'>" & iCount & "</td>")
                        layouttxt.AppendLine("<td class='TableData'style='white-space:normal;'>" & HttpUtility.HtmlEncode(StrConv(investigation.InvestigationDesc.ToString, VbStrConv.ProperCase)) & "</td>")
                        layouttxt.AppendLine("<td class='TableData' align='right'  >" & Format(Val(investigation.TotalAmount), "0.00") & "</td>")
                        layouttxt.AppendLine("</tr>")
                        iCount = iCount + 1
                    Next
                    layouttxt.AppendLine("</table>")
                End If
                Dim objInPatientBLL As New InPatientBLL
                ' The diagnoses are looked up by the patient number, not by the assessment code,
                ' so this table follows the patient rather than this one assessment.
                dtNSDiagnosis = objInPatientBLL.GetNSDiagnosisList(objPADto.Pt_No)
                If dtNSDiagnosis.Rows.Count > 0 Then

                    layouttxt.AppendLine("<br/><h2 class='PrintSubTitle'>Diagnosis</h2>")
                    layouttxt.AppendLine("<table width='90%' border='0' cellspacing='0' cellpadding='0' style='padding-left: 29px;'  id='tbldiagnosisList'>  ")
                    layouttxt.AppendLine("      <tr> ")

                    layouttxt.AppendLine("        <td class='TableHead' align='left' ><b>S#</b></td>  ")
                    layouttxt.AppendLine("        <td class='TableHead' align='left' ><b>Doctor</b></td>")
                    layouttxt.AppendLine("        <td class='TableHead' align='left' ><b>Diagnosis</b></td>")
                    layouttxt.AppendLine("        <td class='TableHead' align='left' ><b>ICD Code</b></td>")
                    layouttxt.AppendLine("        <td class='TableHead' align='left' ><b>Status</b></td>")
                    layouttxt.AppendLine("        <td class='TableHead' align='left' ><b>Date</b></td>  ")
                    layouttxt.AppendLine("      </tr>                ")

                    layouttxt.AppendLine("     <tbody>")
                    Dim Count As Integer = 0
                    ' Select() with no filter returns all rows as an array, in table order.
                    For Each row As DataRow In dtNSDiagnosis.Select()
                        Count = Count + 1
                        ' Count goes up before it is printed, so the first diagnosis is numbered
                        ' 1.
                        layouttxt.AppendLine("<td class='TableData'  align='left' >" & Count & "</td>")
                        layouttxt.AppendLine("<td  class='TableData'   align='left' >" & HttpUtility.HtmlEncode(Convert.ToString(row("DOCNAME"))) & "</td>")
                        layouttxt.AppendLine("<td class='TableData'   align='left' >" & HttpUtility.HtmlEncode(Convert.ToString(row("DIAGNOSIS"))) & "</td>")
                        layouttxt.AppendLine("<td class='TableData'   align='left' >" & HttpUtility.HtmlEncode(Convert.ToString(row("ICD_CODE"))) & "</td>")
                        ' A null status gives a blank cell. Status 0 prints Primary and any other
                        ' value prints Secondary; the comparison with 0 is late-bound on the boxed
                        ' column value.
                        If IsDBNull(row("STATUS")) Then
                            layouttxt.AppendLine("<td class='TableData'  align='left' >&nbsp;</td>")
                        Else
                            If row("STATUS") = 0 Then
                                layouttxt.AppendLine("<td class='TableData'   align='left' >Primary</td>")
                            Else
                                layouttxt.AppendLine("<td class='TableData'   align='left' >Secondary</td>")
                            End If
                        End If
                        ' CDate needs a convertible VSD_DATE. A null date throws, the Catch block
                        ' runs, and the whole page loses its details rather than just this cell.
                        layouttxt.AppendLine("<td class='TableData'  align='left' >" & gen.GetDateString(CDate(row("VSD_DATE")), "dd/MM/yyyy") & "</td>")

                        layouttxt.AppendLine("</tr>")
                    Next
                    layouttxt.AppendLine("</table >")
                End If

                ' The Intervention block is an outer table with one row of two cells. The
                ' assessment/informer table goes in the left cell and the payment table in the
                ' right cell.
                layouttxt.AppendLine("<br/><h1 style='font-family: Arial, sans-serif;text-transform: uppercase;padding: 0px !important;width: 100%;display: block;color:rgba(0, 0, 0, 0.81) !important;line-height: 25px !important;font-size: 1.5em !important;font-weight: bold;background: #ffffff;'>Intervention</h1>")
                layouttxt.AppendLine(" <table class='TableData' style='width:60%;padding-left: 29px;'>")
                layouttxt.AppendLine("<tr><td>")
                layouttxt.AppendLine(" <table class='TableData' style='width:50%;'>")

                layouttxt.AppendLine("<tr ><td  class='PrintSubTitle' style='display: table-cell;color:rgba(0, 0, 0, 0.81) !important;    '>Assessment</td><td>&nbsp;</td></tr>")
                ' A default (unset) assessment date writes nothing; a set date is formatted like
                ' the admission date above.
                If objPADto.ASMTDATE = Nothing Then

                Else
                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:20%;' >Assessment Date</td>")
                    layouttxt.AppendLine("<td>" & objPADto.ASMTDATE.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "</td>")
                    layouttxt.AppendLine("</tr>")
                End If
                ' In VB, a Nothing string compares equal to "", so a null field is hidden just
                ' like an empty one. The same test guards each optional row in this block.
                If objPADto.RINAME <> "" Then


                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:20%;' >Name of the Informer/Relative </td>")
                    layouttxt.AppendLine("<td>" & HttpUtility.HtmlEncode(objPADto.RINAME) & "</td>")
                    layouttxt.AppendLine("</tr>")
                End If
                If objPADto.RELATION <> "" Then


                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:20%;' >Relation </td>")
                    layouttxt.AppendLine("<td>" & HttpUtility.HtmlEncode(objPADto.RELATION) & "</td>")
                    layouttxt.AppendLine("</tr>")
                End If
                If objPADto.PROCCUPATIONDESC <> "" Then


                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:20%;' >Occupation of the Partner/Relative </td>")
                    layouttxt.AppendLine("<td>" & HttpUtility.HtmlEncode(objPADto.PROCCUPATIONDESC) & "</td>")
                    layouttxt.AppendLine("</tr>")
                End If
                If objPADto.PRORGANISATION <> "" Then


                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:20%;' >Organisation </td>")
                    layouttxt.AppendLine("<td>" & HttpUtility.HtmlEncode(objPADto.PRORGANISATION) & "</td>")
                    layouttxt.AppendLine("</tr>")
                End If

                layouttxt.AppendLine("</table>")
                ' Closes the left cell and opens the right cell of the Intervention row, where the
                ' payment details go.
                layouttxt.AppendLine("</td><td>")

                layouttxt.AppendLine(" <table class='TableData' style='width:50%;'>")
                layouttxt.AppendLine("<tr ><td  class='PrintSubTitle' style='display: table-cell;color:rgba(0, 0, 0, 0.81) !important;' >Payment Mode</td><td>&nbsp;</td></tr>")
                If CStr(objPADto.PAYCORPCR) <> "" Then

                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:20%;' >Corporate Credit</td>")
                    ' Only "Y" prints Yes; any other non-empty value prints No. IIf evaluates both
                    ' branches, which is harmless here because both are literals.
                    layouttxt.AppendLine("<td>" & IIf(CStr(objPADto.PAYCORPCR) = "Y", "Yes", "No") & "</td>")
                    layouttxt.AppendLine("</tr>")
                End If
                If objPADto.PAYCOMPANYNAME <> "" Then

                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:20%;' >Name of the Company</td>")
                    layouttxt.AppendLine("<td>" & HttpUtility.HtmlEncode(objPADto.PAYCOMPANYNAME) & "</td>")
                    layouttxt.AppendLine("</tr>")
                End If

                ' The letter number row depends on the corporate credit flag, not on LetterNo
                ' itself. With the flag set to "Y", an empty LetterNo still gives a row with a
                ' blank value.
                If CStr(objPADto.PAYCORPCR) = "Y" Then

                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:20%;' >LetterNo</td>")
                    layouttxt.AppendLine("<td>" & HttpUtility.HtmlEncode(objPADto.LetterNo) & "</td>")
                    layouttxt.AppendLine("</tr>")
                End If

                If CStr(objPADto.PAYINSURANCE) <> "" Then

                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:20%;' >Insurance</td>")
                    layouttxt.AppendLine("<td>" & IIf(CStr(objPADto.PAYINSURANCE) = "Y", "Yes", "No") & "</td>")
                    layouttxt.AppendLine("</tr>")
                End If

                If objPADto.ASSTPAINSDESC <> "" Then
                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:20%;' >Name of the TPA/Insurance Company</td>")
                    layouttxt.AppendLine("<td>" & HttpUtility.HtmlEncode(objPADto.ASSTPAINSDESC) & "</td>")
                    layouttxt.AppendLine("</tr>")
                End If

                ' Two empty rows are added at the end of the payment table as spacing.
                layouttxt.AppendLine("    <tr>")
                layouttxt.AppendLine("   <td style='width:20%;' ></td>")
                layouttxt.AppendLine("<td></td>")
                layouttxt.AppendLine("</tr>")
                layouttxt.AppendLine("    <tr>")
                layouttxt.AppendLine("   <td style='width:20%;' ></td>")
                layouttxt.AppendLine("<td></td>")
                layouttxt.AppendLine("</tr>")
                layouttxt.AppendLine("</table>")
                ' Closes the payment cell, the outer row and the outer Intervention table in that
                ' order.
                layouttxt.AppendLine("</td></tr></table>")

                ' Same missing-or-empty guard as the surgery and investigation sections.
                If Not IsNothing(objPADto.AssRoomDtoList) AndAlso objPADto.AssRoomDtoList.Count > 0 Then
                    layouttxt.AppendLine("<br/><h2 class='PrintSubTitle' style='color:rgba(0, 0, 0, 0.81) !important;'>Room Details</h2>")
                    layouttxt.AppendLine("<table class='TableData' style='width:90%;padding-left: 29px;'>")
                    layouttxt.AppendLine("<tr>")
                    layouttxt.AppendLine("<td class='TableHead' align='left' style='width:5px;'>Sl No.</td>")
                    layouttxt.AppendLine("<td class='TableHead' align='left' >Room Detail</td>")
                    layouttxt.AppendLine("<td class='TableHead' align='right' >No. of Days</td>")
                    layouttxt.AppendLine("<td class='TableHead' align='right'>Rate</td>")
                    layouttxt.AppendLine("</tr>")
                    objRoomDto = objPADto.AssRoomDtoList
                    Dim iCount As Integer = 1
                    For Each room As AssessmentRoomsDto In objRoomDto

                        layouttxt.AppendLine("<tr>")
                        layouttxt.AppendLine("<td class='TableData'>" & iCount & "</td>")
                        layouttxt.AppendLine("<td class='TableData'style='white-space:normal;'>" & HttpUtility.HtmlEncode(StrConv(room.AssessmentRoomDet.ToString, VbStrConv.ProperCase)) & "</td>")
                        ' The day count is printed as is, while the rate on the next line is
                        ' formatted to two decimals.
                        layouttxt.AppendLine("<td class='TableData' align='right' >" & room.AssessmentRoomDays & "</td>")
                        layouttxt.AppendLine("<td class='TableData' align='right'  >" & Format(Val(room.TotalAmount), "0.00") & "</td>")
                        layouttxt.AppendLine("</tr>")
                        iCount = iCount + 1
                    Next
                    layouttxt.AppendLine("</table>")
                End If

                ' Only the presence of WithAll matters: any value, even an empty one, adds the
                ' room category rate table.
                If Not IsNothing(Request("WithAll")) Then
                    Dim dtAllData As New DataTable

                    ' Loaded by assessment code, unlike the diagnosis list, which is loaded by
                    ' patient number.
                    dtAllData = objPA.GetSavedAllRomCategoryWiseRateDetails(objPADto.AssessmentCode)
                    If dtAllData.Rows.Count > 0 Then
                        layouttxt.AppendLine("<br/><h2  class='PrintSubTitle'> All Room category  rates</h2>")
                        layouttxt.AppendLine("<br/><table  class='TableData'  style='width:82%;padding-left: 29px;'>")
                        layouttxt.AppendLine("<tr><td class='TableHead' align='left'>Sl No</td><td class='TableHead' align='left'>Room Category</td><td class='TableHead' align='left'>Total Amount</td></tr>")
                        Dim count As Int32 = 1
                        For Each dr As DataRow In dtAllData.Rows
                            ' The category name is encoded, but ARN_TOTALAMT is joined as is, so
                            ' it appears in its default string form and not in the "0.00" form
                            ' used for the other amounts.
                            layouttxt.AppendLine("<tr><td>" & count & "</td><td>" & HttpUtility.HtmlEncode(Convert.ToString(dr("RCC_DESC"))) & "</td><td>" & dr("ARN_TOTALAMT") & "</td></tr>")
                            count = count + 1
                        Next

                        layouttxt.AppendLine("</table>")
                    End If
                End If

                ' The Estimate block has two columns: the amount rows go in the left cell, and the
                ' remarks and status rows go in the right cell.
                layouttxt.AppendLine("<br/><h2  class='PrintSubTitle' style='color:rgba(0, 0, 0, 0.81) !important;'> Estimate </h2>")
                layouttxt.AppendLine("<br/><table  style='width:100%;padding-left: 29px;'>")
                layouttxt.AppendLine("<tr><td>")
                layouttxt.AppendLine(" <table class='TableData' style='width:100%;'>")

                ' Every estimate row is hidden when its amount is zero, and the rows always appear
                ' in this fixed order.
                If objPADto.IMPLANT_AMT <> 0 Then

                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:49%;' >  Implant  </td>")
                    layouttxt.AppendLine("<td align='right'><b>" & Format(Val(objPADto.IMPLANT_AMT), "0.00") & "</b></td>")
                    layouttxt.AppendLine("</tr>")
                End If
                If objPADto.SPECIALDISPOSABLES_AMT <> 0 Then

                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:49%;' > Special Disposables  </td>")
                    layouttxt.AppendLine("<td align='right'> <b>" & Format(Val(objPADto.SPECIALDISPOSABLES_AMT), "0.00") & "</b></td>")
                    layouttxt.AppendLine("</tr>")
                End If

                ' These three rows use the totals built in the surgery loop, not DTO fields. For
                ' example, theatre charges of 2000 and 1500 print as "3500.00" on the Theatre row.
                If SurgeryTotalAnes <> 0 Then
                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:49%;' >  Anesthesia Charges </td>")
                    layouttxt.AppendLine("<td align='right' ><b>" & Format(Val(SurgeryTotalAnes), "0.00") & "</b> </td>")
                    layouttxt.AppendLine("</tr>")
                End If

                If SurgeryTotalTheatre <> 0 Then
                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:49%;' >  Theatre Charges </td>")
                    layouttxt.AppendLine("<td align='right' ><b>" & Format(Val(SurgeryTotalTheatre), "0.00") & "</b> </td>")
                    layouttxt.AppendLine("</tr>")
                End If

                ' This total sums each surgery's SurgeryBalenceAmount, so it may not equal the sum
                ' of the Total Amount column in the surgery table.
                If SurgeryTotalAmount <> 0 Then
                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:49%;' >  Surgery Amount </td>")
                    layouttxt.AppendLine("<td align='right' ><b>" & Format(Val(SurgeryTotalAmount), "0.00") & "</b> </td>")
                    layouttxt.AppendLine("</tr>")
                End If

                ' The shaded Surgery Total comes straight from SURGERY_AMT and is not computed
                ' from the rows above it.
                If objPADto.SURGERY_AMT <> 0 Then
                    layouttxt.AppendLine("    <tr style='background-color: #DEDEDE;'>")
                    layouttxt.AppendLine("   <td style='width:49%;    font-weight: 700;' >  Surgery Total </td>")
                    layouttxt.AppendLine("<td align='right' ><b>" & Format(Val(objPADto.SURGERY_AMT), "0.00") & "</b> </td>")
                    layouttxt.AppendLine("</tr>")
                End If

                If objPADto.SPECIALINVESTIGATION_AMT <> 0 Then
                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:49%;' >  Special Investigation </td>")
                    layouttxt.AppendLine("<td align='right' ><b>" & Format(Val(objPADto.SPECIALINVESTIGATION_AMT), "0.00") & " </b></td>")
                    layouttxt.AppendLine("</tr>")
                End If

                If objPADto.ROOM_AMT <> 0 Then

                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:49%;' >  Room  </td>")
                    layouttxt.AppendLine("<td align='right'><b>" & Format(Val(objPADto.ROOM_AMT), "0.00") & "</b></td>")
                    layouttxt.AppendLine("</tr>")
                End If
                If objPADto.InvestigationCost <> 0 Then

                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:49%;' >  Investigation  </td>")
                    layouttxt.AppendLine("<td align='right'><b>" & Format(Val(objPADto.InvestigationCost), "0.00") & "</b></td>")
                    layouttxt.AppendLine("</tr>")
                End If
                If objPADto.MedicationAndOtherCharges <> 0 Then

                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:49%;' >  Medication & other charges  </td>")
                    layouttxt.AppendLine("<td align='right'><b>" & Format(Val(objPADto.MedicationAndOtherCharges), "0.00") & "</b></td>")
                    layouttxt.AppendLine("</tr>")
                End If
                ' The shaded Estimated Amount is the stored ESTAMOUNT value and is not the sum of
                ' the rows printed above it.
                If objPADto.ESTAMOUNT <> 0 Then
                    layouttxt.AppendLine("    <tr style='background-color: #DEDEDE;'>")
                    layouttxt.AppendLine("   <td style='width:49%;    font-weight: 700;' >  Estimated Amount  </td>")
                    layouttxt.AppendLine("<td align='right'><b>" & Format(Val(objPADto.ESTAMOUNT), "0.00") & "</b></td>")
                    layouttxt.AppendLine("</tr>")
                End If
                If objPADto.TOBEADVCOLLECTED <> 0 Then
                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:49%;' >Advance to be Collected From Patient  </td>")
                    layouttxt.AppendLine("<td align='right'> <b>" & Format(Val(objPADto.TOBEADVCOLLECTED), "0.00") & "</b></td>")
                    layouttxt.AppendLine("</tr>")
                End If
                If objPADto.PREVESTAMOUNT <> 0 Then
                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:49%;' >  Previous Estimate </td>")
                    layouttxt.AppendLine("<td align='right'><b>" & Format(Val(objPADto.PREVESTAMOUNT), "0.00") & " </b></td>")
                    layouttxt.AppendLine("</tr>")
                End If
                If objPADto.PREVADVCOLLECTED <> 0 Then

                    layouttxt.AppendLine("    <tr>")
                    layouttxt.AppendLine("   <td style='width:49%;' > Collected Advance </td>")
                    layouttxt.AppendLine("<td align='right'><b>" & Format(Val(objPADto.PREVADVCOLLECTED), "0.00") & "</b></td>")
                    layouttxt.AppendLine("</tr>")
                End If

                layouttxt.AppendLine("</table>")
                layouttxt.AppendLine("</td>")
                layouttxt.AppendLine("<td style='vertical-align:top;'>")
                layouttxt.AppendLine(" <table class='TableData' style='width:100%;'>")
                ' The remarks are encoded and styled with pre-wrap, so line breaks in the stored
                ' text are kept, and break-all wraps long unbroken strings.
                layouttxt.AppendLine("<table><tr><td  class='TableData' style='color:black;' >Remarks</td><td style='word-break: break-all;white-space: pre-wrap;color:black;' class='TableData' >" & HttpUtility.HtmlEncode(objPADto.REMARKS) & "</td>")

                layouttxt.AppendLine("<tr></br><td style='vertical-align:top;'>Assessment Complete Status")
                layouttxt.AppendLine("</td>")
                layouttxt.AppendLine("<td style='vertical-align:top;'>")
                ' Only "Y" prints Pending; any other value, including an empty one, prints
                ' Completed.
                If CStr(objPADto.ASSESSMENTPENDING) = "Y" Then
                    layouttxt.AppendLine("<b>Pending")
                Else
                    layouttxt.AppendLine("<b>Completed")
                End If
                layouttxt.AppendLine("</b>")
                layouttxt.AppendLine("</td></tr>")

                layouttxt.AppendLine("<tr></br><td style='vertical-align:top;'>Final Assessment Status")
                layouttxt.AppendLine("</td>")
                layouttxt.AppendLine("<td style='vertical-align:top;'>")
                ' Only "Y" prints Final; any other value, including Nothing, prints Not.
                If objPADto.FINAL_ASSESSMENT = "Y" Then
                    layouttxt.AppendLine("<b>Final")
                Else
                    layouttxt.AppendLine("<b>Not")
                End If
                layouttxt.AppendLine("</b>")
                layouttxt.AppendLine("</td></tr>")

                layouttxt.AppendLine("</tr></table>")
                layouttxt.AppendLine("</td></tr>")
                layouttxt.AppendLine("<tr><td colspan='2'>")

                layouttxt.AppendLine("<h2 class='PrintSubTitle' style='margin-bottom: 10px;margin-left: -36px;color:rgba(0, 0, 0, 0.81) !important;'>Declaration</h2>")

                layouttxt.AppendLine("<div>")
                layouttxt.AppendLine("<div>")
                ' The contenteditable attribute lets the declaration text be edited in the browser
                ' before printing; edits are not sent back to the server.
                layouttxt.AppendLine("  <div  class='divcontentdata' contenteditable style='margin-top: 1%;padding: 9px;'  >")
                layouttxt.AppendLine("                  <div>")
                layouttxt.AppendLine("                      <p>")
                layouttxt.AppendLine("                          It has been explained to me and i have understood:-")
                layouttxt.AppendLine("                          <br />")
                layouttxt.AppendLine("                          <ol style='    margin-left: 29px;' >")
                layouttxt.AppendLine("                              <li>that in case diagnosis or line of treatment changes OR stay exceeds the originally")
                layouttxt.AppendLine("                                  planned number of days or additional surgery/surgeries required, then final bill")
                layouttxt.AppendLine("                                  will exceed the estimate given above.</li>")
                layouttxt.AppendLine("                              <li><b>that schedule of hospital charges (visits and surgical fee) is not applicable")
                layouttxt.AppendLine("                                  in case of PVT Patient.</b></li>")
                layouttxt.AppendLine("                              <li>that Sb accommodation is strictly only Non-re-imbursable cases. No printed details")
                layouttxt.AppendLine("                                  of the bill will be given or any form for re-imbursement will be signed by the doctor")
                layouttxt.AppendLine("                                  or any official.</li>")
                layouttxt.AppendLine("                          </ol>")
                layouttxt.AppendLine("                      </p>")
                layouttxt.AppendLine("                      <p>")
                layouttxt.AppendLine("                          I hereby declared that i will deposit the advance payment as and when the Assessment")
                layouttxt.AppendLine("                          office asks fro it. I will also settle the provisional bills as and when it will")
                layouttxt.AppendLine("                          be issued to me periodically.")
                layouttxt.AppendLine("                          <br />")
                layouttxt.AppendLine("                          <br />")
                layouttxt.AppendLine("                          <div style='position: relative; float: left'>")
                layouttxt.AppendLine("                              All the expenses have been explained to me and i opt for</div>")
                layouttxt.AppendLine("&nbsp;")
                ' Uses the same room category as the [opdcategoerty] placeholder, proper-cased and
                ' encoded, placed between the two floated text blocks.
                layouttxt.AppendLine("" & HttpUtility.HtmlEncode(StrConv(objPADto.ROOMCATEGORY, VbStrConv.ProperCase)) & "")
                layouttxt.AppendLine("                          <div style='position: relative; float: left; margin-left: 2px;'>")
                layouttxt.AppendLine("                              accommodation</div>")
                layouttxt.AppendLine("                          <br />")
                layouttxt.AppendLine("                          <br />")
                layouttxt.AppendLine("                          <label style='float: left; width: 20%'>")
                layouttxt.AppendLine("                              Dated:______________</label>")
                layouttxt.AppendLine("                          <label style='left: 58%; top: -20px; position: relative; width: 41%;'>")
                layouttxt.AppendLine("                              ___________________________</label>")
                layouttxt.AppendLine("                          <label style='float: right; width: 25%'>")
                layouttxt.AppendLine("                              Signature of the patient/Relative with relationship</label>")
                layouttxt.AppendLine("                      </p>")
                layouttxt.AppendLine("                  </div>")
                layouttxt.AppendLine("                  <div style='margin-top: 67px;'>")
                layouttxt.AppendLine("                  <div>Remarks If Any______________________________________")
                layouttxt.AppendLine("                  </div>")
                layouttxt.AppendLine("                  <div>")
                layouttxt.AppendLine("                          <label style='left: 75%; top: -20px; position: relative; width: 41%;'>")
                layouttxt.AppendLine("                              ___________________________ </label>")
                layouttxt.AppendLine("                          <label style='float: right; width: 25%'>")
                layouttxt.AppendLine("                              Signature of the Assessment Officer</label>")
                layouttxt.AppendLine("                  </div>")
                layouttxt.AppendLine("                  </div>")
                layouttxt.AppendLine("</div>")
                layouttxt.AppendLine("</td></tr></table>")
            End If

            ' Runs outside the found-assessment branch, so [Details] is always replaced. When no
            ' assessment is found, the replacement is the empty builder.
            layoutHeader1 = layoutHeader1.Replace("[Details]", layouttxt.ToString)
            layouttxt.Clear()
            ' InnerHtml sends the string as raw markup, so the HtmlEncode calls above are what
            ' make data values show up as text.
            PrintAreaDiv.InnerHtml = layoutHeader1
        Catch ex As Exception
            ' The log entry records the method name, the message and the request's raw URL. The
            ' exception is not rethrown, so the page still renders with whatever was set before
            ' the failure.
            gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl(), ex, "", "")
        End Try
    End Sub

End Class
