' Builds a printable approximate inpatient bill by reading an HTML template from the site's html
' folder and filling its bracketed placeholders. Header values come from a bill summary row and an
' inpatient detail row. Two HTML tables of charge lines, grouped by category, are then generated.
' Ordinary charges fill [Details], and advance receipt and refund lines fill [IPAdvncDetails]. One
' test, whether the summary's IPN_DISCOUNT is above zero, decides the header's discount
' placeholder, each table's Discount column and the category colspans. The result is put into
' PrintAreaDiv, and any exception is logged and reported through a client script instead.
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO

Partial Class Assessment_PrintPreview
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Runs in one Try block, so a failure at any step leaves PrintAreaDiv untouched and only the
    ''' logged error and client error script take effect.
    ''' </summary>
    Private Sub LoadApproximateBill()
        ' dtIPDetail holds the admission details used for bed, patient type, name and address.
        ' dtDetail holds every charge line, including advance receipts and refunds.
        Dim dtIPDetail As DataTable, dtDetail As New DataTable
        Dim strTemplate As String = ""
        Dim nfunction As New GenFunction
        Dim PatientAssessmentBll As New PAssessmentBLL
        Try
            ' The session check runs before any file or data access, so nothing is read for a
            ' request that fails it.
            nfunction.CheckSession()
            ' sets display style none 
            RunScript("$('#imgbtnclose').hide();", True)
            ' Server.MapPath("~") gives the physical root of the application, and the template is
            ' read from its html subfolder.
            Dim mappath = Server.MapPath("~") + "\html\"

            Dim finfo As New FileInfo(mappath & "AssessmentAproximateCalcBill.html")
            ' The reader is closed by hand right after reading. An exception in ReadToEnd would
            ' skip that Close and go straight to the handler.
            Dim reader As StreamReader = finfo.OpenText()
            ' The template is HTML-decoded once after loading, and all placeholder values are
            ' inserted afterwards. Values inserted later are therefore not decoded again, and the
            ' text fields among them are HTML-encoded where they are inserted.
            strTemplate = Server.HtmlDecode(reader.ReadToEnd())
            reader.Close()
            ' Called with the raw template before any bill placeholder is filled.
            nfunction.HospitalInformation(strTemplate, "")
            ' Request.Item searches the query string, form, cookies and server variables in turn,
            ' so Slno may arrive by any of them. A missing key yields Nothing.
            Dim strIpNo As String = Request.Item("Slno")

            Dim DtpatentDt As New DataTable

            ' The request's Slno is passed as the third argument with the first two left empty.
            ' The same value later loads the charge lines.
            DtpatentDt = PatientAssessmentBll.GetApproxCalculationDataView("", "", strIpNo)

            ' With no summary row, no header placeholder is filled and the bracketed tokens stay
            ' in the output. The charge tables still read row 0 of this table, so they rely on a
            ' summary row existing whenever detail rows exist.
            If DtpatentDt.Rows.Count > 0 Then
                If Not IsDBNull(DtpatentDt.Rows(0).Item("IPD_FROM")) Then
                    ' Dates print as day/month/four-digit year, and a null date leaves the
                    ' placeholder blank rather than unreplaced.
                    strTemplate = strTemplate.Replace("[AdmnDate]", nfunction.GetDateString(CDate(DtpatentDt.Rows(0).Item("IPD_FROM")), "dd/MM/yyyy"))

                Else
                    strTemplate = strTemplate.Replace("[AdmnDate]", "")
                End If
                If Not IsDBNull(DtpatentDt.Rows(0).Item("IPD_UPTO")) Then
                    strTemplate = strTemplate.Replace("[UptoDate]", nfunction.GetDateString(CDate(DtpatentDt.Rows(0).Item("IPD_UPTO")), "dd/MM/yyyy"))
                Else
                    strTemplate = strTemplate.Replace("[UptoDate]", "")
                End If


                ' Text values are HTML-encoded before insertion so characters such as < or & in
                ' names print literally. A DBNull column gives an empty string.
                strTemplate = strTemplate.Replace("[ptno]", If(IsDBNull(DtpatentDt.Rows(0).Item("PT_NO")), "", Server.HtmlEncode(Convert.ToString(DtpatentDt.Rows(0).Item("PT_NO")))))
                strTemplate = strTemplate.Replace("[IpNo]", If(IsDBNull(DtpatentDt.Rows(0).Item("IP_NO")), "", Server.HtmlEncode(Convert.ToString(DtpatentDt.Rows(0).Item("IP_NO")))))
                strTemplate = strTemplate.Replace("[Doctor]", If(IsDBNull(DtpatentDt.Rows(0).Item("DOCTOR")), "", Server.HtmlEncode(Convert.ToString(DtpatentDt.Rows(0).Item("DOCTOR")))))
                strTemplate = strTemplate.Replace("[DepartMent]", If(IsDBNull(DtpatentDt.Rows(0).Item("DPC_DESC")), "", Server.HtmlEncode(Convert.ToString(DtpatentDt.Rows(0).Item("DPC_DESC")))))
                ' Money uses two decimals with digit grouping. For example, 12345.5 prints as
                ' "12,345.50".
                strTemplate = strTemplate.Replace("[NetAmount]", If(IsDBNull(DtpatentDt.Rows(0).Item("IPN_NETAMT")), "", FormatNumber(DtpatentDt.Rows(0).Item("IPN_NETAMT"), 2, , , True)))
                strTemplate = strTemplate.Replace("[GrosAmount]", If(IsDBNull(DtpatentDt.Rows(0).Item("IPN_GROSS")), "", FormatNumber(DtpatentDt.Rows(0).Item("IPN_GROSS"), 2, , , True)))
                strTemplate = strTemplate.Replace("[SalesReturn]", If(IsDBNull(DtpatentDt.Rows(0).Item("IPN_OTHER")),
                                                              "", FormatNumber(DtpatentDt.Rows(0).Item("IPN_OTHER"), 2, , , True)))
                strTemplate = strTemplate.Replace("[CoPayAmount]", If(IsDBNull(DtpatentDt.Rows(0).Item("IPN_TOTCOPAYMENT")),
                                                              "", FormatNumber(DtpatentDt.Rows(0).Item("IPN_TOTCOPAYMENT"), 2, , , True)))
                strTemplate = strTemplate.Replace("[Advance]", If(IsDBNull(DtpatentDt.Rows(0).Item("IPN_ADVANCE")),
                                                          "", FormatNumber(DtpatentDt.Rows(0).Item("IPN_ADVANCE"), 2, , , True)))
                strTemplate = strTemplate.Replace("[PatientPayable]", If(IsDBNull(DtpatentDt.Rows(0).Item("IPN_PTPAYABLE")),
                                                                 "", FormatNumber(DtpatentDt.Rows(0).Item("IPN_PTPAYABLE"), 2, , , True)))
                ' The patient payable amount is also written out in words through NumberToWords.
                ' This is skipped when the amount is null.
                strTemplate = strTemplate.Replace("[PatientPayableInChar]", If(IsDBNull(DtpatentDt.Rows(0).Item("IPN_PTPAYABLE")),
                                     "", NumberToWords(DtpatentDt.Rows(0).Item("IPN_PTPAYABLE"))))
                ' The insurance advance placeholder is always blanked and never fed from data.
                strTemplate = strTemplate.Replace("[InsAdvance]", "")

                strTemplate = strTemplate.Replace("[nonInsuredAmnt]", If(IsDBNull(DtpatentDt.Rows(0).Item("IPN_NONINSURED")),
                         "", FormatNumber(DtpatentDt.Rows(0).Item("IPN_NONINSURED"), 2, , , True)))
                strTemplate = strTemplate.Replace("[ClAmount]", If(IsDBNull(DtpatentDt.Rows(0).Item("IPN_CREDIT")),
                         "", FormatNumber(DtpatentDt.Rows(0).Item("IPN_CREDIT"), 2, , , True)))
                strTemplate = strTemplate.Replace("[ClAmountInWords]", If(IsDBNull(DtpatentDt.Rows(0).Item("IPN_CREDIT")),
                       "", NumberToWords(DtpatentDt.Rows(0).Item("IPN_CREDIT"))))

                ' The operator's name comes from the usc_name column of the summary row.
                strTemplate = strTemplate.Replace("[User]", If(IsDBNull(DtpatentDt.Rows(0).Item("usc_name")), "",
                                                       Server.HtmlEncode(Convert.ToString(DtpatentDt.Rows(0).Item("usc_name")))))
                ' The Item value is an Object, so "> 0" is a late-bound comparison. AndAlso keeps
                ' it from running on DBNull. With no discount the discount style placeholder
                ' becomes display:none, which hides whatever the template styles with it.
                If Not IsDBNull(DtpatentDt.Rows(0).Item("IPN_DISCOUNT")) AndAlso DtpatentDt.Rows(0).Item("IPN_DISCOUNT") > 0 Then
                    strTemplate = strTemplate.Replace("[Discount]", If(IsDBNull(DtpatentDt.Rows(0).Item("IPN_DISCOUNT")),
                                                               "", FormatNumber(DtpatentDt.Rows(0).Item("IPN_DISCOUNT"), 2, , , True)))
                Else
                    strTemplate = strTemplate.Replace("[discountstyle]", "display:none;")
                End If
                If Not IsDBNull(DtpatentDt.Rows(0).Item("CUC_NAME")) Then
                    ' CStr is used only on the non-null branch. A missing customer both blanks the
                    ' name and hides the part styled with [display].
                    strTemplate = strTemplate.Replace("[customer]", Server.HtmlEncode(CStr(DtpatentDt.Rows(0).Item("CUC_NAME"))))
                Else
                    strTemplate = strTemplate.Replace("[customer]", "")
                    strTemplate = strTemplate.Replace("[display]", "display:none;")
                End If

                ' The admission lookup is keyed by IP_NO from the summary row, not by the raw Slno
                ' from the request.
                dtIPDetail = PatientAssessmentBll.GetIpDetails(DtpatentDt.Rows(0).Item("IP_NO"))
                If dtIPDetail.Rows.Count > 0 Then
                    strTemplate = strTemplate.Replace("[Bed]", If(IsDBNull(dtIPDetail.Rows(0).Item("BDC_NO")), "",
                                                          Server.HtmlEncode(Convert.ToString(dtIPDetail.Rows(0).Item("BDC_NO")))))
                    strTemplate = strTemplate.Replace("[PtType]", If(IsDBNull(dtIPDetail.Rows(0).Item("PTC_DESC")), "",
                                                             Server.HtmlEncode(Convert.ToString(dtIPDetail.Rows(0).Item("PTC_DESC")))))
                    ' Convert.ToString turns DBNull into an empty string, so a null flag counts as
                    ' non-MLC. Only an exact "Y" adds the "-MLC" suffix.
                    If Convert.ToString(dtIPDetail.Rows(0).Item("IPC_MLC")) = "Y" Then
                        strTemplate = strTemplate.Replace("[mlc]", "-MLC")
                    Else
                        strTemplate = strTemplate.Replace("[mlc]", "")
                    End If
                    strTemplate = strTemplate.Replace("[PtName]", If(IsDBNull(dtIPDetail.Rows(0).Item("name")), "", Server.HtmlEncode(Convert.ToString(dtIPDetail.Rows(0).Item("name")))))

                    If IsDBNull(dtIPDetail.Rows(0).Item("IPC_PRADD1")) Then
                        strTemplate = strTemplate.Replace("[Address1]", "")
                    Else
                        ' Addresses are proper-cased before encoding. For example, "12 MAIN ROAD"
                        ' becomes "12 Main Road".
                        strTemplate = strTemplate.Replace("[Address1]", Server.HtmlEncode(StrConv(dtIPDetail.Rows(0).Item("IPC_PRADD1"), VbStrConv.ProperCase)))
                    End If
                    If IsDBNull(dtIPDetail.Rows(0).Item("IPC_PRADD2")) Then
                        strTemplate = strTemplate.Replace("[Address2]", "")
                    Else
                        strTemplate = strTemplate.Replace("[Address2]", Server.HtmlEncode(StrConv(dtIPDetail.Rows(0).Item("IPC_PRADD2"), VbStrConv.ProperCase)))
                    End If
                    If IsDBNull(dtIPDetail.Rows(0).Item("address")) Then
                        strTemplate = strTemplate.Replace("[Address3]", "")
                    Else
                        strTemplate = strTemplate.Replace("[Address3]", Server.HtmlEncode(StrConv(dtIPDetail.Rows(0).Item("address"), VbStrConv.ProperCase)))
                    End If

                End If

            End If


            ' These working values are shared by both tables and reset before each charge line, so
            ' no value carries over from the previous row.
            Dim _qty As Double = 0
            Dim _rate As Double = 0
            Dim _amount As Double
            Dim _disacmount, _netamnount As Double
            Dim sScheme As String
            ' Loads every charge line for the same Slno. Both tables and both category loops
            ' filter this one table.
            dtDetail = PatientAssessmentBll.GetApproxCalculationDetailDataView(strIpNo)

            Dim strResultTable As New System.Text.StringBuilder
            ' With no detail rows the builder stays empty, so [Details] is replaced with an empty
            ' string further down.
            If dtDetail.Rows.Count > 0 Then
                strResultTable.Append("<table style='width: 96%;margin-left: 2%;' cellspacing='0' cellpadding='0' class='RulledTable'>")
                strResultTable.Append("<tr>")
                strResultTable.Append("<th>Description")
                strResultTable.Append("</th>")
                strResultTable.Append("<th>Date")
                strResultTable.Append("</th>")
                strResultTable.Append("<th style='text-align:right;'>Qty")
                strResultTable.Append("</th>")
                strResultTable.Append("<th style='text-align:right;'>Rate")
                strResultTable.Append("</th>")
                strResultTable.Append("<th style='text-align:right;'>Gross Amount")
                strResultTable.Append("</th>")
                ' The Discount header appears only when the bill-level discount is above zero. The
                ' same test at each row keeps the header and row cells in step.
                If Not IsDBNull(DtpatentDt.Rows(0).Item("IPN_DISCOUNT")) AndAlso DtpatentDt.Rows(0).Item("IPN_DISCOUNT") > 0 Then
                    strResultTable.Append("<th style='text-align:right;'>Discount")
                    strResultTable.Append("</th>")
                End If
                strResultTable.Append("<th style='text-align:right;'>Net Amount")
                strResultTable.Append("</th>")
                strResultTable.Append("</tr>")
                ' Advance receipt and refund rows are excluded here and printed in their own table
                ' further down. Charges are ordered by ORDERNO, then category, then date.
                Dim Dv As New DataView(dtDetail, "PC_DESCRIPTION <>'IP Advance Receipt Details' and PC_DESCRIPTION <>'IP Advance Refund Details'", "ORDERNO ASC,PC_DESCRIPTION ASC,BMD_DATE ASC", DataViewRowState.CurrentRows)
                ' ToTable with distinct=True keeps the first occurrence of each category in the
                ' view's sort order. For example, Pharmacy with ORDERNO 1 prints before Laboratory
                ' with ORDERNO 2.
                Dim dtNew As DataTable = Dv.ToTable(True, "PC_DESCRIPTION")

                For Each drv As DataRow In dtNew.Rows
                    If Not IsDBNull(DtpatentDt.Rows(0).Item("IPN_DISCOUNT")) AndAlso DtpatentDt.Rows(0).Item("IPN_DISCOUNT") > 0 Then
                        ' The category heading's colspan follows the same discount test, 6 with a
                        ' Discount column and 5 without.
                        strResultTable.Append("<tr><td colspan='6'><div style='float: left;margin-left:2%;'><b>")
                    Else
                        strResultTable.Append("<tr><td colspan='5'><div style='float: left;margin-left:2%;'><b>")
                    End If

                    strResultTable.Append(Server.HtmlEncode(Convert.ToString(drv("PC_DESCRIPTION"))))
                    strResultTable.Append("</b></div></td>")
                    ' Category totals are summed over all detail rows of that category. For
                    ' example, a gross of 1500 less a discount of 150 prints as "1,350.00".
                    Dim sumGross As Object = dtDetail.Compute("Sum(ITN_AMOUNT)", "PC_DESCRIPTION='" & drv("PC_DESCRIPTION").ToString().Replace("'", "''") & "'")
                    Dim sumdisc As Object = dtDetail.Compute("Sum(ITN_DISAMOUNT)", "PC_DESCRIPTION='" & drv("PC_DESCRIPTION").ToString().Replace("'", "''") & "'")
                    Dim totAmt As Double = 0
                    ' A null gross leaves the total at 0 even if discounts exist. A null discount
                    ' sum uses the gross alone.
                    If Not IsDBNull(sumGross) And Not IsDBNull(sumdisc) Then
                        totAmt = sumGross - sumdisc
                    ElseIf Not IsDBNull(sumGross) And IsDBNull(sumdisc) Then
                        totAmt = sumGross

                    End If
                    strResultTable.Append("<td style='text-align: right;'><b>")
                    ' Select always finds at least one row here because the category came from
                    ' dtDetail itself, so CopyToDataTable is never given an empty set. Only the
                    ' first row of the category is checked below.
                    Dim dtdisc As DataTable = dtDetail.Select("PC_DESCRIPTION='" & drv("PC_DESCRIPTION").ToString().Replace("'", "''") & "'").CopyToDataTable
                    ' If the category's first line has MOC_CODE "ROM", no item description and a
                    ' zero or null quantity, the category total is left blank instead of printed.
                    If ((Convert.ToString(dtdisc.Rows(0).Item("MOC_CODE")) = "ROM") And IsDBNull(dtdisc.Rows(0).Item("ITC_DESC"))) And (If(IsDBNull(dtdisc.Rows(0).Item("QTY")), 0, dtdisc.Rows(0).Item("QTY")) = 0) Then
                        strResultTable.Append("")
                    Else
                        strResultTable.Append(FormatNumber(totAmt, 2, , , True))
                    End If
                    strResultTable.Append("</b></td></tr>")

                    ' These rows come back in the order Select returns, not the ORDERNO and date
                    ' order of the view used to list the categories.
                    For Each drVItm As DataRow In dtDetail.Select("PC_DESCRIPTION='" & drv("PC_DESCRIPTION").ToString().Replace("'", "''") & "'")
                        ' Lines matching the same ROM, no-description, zero-quantity test are left
                        ' out of the item list, though their amounts still count in the category
                        ' sum above.
                        If ((Convert.ToString(drVItm.Item("MOC_CODE")) = "ROM") And IsDBNull(drVItm.Item("ITC_DESC"))) And (If(IsDBNull(drVItm.Item("QTY")), 0, drVItm.Item("QTY")) = 0) Then
                            Continue For
                        End If

                        ' Scheme items are marked with "*", and other items get a non-breaking
                        ' space so descriptions stay aligned.
                        sScheme = "&nbsp;"

                        If Not IsDBNull(drVItm.Item("RPC_SCHEME")) Then
                            If drVItm.Item("RPC_SCHEME") = "Y" Then
                                sScheme = "*"
                            End If
                        End If


                        strResultTable.Append("<tr>")
                        strResultTable.Append("<td style='width: 40%;'><div style='float: left;margin-left: 13%;font-weight: lighter;'>")
                        ' Convert.ToString maps a null description to an empty string before
                        ' encoding.
                        strResultTable.Append(sScheme + "&nbsp;" & Server.HtmlEncode(Convert.ToString(drVItm.Item("ITC_DESC"))))
                        strResultTable.Append("</div></td>")
                        Dim _Date As String = ""
                        If Not IsDBNull(drVItm.Item("BMD_DATE")) Then
                            _Date = nfunction.GetDateString(CDate(drVItm.Item("BMD_DATE")), "dd/MM/yyyy")

                        End If
                        strResultTable.Append("<td style='width: 10%;'><div style='font-weight: lighter;text-align:left; '>")

                        strResultTable.Append(_Date)
                        strResultTable.Append("</div></td>")
                        _qty = 0
                        If Not IsDBNull(drVItm.Item("QTY")) Then

                            _qty = drVItm.Item("QTY")
                        End If
                        strResultTable.Append("<td style='text-align: right;font-weight: lighter;width: 10%;'>")
                        ' Quantity is printed without digit grouping. For example, 1500 prints as
                        ' "1500.00" while money prints as "1,500.00".
                        strResultTable.Append(FormatNumber(_qty, 2, , , TriState.False))
                        strResultTable.Append("</td>")
                        _rate = 0
                        If Not IsDBNull(drVItm.Item("ITN_RATE")) Then

                            _rate = drVItm.Item("ITN_RATE")
                        End If
                        strResultTable.Append("<td style='text-align: right;font-weight: lighter;width: 10%;'>")
                        strResultTable.Append(FormatNumber(_rate, 2, , , True))
                        strResultTable.Append("</td>")
                        _amount = 0
                        If Not IsDBNull(drVItm.Item("ITN_AMOUNT")) Then
                            _amount = drVItm.Item("ITN_AMOUNT")

                        End If
                        strResultTable.Append("<td style='text-align: right;font-weight: lighter;width: 10%;'> ")
                        strResultTable.Append(FormatNumber(_amount, 2, , , True))
                        strResultTable.Append("</td>")
                        _disacmount = 0

                        If Not IsDBNull(drVItm.Item("ITN_DISAMOUNT")) Then
                            _disacmount = drVItm.Item("ITN_DISAMOUNT")
                        End If
                        ' The line's discount cell is emitted only when the bill-level discount is
                        ' above zero. The net below still subtracts the line discount either way.
                        If Not IsDBNull(DtpatentDt.Rows(0).Item("IPN_DISCOUNT")) AndAlso DtpatentDt.Rows(0).Item("IPN_DISCOUNT") > 0 Then
                            strResultTable.Append("<td style='text-align: right;font-weight: lighter;width: 10%;'>")
                            strResultTable.Append(FormatNumber(_disacmount, 2, , , True))
                            strResultTable.Append("</td>")

                        End If
                        ' Net per line is gross less line discount. For example, 400 with 40 off
                        ' prints as "360.00".
                        _netamnount = _amount - _disacmount
                        strResultTable.Append("<td style='text-align: right;font-weight: lighter;'>")
                        strResultTable.Append(FormatNumber(_netamnount, 2, , , True))
                        strResultTable.Append("</td>")
                        strResultTable.Append("</tr>")
                    Next
                Next

                strResultTable.Append("</tr>")

                strResultTable.Append("</table>")

            End If

            ' [Details] is filled before the builder is cleared and reused for the advance table.
            ' Reversing these steps would lose the charge table.
            strTemplate = strTemplate.Replace("[Details]", strResultTable.ToString)
            If dtDetail.Rows.Count > 0 Then

                ' Counts advance receipt and refund lines. When there are none, the advance
                ' placeholder is cleared instead of showing an empty table.
                Dim Cnt As Integer = dtDetail.Select("PC_DESCRIPTION ='IP Advance Receipt Details' or PC_DESCRIPTION ='IP Advance Refund Details'").Count
                If Cnt > 0 Then
                    ' The builder is emptied so the advance table does not include the charge
                    ' table already inserted.
                    strResultTable.Clear()
                    strResultTable.Append("<table style='width: 96%;margin-left: 2%;' cellspacing='0' cellpadding='0' class='RulledTable'>")
                    strResultTable.Append("<tr>")
                    strResultTable.Append("<th>Description")
                    strResultTable.Append("</th>")
                    strResultTable.Append("<th>Date")
                    strResultTable.Append("</th>")
                    strResultTable.Append("<th style='text-align:right;'>Qty")
                    strResultTable.Append("</th>")
                    strResultTable.Append("<th style='text-align:right;'>Rate")
                    strResultTable.Append("</th>")
                    strResultTable.Append("<th style='text-align:right;'>Gross Amount")
                    strResultTable.Append("</th>")
                    If Not IsDBNull(DtpatentDt.Rows(0).Item("IPN_DISCOUNT")) AndAlso DtpatentDt.Rows(0).Item("IPN_DISCOUNT") > 0 Then
                        strResultTable.Append("<th style='text-align:right;'>Discount")
                        strResultTable.Append("</th>")
                    End If
                    strResultTable.Append("<th style='text-align:right;'>Net Amount")
                    strResultTable.Append("</th>")
                    strResultTable.Append("</tr>")
                    strResultTable.Append("<tr>")
                    ' Advance lines are sorted by date first and then ORDERNO, unlike the charge
                    ' table. Distinct categories therefore appear in order of their earliest dated
                    ' line.
                    Dim Dv As New DataView(dtDetail.Select("PC_DESCRIPTION ='IP Advance Receipt Details' or PC_DESCRIPTION ='IP Advance Refund Details'", "BMD_DATE ASC,ORDERNO ASC,PC_DESCRIPTION ASC").CopyToDataTable)
                    Dim dtNew As DataTable = Dv.ToTable(True, "PC_DESCRIPTION")

                    For Each drv As DataRow In dtNew.Rows
                        If Not IsDBNull(DtpatentDt.Rows(0).Item("IPN_DISCOUNT")) AndAlso DtpatentDt.Rows(0).Item("IPN_DISCOUNT") > 0 Then
                            strResultTable.Append("<td colspan='6'><div style='float: left;margin-left:2%;'><b>")
                        Else
                            strResultTable.Append("<td colspan='5'><div style='float: left;margin-left:2%;'><b>")
                        End If

                        strResultTable.Append(Server.HtmlEncode(Convert.ToString(drv("PC_DESCRIPTION"))))
                        strResultTable.Append("</b></div></td>")
                        ' Totals use the same quote escaping and null handling as the charge
                        ' table, summed over all rows of that advance category.
                        Dim sumGross As Object = dtDetail.Compute("Sum(ITN_AMOUNT)", "PC_DESCRIPTION='" & drv("PC_DESCRIPTION").ToString().Replace("'", "''") & "'")
                        Dim sumdisc As Object = dtDetail.Compute("Sum(ITN_DISAMOUNT)", "PC_DESCRIPTION='" & drv("PC_DESCRIPTION").ToString().Replace("'", "''") & "'")

                        Dim totAmt As Double = 0
                        If Not IsDBNull(sumGross) And Not IsDBNull(sumdisc) Then
                            totAmt = sumGross - sumdisc
                        ElseIf Not IsDBNull(sumGross) And IsDBNull(sumdisc) Then
                            totAmt = sumGross

                        End If
                        strResultTable.Append("<td style='text-align: right;'><b>")
                        ' Advance category totals are always printed, with no ROM check.
                        strResultTable.Append(FormatNumber(totAmt, 2, , , True))
                        strResultTable.Append("</b></td>")

                        ' Every advance line is listed, with no skip rule.
                        For Each drVItm As DataRow In dtDetail.Select("PC_DESCRIPTION='" & drv("PC_DESCRIPTION").ToString().Replace("'", "''") & "'")
                            sScheme = "&nbsp;"
                            If Not IsDBNull(drVItm.Item("RPC_SCHEME")) Then
                                If drVItm.Item("RPC_SCHEME") = "Y" Then
                                    sScheme = "*"
                                End If
                            End If
                            strResultTable.Append("<tr>")
                            ' An advance line without a description gets a blank cell, so the date
                            ' and amount columns stay in place.
                            If Not IsDBNull(drVItm.Item("ITC_DESC")) Then
                                strResultTable.Append("<td style='width: 40%;'><div style='float: left;margin-left: 13%;font-weight: lighter;'>")
                                strResultTable.Append(sScheme + "&nbsp;" & Server.HtmlEncode(Convert.ToString(drVItm.Item("ITC_DESC"))))
                                strResultTable.Append("</div></td>")
                            Else
                                strResultTable.Append("<td style='width: 40%;'>")
                                strResultTable.Append("&nbsp;")
                                strResultTable.Append("</td>")
                            End If

                            Dim _Date As String = ""
                            If Not IsDBNull(drVItm.Item("BMD_DATE")) Then
                                _Date = nfunction.GetDateString(CDate(drVItm.Item("BMD_DATE")), "dd/MM/yyyy")

                            End If
                            strResultTable.Append("<td style='width: 10%;'><div style='font-weight: lighter;text-align:left; '>")

                            strResultTable.Append(_Date)
                            strResultTable.Append("</div></td>")
                            _qty = 0
                            If Not IsDBNull(drVItm.Item("QTY")) Then

                                _qty = drVItm.Item("QTY")
                            End If
                            strResultTable.Append("<td style='text-align: right;font-weight: lighter;width: 10%;'>")
                            strResultTable.Append(FormatNumber(_qty, 2, , , TriState.False))
                            strResultTable.Append("</td>")
                            _rate = 0
                            If Not IsDBNull(drVItm.Item("ITN_RATE")) Then

                                _rate = drVItm.Item("ITN_RATE")
                            End If
                            strResultTable.Append("<td style='text-align: right;font-weight: lighter;width: 10%;'>")
                            strResultTable.Append(FormatNumber(_rate, 2, , , True))
                            strResultTable.Append("</td>")
                            _amount = 0
                            If Not IsDBNull(drVItm.Item("ITN_AMOUNT")) Then
                                _amount = drVItm.Item("ITN_AMOUNT")

                            End If
                            strResultTable.Append("<td style='text-align: right;font-weight: lighter;width: 10%;'> ")
                            strResultTable.Append(FormatNumber(_amount, 2, , , True))
                            strResultTable.Append("</td>")
                            _disacmount = 0

                            If Not IsDBNull(drVItm.Item("ITN_DISAMOUNT")) Then
                                _disacmount = drVItm.Item("ITN_DISAMOUNT")
                            End If
                            If Not IsDBNull(DtpatentDt.Rows(0).Item("IPN_DISCOUNT")) AndAlso DtpatentDt.Rows(0).Item("IPN_DISCOUNT") > 0 Then
                                strResultTable.Append("<td style='text-align: right;font-weight: lighter;width: 10%;'>")
                                strResultTable.Append(FormatNumber(_disacmount, 2, , , True))
                                strResultTable.Append("</td>")
                            End If
                            ' Net is computed the same way as in the charge table. For example, a
                            ' 5000 receipt with no discount prints 5,000.00 in both the gross and
                            ' net columns.
                            _netamnount = _amount - _disacmount
                            strResultTable.Append("<td style='text-align: right;font-weight: lighter;'>")
                            strResultTable.Append(FormatNumber(_netamnount, 2, , , True))
                            strResultTable.Append("</td>")
                            strResultTable.Append("</tr>")
                        Next

                    Next
                    strResultTable.Append("</tr>")
                    strResultTable.Append("</table>")


                Else
                    ' With no advance lines the builder is cleared, so [IPAdvncDetails] is
                    ' replaced with an empty string.
                    strResultTable.Clear()


                End If
                strTemplate = strTemplate.Replace("[IPAdvncDetails]", strResultTable.ToString)
            Else
                ' With no detail rows at all, the advance placeholder is blanked directly.
                strTemplate = strTemplate.Replace("[IPAdvncDetails]", "")
            End If
            ' The fully substituted template is written as raw markup. The encoding done earlier
            ' is what keeps data from acting as HTML.
            PrintAreaDiv.InnerHtml = strTemplate
            PrintAreaDiv.Visible = True
        Catch ex As Exception

            ' The log entry records the method name, the exception message and the raw request
            ' URL, and passes the exception itself to the logger.
            nfunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The user sees only a generic error dialog. Details are kept in the log.
            RunScript("ShowError('Error','Something Wrong Happens ')", True)
        End Try
    End Sub

End Class
