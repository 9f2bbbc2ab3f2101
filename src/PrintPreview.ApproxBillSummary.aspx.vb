' Builds the printable approximate inpatient bill for this page. LoadApproxBillSummary reads an
' HTML template, fills its bracketed placeholders from the bill header and inpatient details for
' the Slno in the request, then inserts two generated tables, charges by category and advance
' receipts or refunds, and places the result in PrintAreaDiv. The hospital's decimal setting is
' stored in decimalCount before any amount is formatted, and every FormatNumber call depends on
' it. NumberToWords spells amounts in the Indian grouping of thousand, lakh and crore, and
' GetGender maps one-letter gender codes to labels.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports System.Text

Partial Public Class Assessment_PrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Any exception in the steps below is caught, logged and reported through the ShowError
    ''' script, and PrintAreaDiv is then not filled or shown by this call.
    ''' </summary>
    Private Sub LoadApproxBillSummary()
        Dim DtApprox As New DataTable
        Dim html As String = ""
        Dim gfun As New GenFunction
        Dim assessmentBll As New PAssessmentBLL
        Dim criteria As New Criteria
        Dim hospitalDto As New HospitalDto()
        Dim hospitalBll As New HospitalBLL()
        Try
            ' Only the first hospital record is used; if none comes back, hospitalDto is Nothing
            ' and the next line throws, which lands in the Catch block.
            hospitalDto = hospitalBll.Retrieve(criteria).ElementAtOrDefault(0)
            ' Must run before the placeholder replacements, because each amount is formatted to
            ' this many decimal places.
            decimalCount = Convert.ToDecimal(hospitalDto.HospitalDecimal)
            gfun.CheckSession()
            RunScript("$('#imgbtnclose').hide();", True)
            ' The template comes from the html folder under the site root, so the file must be
            ' deployed there.
            Dim LocalPath As String = Server.MapPath("~") + "\html\"
            Dim fi As New FileInfo(LocalPath + "AssessmentAproxCalcBill.html")
            Dim r As StreamReader = fi.OpenText()
            ' The template text is HTML-decoded before any Replace, so the bracketed placeholders
            ' below are matched against the decoded text.
            html = Server.HtmlDecode(r.ReadToEnd())
            r.Close()
            gfun.HospitalInformation(html, "")
            Dim Slno As String = Request("Slno")
            Dim DtInpatients As New DataTable
            Dim DtIpPatientDetails As DataTable
            ' Only row 0 of this result is read; if it has no rows, the header placeholders are
            ' left in the page as they are.
            DtInpatients = assessmentBll.GetApproxCalculationDataView("", "", Slno)
            If DtInpatients.Rows.Count > 0 Then
                If Not IsDBNull(DtInpatients.Rows(0)("IPD_FROM")) Then
                    html = html.Replace("[AdmnDate]", gfun.GetDateString(DtInpatients.Rows(0)("IPD_FROM"), "dd/MM/yyyy"))
                Else
                    html = html.Replace("[AdmnDate]", "")
                End If
                If Not IsDBNull(DtInpatients.Rows(0)("IPD_UPTO")) Then
                    html = html.Replace("[UptoDate]", gfun.GetDateString(DtInpatients.Rows(0)("IPD_UPTO"), "dd/MM/yyyy"))
                Else
                    html = html.Replace("[UptoDate]", "")
                End If
                ' Text values are HTML-encoded because the finished string is assigned to
                ' InnerHtml, while DBNull becomes an empty string first.
                html = html.Replace("[ptno]", HttpUtility.HtmlEncode(Convert.ToString(If(IsDBNull(DtInpatients.Rows(0)("PT_NO")), "", DtInpatients.Rows(0)("PT_NO")))))
                html = html.Replace("[IpNo]", HttpUtility.HtmlEncode(Convert.ToString(If(IsDBNull(DtInpatients.Rows(0)("IP_NO")), "", DtInpatients.Rows(0)("IP_NO")))))
                html = html.Replace("[Doctor]", HttpUtility.HtmlEncode(Convert.ToString(If(IsDBNull(DtInpatients.Rows(0)("DOCTOR")), "", DtInpatients.Rows(0)("DOCTOR")))))
                html = html.Replace("[DepartMent]", HttpUtility.HtmlEncode(Convert.ToString(If(IsDBNull(DtInpatients.Rows(0)("DPC_DESC")), "", DtInpatients.Rows(0)("DPC_DESC")))))
                ' Amounts use FormatNumber with decimalCount digits and digit grouping on, so
                ' 12345.6 with a setting of 2 shows as 12,345.60 under a culture that uses comma
                ' grouping.
                html = html.Replace("[NetAmount]", If(IsDBNull(DtInpatients.Rows(0)("IPN_NETAMT")),
                                               "", FormatNumber(DtInpatients.Rows(0)("IPN_NETAMT"), Convert.ToInt32(decimalCount), , , TriState.True)))

                html = html.Replace("[GrosAmount]", If(IsDBNull(DtInpatients.Rows(0)("IPN_GROSS")),
                                               "", FormatNumber(DtInpatients.Rows(0)("IPN_GROSS"), Convert.ToInt32(decimalCount), , , TriState.True)))

                html = html.Replace("[SalesReturn]", If(IsDBNull(DtInpatients.Rows(0)("IPN_OTHER")),
                                               "", FormatNumber(DtInpatients.Rows(0)("IPN_OTHER"), Convert.ToInt32(decimalCount), , , TriState.True)))
                html = html.Replace("[CoPayAmount]", If(IsDBNull(DtInpatients.Rows(0)("IPN_TOTCOPAYMENT")),
                                              "", FormatNumber(DtInpatients.Rows(0)("IPN_TOTCOPAYMENT"), Convert.ToInt32(decimalCount), , , TriState.True)))
                html = html.Replace("[Advance]", If(IsDBNull(DtInpatients.Rows(0)("IPN_ADVANCE")),
                                              "", FormatNumber(DtInpatients.Rows(0)("IPN_ADVANCE"), Convert.ToInt32(decimalCount), , , TriState.True)))

                html = html.Replace("[PatientPayable]", If(IsDBNull(DtInpatients.Rows(0)("IPN_PTPAYABLE")),
                                               "", FormatNumber(DtInpatients.Rows(0)("IPN_PTPAYABLE"), Convert.ToInt32(decimalCount), , , TriState.True)))
                ' The same payable column is written out in words through NumberToWords, for
                ' example 1500 gives One Thousand Five Hundred.
                html = html.Replace("[PatientPayableInChar]", If(IsDBNull(DtInpatients.Rows(0)("IPN_PTPAYABLE")),
                                              "", HttpUtility.HtmlEncode(NumberToWords(DtInpatients.Rows(0)("IPN_PTPAYABLE")))))
                ' The insurance advance placeholder is always blanked here.
                html = html.Replace("[InsAdvance]", "")
                html = html.Replace("[nonInsuredAmnt]", If(IsDBNull(DtInpatients.Rows(0)("IPN_NONINSURED")),
                                             "", FormatNumber(DtInpatients.Rows(0)("IPN_NONINSURED"), Convert.ToInt32(decimalCount), , , TriState.True)))

                html = html.Replace("[ClAmount]", If(IsDBNull(DtInpatients.Rows(0)("IPN_CREDIT")),
                                               "", FormatNumber(DtInpatients.Rows(0)("IPN_CREDIT"), Convert.ToInt32(decimalCount), , , TriState.True)))
                html = html.Replace("[ClAmountInWords]", If(IsDBNull(DtInpatients.Rows(0)("IPN_CREDIT")),
                                               "", HttpUtility.HtmlEncode(NumberToWords(DtInpatients.Rows(0)("IPN_CREDIT")))))
                html = html.Replace("[User]", HttpUtility.HtmlEncode(Convert.ToString(If(IsDBNull(DtInpatients.Rows(0)("usc_name")),
                                               "", DtInpatients.Rows(0)("usc_name")))))
                ' A discount row is filled only when the value is present and greater than zero;
                ' otherwise its style placeholder becomes display:none to hide that row.
                If Not IsDBNull(DtInpatients.Rows(0)("IPN_DISCOUNT")) AndAlso DtInpatients.Rows(0)("IPN_DISCOUNT") > 0 Then

                    html = html.Replace("[Discount]", If(IsDBNull(DtInpatients.Rows(0)("IPN_DISCOUNT")),
                                              "", FormatNumber(DtInpatients.Rows(0)("IPN_DISCOUNT"), Convert.ToInt32(decimalCount), , , TriState.True)))
                Else
                    html = html.Replace("[discountstyle]", "display:none;")
                End If
                ' A missing customer name blanks the name and also hides the block that uses the
                ' [display] style placeholder.
                If Not IsDBNull(DtInpatients.Rows(0)("CUC_NAME")) Then
                    html = html.Replace("[customer]", HttpUtility.HtmlEncode(Convert.ToString(DtInpatients.Rows(0)("CUC_NAME"))))
                Else
                    html = html.Replace("[customer]", "")
                    html = html.Replace("[display]", "display:none;")
                End If
                ' Bed, patient type, name and address come from a second lookup keyed on the IP
                ' number of the header row, and are filled only if it returns a row.
                DtIpPatientDetails = assessmentBll.GetIpDetails(DtInpatients.Rows(0)("IP_NO"))
                If DtIpPatientDetails.Rows.Count > 0 Then
                    html = html.Replace("[Bed]", HttpUtility.HtmlEncode(Convert.ToString(If(IsDBNull(DtIpPatientDetails.Rows(0)("BDC_NO")), "", DtIpPatientDetails.Rows(0)("BDC_NO")))))
                    html = html.Replace("[PtType]", HttpUtility.HtmlEncode(Convert.ToString(If(IsDBNull(DtIpPatientDetails.Rows(0)("PTC_DESC")), "", DtIpPatientDetails.Rows(0)("PTC_DESC")))))
                    ' Convert.ToString turns DBNull into an empty string, so only an exact Y
                    ' appends the -MLC suffix to the template.
                    If Convert.ToString(DtIpPatientDetails.Rows(0)("IPC_MLC")) = "Y" Then
                        html = html.Replace("[mlc]", "-MLC")
                    Else
                        html = html.Replace("[mlc]", "")
                    End If
                    html = html.Replace("[PtName]", HttpUtility.HtmlEncode(Convert.ToString(If(IsDBNull(DtIpPatientDetails.Rows(0)("name")), "", DtIpPatientDetails.Rows(0)("name")))))
                    If IsDBNull(DtIpPatientDetails.Rows(0)("IPC_PRADD1")) Then
                        html = html.Replace("[Address1]", "")
                    Else
                        html = html.Replace("[Address1]", HttpUtility.HtmlEncode(Convert.ToString(DtIpPatientDetails.Rows(0)("IPC_PRADD1"))))
                    End If
                    If IsDBNull(DtIpPatientDetails.Rows(0)("IPC_PRADD2")) Then
                        html = html.Replace("[Address2]", "")
                    Else
                        html = html.Replace("[Address2]", HttpUtility.HtmlEncode(Convert.ToString(DtIpPatientDetails.Rows(0)("IPC_PRADD2"))))
                    End If
                    If IsDBNull(DtIpPatientDetails.Rows(0)("address")) Then
                        html = html.Replace("[Address3]", "")

                    Else
                        html = html.Replace("[Address3]", HttpUtility.HtmlEncode(Convert.ToString(DtIpPatientDetails.Rows(0)("address"))))
                    End If
                End If
            End If
            ' Detail lines for the same Slno feed both generated tables below.
            DtApprox = assessmentBll.GetApproxCalculationDetailDataView(Slno)
            Dim sb As New StringBuilder
            Dim slNumber As Integer = 0
            If DtApprox.Rows.Count > 0 Then
                sb.Append("<table style='width: 96%;margin-left: 2%;' cellspacing='0' cellpadding='0' class='RulledTable'>")
                sb.Append("<tr>")
                sb.Append("<th>Slno")
                sb.Append("</th>")
                sb.Append("<th>Description")
                sb.Append("</th>")
                sb.Append("<th style='text-align:right;'>Net Amount")
                sb.Append("</th>")
                sb.Append("</tr>")

                ' Advance receipt and refund rows are left out of the charges table and shown in
                ' their own table below.
                Dim Dv As DataView = New DataView(DtApprox, "PC_DESCRIPTION <>'IP Advance Receipt Details' and PC_DESCRIPTION <>'IP Advance Refund Details'", "BMD_DATE ASC,ORDERNO ASC,PC_DESCRIPTION ASC", DataViewRowState.CurrentRows)
                ' ToTable with distinct set to True gives one row per description, in the order of
                ' each description's first row under the view's date, order number and description
                ' sort.
                Dim dtCategories As DataTable = Dv.ToTable(True, "PC_DESCRIPTION")

                For Each dr As DataRow In dtCategories.Rows
                    sb.Append("<tr>")
                    sb.Append("<td style='text-align: left;'><b>")
                    slNumber = slNumber + 1
                    sb.Append(slNumber)
                    sb.Append("</b></td>")
                    sb.Append("<td ><div style='float: left;margin-left:2%;'><b>")
                    sb.Append(HttpUtility.HtmlEncode(Convert.ToString(dr("PC_DESCRIPTION"))))
                    sb.Append("</b></div></td>")
                    Dim totAmount As Double = 0
                    ' The totals are computed over the whole DtApprox filtered by description, and
                    ' single quotes are doubled so a description containing an apostrophe stays a
                    ' valid filter expression.
                    Dim Sumamount = DtApprox.Compute("Sum(ITN_AMOUNT)", "PC_DESCRIPTION='" & dr("PC_DESCRIPTION").ToString().Replace("'", "''") & "'")
                    Dim Sumdistamount = DtApprox.Compute("Sum(ITN_DISAMOUNT)", "PC_DESCRIPTION='" & dr("PC_DESCRIPTION").ToString().Replace("'", "''") & "'")
                    ' Net per category is gross minus discount, for example 1000 and 150 give 850;
                    ' a null discount uses the gross alone, and a null gross leaves the total at
                    ' 0.
                    If Not IsDBNull(Sumamount) And Not IsDBNull(Sumdistamount) Then
                        totAmount = Sumamount - Sumdistamount
                    ElseIf Not IsDBNull(Sumamount) And IsDBNull(Sumdistamount) Then
                        totAmount = Sumamount
                    End If
                    sb.Append("<td style='text-align: right;'><b>")
                    sb.Append(FormatNumber(totAmount, Convert.ToInt32(decimalCount), , , TriState.True))
                    sb.Append("</b></td>")
                    sb.Append("</tr>")
                Next
                sb.Append("</table>")
            End If
            ' Runs even when there are no detail rows, in which case the builder is empty and the
            ' placeholder is removed.
            html = html.Replace("[Details]", sb.ToString())
            slNumber = 0
            If DtApprox.Rows.Count > 0 Then
                ' Only advance receipt and refund rows are picked here, and they are the ones the
                ' charges view filtered out.
                Dim out = DtApprox.Select("PC_DESCRIPTION ='IP Advance Receipt Details' or PC_DESCRIPTION ='IP Advance Refund Details'")
                Dim Count As Integer = out.Count
                If Count > 0 Then
                    ' The builder still holds the charges table already placed into [Details], so
                    ' it is cleared before the advance table is built.
                    sb.Clear()
                    sb.Append("<table style='width: 96%;margin-left: 2%;' cellspacing='0' cellpadding='0' class='RulledTable'>")
                    sb.Append("<tr>")

                    sb.Append("<th>Slno")
                    sb.Append("</th>")
                    sb.Append("<th>Description")
                    sb.Append("</th>")
                    sb.Append("<th style='text-align:right;'>Net Amount")
                    sb.Append("</th>")
                    sb.Append("</tr>")
                    sb.Append("<tr>")
                    ' CopyToDataTable is reached only after Count is checked above, so the row
                    ' array it copies is never empty here.
                    Dim DvAdvnc As DataView = New DataView(DtApprox.Select("PC_DESCRIPTION ='IP Advance Receipt Details' or PC_DESCRIPTION ='IP Advance Refund Details'", "BMD_DATE ASC,ORDERNO ASC,PC_DESCRIPTION ASC").CopyToDataTable)
                    Dim dtAdvanceCategories As DataTable = DvAdvnc.ToTable(True, "PC_DESCRIPTION")

                    For Each dr As DataRow In dtAdvanceCategories.Rows
                        sb.Append("<tr>")

                        sb.Append("<td style='text-align: left;'><b>")
                        slNumber = slNumber + 1
                        sb.Append(slNumber)
                        sb.Append("</b></td>")
                        sb.Append("<td><div style='float: left;margin-left:2%;font-size:13px;'><b>")
                        sb.Append(HttpUtility.HtmlEncode(Convert.ToString(dr("PC_DESCRIPTION"))))
                        sb.Append("</b></div></td>")
                        Dim totAmount As Double = 0
                        ' Per-description totals follow the same gross-minus-discount rule as the
                        ' charges table.
                        Dim Sumamount = DtApprox.Compute("Sum(ITN_AMOUNT)", "PC_DESCRIPTION='" & dr("PC_DESCRIPTION").ToString().Replace("'", "''") & "'")
                        Dim Sumdistamount = DtApprox.Compute("Sum(ITN_DISAMOUNT)", "PC_DESCRIPTION='" & dr("PC_DESCRIPTION").ToString().Replace("'", "''") & "'")
                        If Not IsDBNull(Sumamount) And Not IsDBNull(Sumdistamount) Then
                            totAmount = Sumamount - Sumdistamount
                        ElseIf Not IsDBNull(Sumamount) And IsDBNull(Sumdistamount) Then
                            totAmount = Sumamount
                        End If
                        sb.Append("<td style='text-align: right;'><b>")
                        sb.Append(FormatNumber(totAmount, Convert.ToInt32(decimalCount), , , TriState.True))
                        sb.Append("</b></td>")

                    Next
                    sb.Append("</tr>")
                    sb.Append("</table>")
                Else
                    ' With no advance rows the builder is emptied, so the placeholder below is
                    ' replaced with an empty string.
                    sb.Clear()
                End If
                html = html.Replace("[IPAdvncDetails]", sb.ToString())
            Else
                html = html.Replace("[IPAdvncDetails]", "")
            End If
            PrintAreaDiv.InnerHtml = html
            PrintAreaDiv.Visible = True

        Catch Ex As Exception
            ' The log entry records the method name, the message and the raw request URL along
            ' with the exception itself.
            gfun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + Ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, Ex, "", "")
            RunScript("ShowError('Error','Something Wrong Happens ')", True)
        End Try
    End Sub

    ''' <summary>
    ''' Spells the integer part in Indian grouping; a fractional part is spelled recursively and
    ''' framed by the currency name and coin notation read from GetCurrency.
    ''' </summary>
    Public Shared Function NumberToWords(ByVal Num As Decimal) As String
        Dim CurrencyDt As New DataTable
        ' Rounds to two decimals without digit grouping, so the string converts back to a Decimal,
        ' for example 1234.567 becomes 1234.57.
        Num = FormatNumber(Num, 2, False, , False)
        Dim sb As New System.Text.StringBuilder()
        ' Convert.ToInt32 throws OverflowException for amounts above Int32.MaxValue, so larger
        ' values cannot be spelled by this function.
        Dim Rupees As Integer = Convert.ToInt32(Math.Floor(Num))
        ' The fraction is scaled to whole paisa, so 1234.57 gives Rupees 1234 and Paisa 57.
        Dim Paisa As Decimal = (Num - Rupees) * 100
        Dim Position As Integer = Rupees
        Dim LastPosition As Integer
        Dim d As Integer() = New Integer(4) {}
        Dim Words As String() = {"Thousand ", "Lakh ", "Crore "}
        Dim Tens As String() = {"Twenty ", "Thirty ", "Forty ", "Fifty ", "Sixty ", "Seventy ", "Eighty ", "Ninety "}
        Dim Ones As String() = {"", "One ", "Two ", "Three ", "Four ", "Five ", "Six ", "Seven ", "Eight ", "Nine "}
        Dim Ten_twenty As String() = {"Ten ", "Eleven ", "Twelve ", "Thirteen ", "Fourteen ", "Fifteen ", "Sixteen ", "Seventeen ", "Eighteen ", "Nineteen "}
        Dim i, j, OneDigit, TwoDigits, startWord As Integer

        ' This returns before the paisa are looked at, so 0.75 gives just Zero.
        If Rupees = 0 Then Return "Zero"

        ' Splits into groups where d(0) holds the last three digits, d(1) thousands, d(2) lakhs
        ' and d(3) crores; 12345678 gives 1, 23, 45 and 678 from crore down to units.
        d(0) = Convert.ToInt32(Math.Floor(Position Mod 1000))
        d(1) = Math.Floor(Position / 1000)
        d(2) = Math.Floor(Position / 100000)
        d(1) = Convert.ToInt32(Math.Floor(d(1) - 100 * d(2)))
        d(3) = Math.Floor(Position / 10000000)
        d(2) = Convert.ToInt32(Math.Floor(d(2) - 100 * d(3)))

        ' Finds the highest non-zero group so that the spelling starts from it.
        For i = 3 To 0 Step -1
            If d(i) <> 0 Then
                LastPosition = i
                Exit For
            End If
        Next

        ' Each group is spelled as hundreds, then " and ", then tens and ones, with the group's
        ' word added after it; 678 becomes Six Hundred and Seventy Eight.
        For j = LastPosition To 0 Step -1
            If d(j) <> 0 Then
                OneDigit = Convert.ToInt32(Math.Floor(d(j) Mod 10))
                TwoDigits = Math.Floor(d(j) / 10)
                startWord = Math.Floor(d(j) / 100)
                TwoDigits = TwoDigits - 10 * startWord
                If startWord > 0 Then sb.Append(Ones(startWord) & "Hundred ")
                If (OneDigit > 0 Or TwoDigits > 0) Then
                    If startWord > 0 Then sb.Append(" and ")
                    If TwoDigits = 0 Then
                        sb.Append(Ones(OneDigit))
                    ElseIf TwoDigits = 1 Then
                        sb.Append(Ten_twenty(OneDigit))
                    Else
                        ' Tens words start at Twenty, so the index is the tens digit minus two.
                        sb.Append(Tens(TwoDigits - 2) & Ones(OneDigit))
                    End If
                    ' Units, which is j = 0, have no group word; group j takes Words(j - 1), so
                    ' thousands, lakhs and crores map to indexes 0, 1 and 2.
                    If j <> 0 Then sb.Append(Words(j - 1))
                End If
            End If
        Next


        Dim PaisaWords As String = ""
        If Paisa > 0 Then
            ' The paisa amount is a whole number, so the recursive call returns bare words without
            ' a currency suffix.
            PaisaWords = NumberToWords(Paisa)
        End If
        Dim Tmp As String = ""
        ' Looks up the currency table on every call, including the recursive one, but only row 0
        ' is used and only when paisa words exist.
        CurrencyDt = New PharmacyStoreBLL().GetCurrency()
        If PaisaWords.Trim.Length > 0 Then
            ' With paisa, 12.50 reads Twelve, then the currency name, and Fifty, then the coin
            ' notation, then Only; without paisa, no currency name or Only is added.
            Tmp = sb.ToString() & CurrencyDt.Rows(0)("CURRANCY") & " and " & PaisaWords & CurrencyDt.Rows(0)("COINNOTATION") & " Only"
        Else
            Tmp = sb.ToString()
        End If
        Return Tmp
    End Function

    ''' <summary>
    ''' Codes M, F and T map to their labels; O, any other code, and Nothing all return Other.
    ''' </summary>
    Private Function GetGender(GenderCode As String) As String
        Select Case GenderCode
            Case "M"
                Return "Male"
            Case "F"
                Return "Female"
            Case "T"
                Return "Transgender"
            Case "O"
                Return "Other"
            Case Else
                Return "Other"
        End Select
    End Function
End Class
