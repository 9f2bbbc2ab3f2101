' Renders an approximate-calculation bill into PrintAreaDiv by loading an HTML template from the
' site's html folder and replacing its bracketed placeholders with database values. LoadApproxBill
' first reads the hospital's decimal setting into the page field decimalCount. Every amount
' formatted later depends on that field. Header placeholders are filled from the
' approximate-calculation header row, and patient placeholders from the patient row fetched by
' that header's IP_NO. Detail rows are split by PC_DESCRIPTION into a services table for [Details]
' and an advance receipt/refund table for [IPAdvncDetails], both built in one reused
' StringBuilder. Any exception is logged and reported through a client-side error script instead
' of rendering the bill.
Option Strict Off
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.IO

Partial Class Assessment_PrintPreview
    Inherits System.Web.UI.Page


#Region "ApproximateCalculationBill"


    ''' <summary>
    ''' Runs in a fixed order: hospital settings, template, header placeholders, patient
    ''' placeholders, services table, advance table, output. Later steps reuse decimalCount,
    ''' dtIpDetails and builder from earlier ones, so reordering the steps breaks the formatting or
    ''' the tables.
    ''' </summary>
    Private Sub LoadApproxBill()
        Dim datatable As New DataTable
        Dim str As String = ""
        Dim objGenFun As New GenFunction
        Dim objBLLAssmnt As New PAssessmentBLL
        Dim objCriteria As New Criteria
        Dim objDTOHosp As New HospitalDto
        Dim objBLLHosp As New HospitalBLL
        Try

            ' ElementAtOrDefault(0) gives Nothing when Retrieve returns no hospital rows. Reading
            ' HospitalDecimal on the next line then throws, and the Catch block reports it.
            objDTOHosp = objBLLHosp.Retrieve(objCriteria).ElementAtOrDefault(0)
            ' decimalCount sets the digits after the decimal point for every amount below. Each
            ' use goes through Convert.ToInt32, which rounds to the nearest even integer, so a
            ' setting of 2.5 becomes 2.
            decimalCount = Convert.ToDecimal(objDTOHosp.HospitalDecimal)
            objGenFun.CheckSession()
            ' Passes RunScript a jQuery call that hides the element with id imgbtnclose on the
            ' printed view.
            RunScript("$('#imgbtnclose').hide();", True)
            Dim sPath As String = Server.MapPath("~") + "\html\"
            Dim fInfo As New FileInfo(sPath & "AssessmentAproxCalcBill.html")
            Dim stemp As StreamReader
            stemp = fInfo.OpenText()
            ' The template is HTML-decoded before any replacement, so entity-encoded markup in the
            ' file becomes real tags. The placeholders are matched as literal bracketed tokens.
            str = Server.HtmlDecode(stemp.ReadToEnd())
            stemp.Close()
            objGenFun.HospitalInformation(str, "")

            ' Request("Slno") searches QueryString, Form, Cookies and ServerVariables in turn and
            ' yields Nothing when the key is absent. The same value keys both the header query and
            ' the detail query.
            Dim strIpNo As String = Request("Slno")
            Dim dtIpDetails As New DataTable
            dtIpDetails = objBLLAssmnt.GetApproxCalculationDataView("", "", strIpNo)
            ' When the header query returns no row, every header and patient placeholder stays in
            ' the template as written.
            If dtIpDetails.Rows.Count > 0 Then
                If Not IsDBNull(dtIpDetails.Rows(0)("IPD_FROM")) Then
                    ' String.Replace substitutes every occurrence, so a placeholder used twice in
                    ' the template is filled in both places.
                    str = str.Replace("[AdmnDate]", objGenFun.GetDateString(dtIpDetails.Rows(0)("IPD_FROM"), "dd/MM/yyyy"))
                Else
                    str = str.Replace("[AdmnDate]", "")
                End If

                If Not IsDBNull(dtIpDetails.Rows(0)("IPD_UPTO")) Then
                    str = str.Replace("[UptoDate]", objGenFun.GetDateString(dtIpDetails.Rows(0)("IPD_UPTO"), "dd/MM/yyyy"))
                Else
                    str = str.Replace("[UptoDate]", "")
                End If
                ' Text values are HTML-encoded so characters such as < or & in a name show as text
                ' instead of altering the markup. A DBNull value becomes an empty string.
                str = str.Replace("[ptno]", If(IsDBNull(dtIpDetails.Rows(0)("PT_NO")), "", Server.HtmlEncode(Convert.ToString(dtIpDetails.Rows(0)("PT_NO")))))
                str = str.Replace("[IpNo]", If(IsDBNull(dtIpDetails.Rows(0)("IP_NO")), "", Server.HtmlEncode(Convert.ToString(dtIpDetails.Rows(0)("IP_NO")))))
                str = str.Replace("[Doctor]", If(IsDBNull(dtIpDetails.Rows(0)("DOCTOR")), "", Server.HtmlEncode(Convert.ToString(dtIpDetails.Rows(0)("DOCTOR")))))
                str = str.Replace("[DepartMent]", If(IsDBNull(dtIpDetails.Rows(0)("DPC_DESC")), "", Server.HtmlEncode(Convert.ToString(dtIpDetails.Rows(0)("DPC_DESC")))))
                ' FormatNumber uses decimalCount digits and TriState.True for digit grouping. For
                ' example, 1234.5 with decimalCount 2 gives "1,234.50" under a culture that uses
                ' comma grouping.
                str = str.Replace("[NetAmount]", If(IsDBNull(dtIpDetails.Rows(0)("IPN_NETAMT")), "", FormatNumber(dtIpDetails.Rows(0)("IPN_NETAMT"), Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.True)))
                str = str.Replace("[GrosAmount]", If(IsDBNull(dtIpDetails.Rows(0)("IPN_GROSS")), "", FormatNumber(dtIpDetails.Rows(0)("IPN_GROSS"), Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.True)))
                str = str.Replace("[SalesReturn]", If(IsDBNull(dtIpDetails.Rows(0)("IPN_OTHER")), "", FormatNumber(dtIpDetails.Rows(0)("IPN_OTHER"), Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.True)))
                str = str.Replace("[CoPayAmount]", If(IsDBNull(dtIpDetails.Rows(0)("IPN_TOTCOPAYMENT")), "", FormatNumber(dtIpDetails.Rows(0)("IPN_TOTCOPAYMENT"), Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.True)))
                str = str.Replace("[Advance]", If(IsDBNull(dtIpDetails.Rows(0)("IPN_ADVANCE")), "", FormatNumber(dtIpDetails.Rows(0)("IPN_ADVANCE"), Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.True)))
                str = str.Replace("[PatientPayable]", If(IsDBNull(dtIpDetails.Rows(0)("IPN_PTPAYABLE")), "", FormatNumber(dtIpDetails.Rows(0)("IPN_PTPAYABLE"), Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.True)))
                ' The closing bracket makes [PatientPayable] and [PatientPayableInChar] distinct
                ' tokens, so replacing the first one earlier leaves the second intact for
                ' NumberToWords output. [ClAmount] and [ClAmountInWords] work the same way.
                str = str.Replace("[PatientPayableInChar]", If(IsDBNull(dtIpDetails.Rows(0)("IPN_PTPAYABLE")), "", NumberToWords(dtIpDetails.Rows(0)("IPN_PTPAYABLE"))))
                ' [InsAdvance] is always blanked here; no source column feeds it.
                str = str.Replace("[InsAdvance]", "")
                str = str.Replace("[nonInsuredAmnt]", If(IsDBNull(dtIpDetails.Rows(0)("IPN_NONINSURED")), "", FormatNumber(dtIpDetails.Rows(0)("IPN_NONINSURED"), Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.True)))
                str = str.Replace("[ClAmount]", If(IsDBNull(dtIpDetails.Rows(0)("IPN_CREDIT")), "", FormatNumber(dtIpDetails.Rows(0)("IPN_CREDIT"), Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.True)))
                str = str.Replace("[ClAmountInWords]", If(IsDBNull(dtIpDetails.Rows(0)("IPN_CREDIT")), "", NumberToWords(dtIpDetails.Rows(0)("IPN_CREDIT"))))
                str = str.Replace("[User]", If(IsDBNull(dtIpDetails.Rows(0)("usc_name")), "", Server.HtmlEncode(Convert.ToString(dtIpDetails.Rows(0)("usc_name")))))
                ' AndAlso keeps a DBNull discount from reaching the > 0 comparison. Only a
                ' positive discount fills [Discount]. A zero, negative or null discount turns
                ' [discountstyle] into display:none, which hides the discount line.
                If Not IsDBNull(dtIpDetails.Rows(0)("IPN_DISCOUNT")) AndAlso dtIpDetails.Rows(0)("IPN_DISCOUNT") > 0 Then
                    str = str.Replace("[Discount]", If(IsDBNull(dtIpDetails.Rows(0)("IPN_DISCOUNT")), "", FormatNumber(dtIpDetails.Rows(0)("IPN_DISCOUNT"), Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.True)))
                Else
                    str = str.Replace("[discountstyle]", "display:none;")
                End If
                ' A null customer name blanks [customer] and also sets [display] to display:none,
                ' which hides the template part that carries that style.
                If Not IsDBNull(dtIpDetails.Rows(0)("CUC_NAME")) Then
                    str = str.Replace("[customer]", Server.HtmlEncode(Convert.ToString(dtIpDetails.Rows(0)("CUC_NAME"))))
                Else
                    str = str.Replace("[customer]", "")
                    str = str.Replace("[display]", "display:none;")
                End If

                ' Patient details are fetched by the IP_NO from the header row, not by the request
                ' value. If that query returns no row, the bed, type, name and address
                ' placeholders are left unreplaced.
                Dim dtIpPatientDetails As DataTable = objBLLAssmnt.GetIpDetails(dtIpDetails.Rows(0)("IP_NO"))
                If dtIpPatientDetails.Rows.Count > 0 Then
                    str = str.Replace("[Bed]", If(IsDBNull(dtIpPatientDetails.Rows(0)("BDC_NO")), "", Server.HtmlEncode(Convert.ToString(dtIpPatientDetails.Rows(0)("BDC_NO")))))
                    str = str.Replace("[PtType]", If(IsDBNull(dtIpPatientDetails.Rows(0)("PTC_DESC")), "", Server.HtmlEncode(Convert.ToString(dtIpPatientDetails.Rows(0)("PTC_DESC")))))
                    ' Convert.ToString turns DBNull into an empty string, so a null MLC flag
                    ' counts as not "Y" and [mlc] is blanked.
                    If Convert.ToString(dtIpPatientDetails.Rows(0)("IPC_MLC")) = "Y" Then
                        str = str.Replace("[mlc]", "-MLC")
                    Else
                        str = str.Replace("[mlc]", "")
                    End If
                    str = str.Replace("[PtName]", If(IsDBNull(dtIpPatientDetails.Rows(0)("name")), "", Server.HtmlEncode(Convert.ToString(dtIpPatientDetails.Rows(0)("name")))))
                    ' Each address line is filled independently, so a null second line leaves a
                    ' blank between the first and third.
                    If IsDBNull(dtIpPatientDetails.Rows(0)("IPC_PRADD1")) Then
                        str = str.Replace("[Address1]", "")
                    Else
                        str = str.Replace("[Address1]", Server.HtmlEncode(Convert.ToString(dtIpPatientDetails.Rows(0)("IPC_PRADD1"))))
                    End If
                    If IsDBNull(dtIpPatientDetails.Rows(0)("IPC_PRADD2")) Then
                        str = str.Replace("[Address2]", "")
                    Else
                        str = str.Replace("[Address2]", Server.HtmlEncode(Convert.ToString(dtIpPatientDetails.Rows(0)("IPC_PRADD2"))))
                    End If
                    If IsDBNull(dtIpPatientDetails.Rows(0)("address")) Then
                        str = str.Replace("[Address3]", "")
                    Else
                        str = str.Replace("[Address3]", Server.HtmlEncode(Convert.ToString(dtIpPatientDetails.Rows(0)("address"))))
                    End If
                End If
            End If
            ' Detail rows are fetched by strIpNo whether or not a header row was found.
            datatable = objBLLAssmnt.GetApproxCalculationDetailDataView(strIpNo)
            Dim builder As New System.Text.StringBuilder()
            ' With no detail rows the builder stays empty, and [Details] below is replaced with an
            ' empty string.
            If datatable.Rows.Count > 0 Then

                builder.Append("<table style='width: 96%;margin-left: 2%;' cellspacing='0' cellpadding='0' class='RulledTable'>")
                builder.Append("<tr>")
                builder.Append("<th>Description")
                builder.Append("</th>")
                builder.Append("<th>Date")
                builder.Append("</th>")
                builder.Append("<th style='text-align:right;'>Qty")
                builder.Append("</th>")
                builder.Append("<th style='text-align:right;'>Rate")
                builder.Append("</th>")
                builder.Append("<th style='text-align:right;'>Gross Amount")
                builder.Append("</th>")
                ' The Discount column uses the same positive-discount test as the header. The
                ' header row therefore has 7 columns with a discount and 6 without.
                If Not IsDBNull(dtIpDetails.Rows(0)("IPN_DISCOUNT")) AndAlso dtIpDetails.Rows(0)("IPN_DISCOUNT") > 0 Then
                    builder.Append("<th style='text-align:right;'>Discount")
                    builder.Append("</th>")
                End If
                builder.Append("<th style='text-align:right;'>Net Amount")
                builder.Append("</th>")
                builder.Append("</tr>")



                ' Advance receipt and refund rows are excluded here and rendered in their own
                ' table later. ToTable(True, ...) keeps the first occurrence of each description
                ' in the sorted view. Categories are therefore listed by the date of their
                ' earliest row; if Lab rows start on an earlier day than Pharmacy rows, Lab comes
                ' first.
                Dim sqldtViewServices As New DataView(datatable, "PC_DESCRIPTION <>'IP Advance Receipt Details' and PC_DESCRIPTION <>'IP Advance Refund Details'", "BMD_DATE ASC,ORDERNO ASC,PC_DESCRIPTION ASC", DataViewRowState.CurrentRows)
                Dim dtDiffCategory = sqldtViewServices.ToTable(True, "PC_DESCRIPTION")


                For Each sRow As DataRow In dtDiffCategory.Rows
                    If Not IsDBNull(dtIpDetails.Rows(0)("IPN_DISCOUNT")) AndAlso dtIpDetails.Rows(0)("IPN_DISCOUNT") > 0 Then
                        ' The category label spans 6 or 5 columns and is followed by one total
                        ' cell. That makes 7 or 6 cells, matching the header, so the total lands
                        ' under Net Amount.
                        builder.Append("<td colspan='6'><div style='float: left;margin-left:2%;'><b>")
                    Else
                        builder.Append("<td colspan='5'><div style='float: left;margin-left:2%;'><b>")
                    End If

                    builder.Append(Server.HtmlEncode(Convert.ToString(sRow("PC_DESCRIPTION"))))
                    builder.Append("</b></div></td>")

                    ' Quotes in the description are doubled so the filter expression stays valid.
                    ' For example, Doctor's Fees becomes 'Doctor''s Fees'. Sum ignores null values
                    ' and returns DBNull when no matching row has a value.
                    Dim Amtsum = datatable.Compute("Sum(ITN_AMOUNT)", "PC_DESCRIPTION='" & sRow("PC_DESCRIPTION").ToString().Replace("'", "''") & "'")
                    Dim Dissum = datatable.Compute("Sum(ITN_DISAMOUNT)", "PC_DESCRIPTION='" & sRow("PC_DESCRIPTION").ToString().Replace("'", "''") & "'")
                    Dim TotalAmount As Double = 0

                    ' Example: amounts 100 and 50 with discounts 10 and null give 150 - 10 = 140.
                    ' When the amount sum is DBNull, the total stays 0 whatever the discount sum
                    ' is.
                    If Not IsDBNull(Amtsum) And Not IsDBNull(Dissum) Then
                        TotalAmount = Amtsum - Dissum
                    ElseIf Not IsDBNull(Amtsum) And IsDBNull(Dissum) Then
                        TotalAmount = Amtsum
                    End If

                    builder.Append("<td style='text-align: right;'><b>")
                    builder.Append(FormatNumber(TotalAmount, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.True))
                    builder.Append("</b></td>")

                    ' Select with only a filter returns rows in primary-key order, or in insertion
                    ' order without a key. Items inside a category are therefore not re-sorted by
                    ' date here.
                    Dim sqldtViewcategory As DataRow() = datatable.Select("PC_DESCRIPTION='" & sRow("PC_DESCRIPTION").ToString().Replace("'", "''") & "'")

                    For Each sdtRowCat As DataRow In sqldtViewcategory
                        ' Scheme items get a leading asterisk. Other items get a non-breaking
                        ' space instead, so their descriptions start at the same offset.
                        Dim sScheme As String = "&nbsp;"

                        If Not IsDBNull(sdtRowCat("RPC_SCHEME")) Then
                            If sdtRowCat("RPC_SCHEME") = "Y" Then
                                sScheme = "*"
                            End If
                        End If
                        builder.Append("<tr>")

                        builder.Append("<td style='width: 40%;'><div style='float: left;margin-left: 13%;font-weight: lighter;'>")
                        builder.Append(sScheme & "&nbsp;" & Server.HtmlEncode(Convert.ToString(sdtRowCat("ITC_DESC"))))
                        builder.Append("</div></td>")

                        ' A null BMD_DATE leaves the date cell empty instead of failing the row.
                        Dim ItemDate As String = ""
                        If Not IsDBNull(sdtRowCat("BMD_DATE")) Then
                            ItemDate = objGenFun.GetDateString(sdtRowCat("BMD_DATE"), "dd/MM/yyyy")
                        End If
                        builder.Append("<td style='width: 10%;'><div style='font-weight: lighter;text-align:left; '>")
                        builder.Append(ItemDate)
                        builder.Append("</div></td>")

                        Dim iquantity As Double = 0
                        Dim iRate As Double = 0
                        Dim iAmt As Double = 0
                        Dim iDisAmt As Double = 0
                        Dim iNetAmt As Double = 0

                        ' Each null numeric column is treated as 0, so the row still renders and
                        ' the net stays computable.
                        If Not IsDBNull(sdtRowCat("QTY")) Then
                            iquantity = sdtRowCat("QTY")
                        End If
                        builder.Append("<td style='text-align: right;font-weight: lighter;width: 10%;'>")
                        ' Quantity is formatted without digit grouping, unlike the amounts. For
                        ' example, 1500 with decimalCount 2 prints as "1500.00".
                        builder.Append(FormatNumber(iquantity, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                        builder.Append("</td>")

                        If Not IsDBNull(sdtRowCat("ITN_RATE")) Then
                            iRate = sdtRowCat("ITN_RATE")
                        End If
                        builder.Append("<td style='text-align: right;font-weight: lighter;width: 10%;'>")
                        builder.Append(FormatNumber(iRate, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.True))
                        builder.Append("</td>")

                        If Not IsDBNull(sdtRowCat("ITN_AMOUNT")) Then
                            iAmt = sdtRowCat("ITN_AMOUNT")
                        End If
                        builder.Append("<td style='text-align: right;font-weight: lighter;width: 10%;'> ")
                        builder.Append(FormatNumber(iAmt, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.True))
                        builder.Append("</td>")

                        If Not IsDBNull(sdtRowCat("ITN_DISAMOUNT")) Then
                            iDisAmt = sdtRowCat("ITN_DISAMOUNT")
                        End If
                        ' The row's discount cell is emitted only when the header shows a discount
                        ' column, so cell counts match the header.
                        If Not IsDBNull(dtIpDetails.Rows(0)("IPN_DISCOUNT")) AndAlso dtIpDetails.Rows(0)("IPN_DISCOUNT") > 0 Then
                            builder.Append("<td style='text-align: right;font-weight: lighter;width: 10%;'>")
                            builder.Append(FormatNumber(iDisAmt, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.True))
                            builder.Append("</td>")
                        End If
                        ' The net always subtracts the row discount, even when the discount column
                        ' is hidden. For example, gross 250 with discount 25 prints 225.
                        iNetAmt = iAmt - iDisAmt
                        builder.Append("<td style='text-align: right;font-weight: lighter;'>")
                        builder.Append(FormatNumber(iNetAmt, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.True))
                        builder.Append("</td>")
                        builder.Append("</tr>")
                    Next
                Next

                builder.Append("</tr>")
                builder.Append("</table>")

            End If
            ' The placeholder is replaced with whatever the builder holds: the services table, or
            ' an empty string when there were no detail rows.
            str = str.Replace("[Details]", builder.ToString())

            If datatable.Rows.Count > 0 Then
                ' The advance table is built only when at least one advance receipt or refund row
                ' exists.
                Dim inCount As Integer = datatable.Select("PC_DESCRIPTION ='IP Advance Receipt Details' or PC_DESCRIPTION ='IP Advance Refund Details'").Count
                If inCount > 0 Then
                    ' The builder still holds the services table already placed in [Details].
                    ' Clearing it keeps that table out of the advance section.
                    builder.Clear()

                    builder.Append("<table style='width: 96%;margin-left: 2%;' cellspacing='0' cellpadding='0' class='RulledTable'>")
                    builder.Append("<tr>")
                    builder.Append("<th>Description")
                    builder.Append("</th>")
                    builder.Append("<th>Date")
                    builder.Append("</th>")
                    builder.Append("<th style='text-align:right;'>Qty")
                    builder.Append("</th>")
                    builder.Append("<th style='text-align:right;'>Rate")
                    builder.Append("</th>")
                    builder.Append("<th style='text-align:right;'>Gross Amount")
                    builder.Append("</th>")
                    If Not IsDBNull(dtIpDetails.Rows(0)("IPN_DISCOUNT")) AndAlso dtIpDetails.Rows(0)("IPN_DISCOUNT") > 0 Then
                        builder.Append("<th style='text-align:right;'>Discount")
                        builder.Append("</th>")
                    End If
                    builder.Append("<th style='text-align:right;'>Net Amount")
                    builder.Append("</th>")
                    builder.Append("</tr>")
                    builder.Append("<tr>")
                    ' CopyToDataTable throws on an empty sequence, which is why this runs only
                    ' after inCount > 0. The sort makes the distinct descriptions on the next line
                    ' come out ordered by their earliest dated row.
                    Dim sqldtViewcustomer As New DataView(datatable.Select("PC_DESCRIPTION ='IP Advance Receipt Details' or PC_DESCRIPTION ='IP Advance Refund Details'", "BMD_DATE ASC,ORDERNO ASC,PC_DESCRIPTION ASC").CopyToDataTable())
                    Dim dtDiffCustomer = sqldtViewcustomer.ToTable(True, "PC_DESCRIPTION")
                    For Each sRowCust As DataRow In dtDiffCustomer.Rows
                        If Not IsDBNull(dtIpDetails.Rows(0)("IPN_DISCOUNT")) AndAlso dtIpDetails.Rows(0)("IPN_DISCOUNT") > 0 Then
                            builder.Append("<td colspan='6'><div style='float: left;margin-left:2%;'><b>")
                        Else
                            builder.Append("<td colspan='5'><div style='float: left;margin-left:2%;'><b>")
                        End If
                        builder.Append(Server.HtmlEncode(Convert.ToString(sRowCust("PC_DESCRIPTION"))))
                        builder.Append("</b></div></td>")
                        ' The sums run over the whole detail table, but the filter limits them to
                        ' this advance description. The total rules match the services table:
                        ' amount minus discount, or 0 when the amount sum is DBNull.
                        Dim Amtsum = datatable.Compute("Sum(ITN_AMOUNT)", "PC_DESCRIPTION='" & sRowCust("PC_DESCRIPTION").ToString().Replace("'", "''") & "'")
                        Dim Dissum = datatable.Compute("Sum(ITN_DISAMOUNT)", "PC_DESCRIPTION='" & sRowCust("PC_DESCRIPTION").ToString().Replace("'", "''") & "'")
                        Dim TotalAmount As Double = 0

                        If Not IsDBNull(Amtsum) And Not IsDBNull(Dissum) Then
                            TotalAmount = Amtsum - Dissum
                        ElseIf Not IsDBNull(Amtsum) And IsDBNull(Dissum) Then
                            TotalAmount = Amtsum
                        End If
                        builder.Append("<td style='text-align: right;'><b>")
                        builder.Append(FormatNumber(TotalAmount, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.True))
                        builder.Append("</b></td>")

                        ' Rows come back unsorted, in the same key or insertion order as the
                        ' services table.
                        Dim sqldtViewcustomer1 As DataRow() = datatable.Select("PC_DESCRIPTION='" & sRowCust("PC_DESCRIPTION").ToString().Replace("'", "''") & "'")
                        For Each sdtRowCust1 As DataRow In sqldtViewcustomer1
                            Dim iScheme As String = "&nbsp;"
                            If Not IsDBNull(sdtRowCust1("RPC_SCHEME")) Then
                                If sdtRowCust1("RPC_SCHEME") = "Y" Then
                                    iScheme = "*"
                                End If
                            End If
                            builder.Append("<tr>")
                            ' A null description still emits a 40% cell holding a non-breaking
                            ' space, so the remaining cells stay in their columns.
                            If Not IsDBNull(sdtRowCust1("ITC_DESC")) Then
                                builder.Append("<td style='width: 40%;'><div style='float: left;margin-left: 13%;font-weight: lighter;'>")
                                builder.Append(iScheme & "&nbsp;" & Server.HtmlEncode(Convert.ToString(sdtRowCust1("ITC_DESC"))))
                                builder.Append("</div></td>")
                            Else
                                builder.Append("<td style='width: 40%;'>")
                                builder.Append("&nbsp;")
                                builder.Append("</td>")
                            End If

                            Dim sCustDate As String = ""
                            If Not IsDBNull(sdtRowCust1("BMD_DATE")) Then
                                sCustDate = objGenFun.GetDateString(sdtRowCust1("BMD_DATE"), "dd/MM/yyyy")
                            End If
                            builder.Append("<td style='width: 10%;'><div style='font-weight: lighter;text-align:left; '>")
                            builder.Append(sCustDate)
                            builder.Append("</div></td>")

                            Dim iQty As Double = 0
                            Dim iUnitRate As Double = 0
                            Dim iGrosamt As Double = 0
                            Dim iDiscAmt As Double = 0
                            Dim iCustNet As Double = 0

                            If Not IsDBNull(sdtRowCust1("QTY")) Then
                                iQty = sdtRowCust1("QTY")
                            End If
                            builder.Append("<td style='text-align: right;font-weight: lighter;width: 10%;'>")
                            builder.Append(FormatNumber(iQty, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                            builder.Append("</td>")

                            If Not IsDBNull(sdtRowCust1("ITN_RATE")) Then
                                iUnitRate = sdtRowCust1("ITN_RATE")
                            End If
                            builder.Append("<td style='text-align: right;font-weight: lighter;width: 10%;'>")
                            builder.Append(FormatNumber(iUnitRate, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.True))
                            builder.Append("</td>")

                            If Not IsDBNull(sdtRowCust1("ITN_AMOUNT")) Then
                                iGrosamt = sdtRowCust1("ITN_AMOUNT")
                            End If
                            builder.Append("<td style='text-align: right;font-weight: lighter;width: 10%;'> ")
                            builder.Append(FormatNumber(iGrosamt, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.True))
                            builder.Append("</td>")

                            If Not IsDBNull(sdtRowCust1("ITN_DISAMOUNT")) Then
                                iDiscAmt = sdtRowCust1("ITN_DISAMOUNT")
                            End If
                            If Not IsDBNull(dtIpDetails.Rows(0)("IPN_DISCOUNT")) AndAlso dtIpDetails.Rows(0)("IPN_DISCOUNT") > 0 Then
                                builder.Append("<td style='text-align: right;font-weight: lighter;width: 10%;'>")
                                builder.Append(FormatNumber(iDiscAmt, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.True))
                                builder.Append("</td>")
                            End If
                            ' The net is gross minus discount; for example, 500 with no discount
                            ' shows 500.
                            iCustNet = iGrosamt - iDiscAmt
                            builder.Append("<td style='text-align: right;font-weight: lighter;'>")
                            builder.Append(FormatNumber(iCustNet, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.True))
                            builder.Append("</td>")
                            builder.Append("</tr>")
                        Next
                    Next
                    builder.Append("</tr>")
                    builder.Append("</table>")
                Else
                    ' Clearing here means [IPAdvncDetails] gets an empty string rather than the
                    ' services table that is still in the builder.
                    builder.Clear()
                End If

                ' This receives either the advance table or the empty cleared builder.
                str = str.Replace("[IPAdvncDetails]", builder.ToString())
            Else
                ' With no detail rows at all, the advance placeholder is simply removed.
                str = str.Replace("[IPAdvncDetails]", "")
            End If
            ' The fully substituted template is placed into PrintAreaDiv, and only then is the div
            ' made visible. An exception earlier leaves both untouched by this method.
            PrintAreaDiv.InnerHtml = str
            PrintAreaDiv.Visible = True

        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL, along with the exception object.
            objGenFun.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.Name _
                                    & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The user sees a generic error through ShowError, and the bill is not rendered.
            RunScript("ShowError('Error','Something Wrong Happens ')", True)
        End Try
    End Sub

#End Region


End Class
