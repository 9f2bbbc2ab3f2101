Imports Xunit

Public Class ApproxBillTests

    ''' <summary>An admission's approximate bill: room rent, a room line with no item, pharmacy and an advance receipt.</summary>
    Private Shared Function WithBill(ByVal discount As Integer) As Branch
        Dim branch As New Branch
        ' Bill totals are gross 13000, net 12345.678 (printed rounded as 12,345.68), patient
        ' payable 7345.5 and credit 5000, and the discount argument goes into the bill row. The
        ' detail lines are a private room at 2 × 3000 = 6000, a room line with no item and all
        ' zeros, pharmacy at 10 × 2.5 = 250 less a 10 discount with flag 'Y', and a 5000 advance
        ' whose MOC_CODE is empty.
        branch.Db("INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTC_SEX) VALUES (@k, 'John Mathew', 'M'); INSERT INTO PATIENT_TYPE VALUES (@k, 'General');" &
            "INSERT INTO DOCTOR VALUES (@k, 'Ravi Kumar', 'Orthopaedics'); INSERT INTO CUSTOMER VALUES (@k, 'Star Insurance');" &
            "INSERT INTO INPATIENT (IP_NO, PT_NO, HO_CODE, DO_CODE, PTCODE, CU_CODE, BDC_NO, IPC_MLC, IPC_PRADD1, IPC_PRADD2, IPC_PRADD3, IPD_FROM)" &
            " VALUES (@k, @k, @k, @k, @k, @k, 'B-12', 'Y', '12 LAKE VIEW', 'KOCHI', 'KERALA', '2026-12-09');" &
            "INSERT INTO IP_BILL VALUES (@k, '2026-12-16', 12345.678, 13000, 0, 0, 5000, 7345.5, 0, 5000, " & discount & ", @k);" &
            "INSERT INTO IP_BILL_DETAIL VALUES (@k, 'Room Rent', 'ROM', 'Private Room', '2026-12-10', 1, 2, 3000, 6000, 0, 'N')," &
            " (@k, 'Room Rent', 'ROM', NULL, '2026-12-11', 1, 0, 0, 0, 0, NULL), (@k, 'Pharmacy', 'PHA', 'Paracetamol', '2026-12-11', 2, 10, 2.5, 250, 10, 'Y')," &
            " (@k, 'IP Advance Receipt Details', '', NULL, '2026-12-10', 3, 0, 0, 5000, 0, NULL);")
        Return branch
    End Function

    Private Shared Sub AssertHeader(ByVal text As String, ByVal k As String, ByVal address As String)
        ' The IP number gets -MLC because IPC_MLC is 'Y', and the three address lines are joined
        ' with single spaces. Callers pass the address because the form 95 layout prints it in
        ' proper case.
        Assert.Contains("Patient No: " & k & " IP No: " & k & "-MLC Name: John Mathew Admitted on: 09/12/2026 Up to: 16/12/2026 Bed: B-12 Doctor: Ravi Kumar Department: Orthopaedics Patient type: General Address: " & address & " Customer: Star Insurance", text)
        Assert.Contains("Gross Amount 13,000.00 Discount 654.00 Sales Return 0.00 Net Amount 12,345.68 ", text)
        ' Payable 7345.5 is spelled out in rupees and paise. The preparer expected here is 'user '
        ' followed by the branch code.
        Assert.Contains("Patient Payable 7,345.50 Seven Thousand Three Hundred and Forty Five Rupees and Fifty Paise Only Credit Amount 5,000.00 Five Thousand Prepared by: user " & k, text)
    End Sub

    <Fact>
    Public Sub DetailedBillPrintsTheLinesByCategoryWithTheDiscountColumn()
        Dim branch As Branch = WithBill(654)
        Dim html As String = branch.Html("Page=APROXBILPRINT&type=detailed&Slno=" & branch.Code)
        ' The detailed page registers a script that hides the close button.
        Assert.Contains("$('#imgbtnclose').hide();", html)
        Dim text As String = branch.Print("Page=APROXBILPRINT&type=detailed&Slno=" & branch.Code)
        Assert.Contains(" Approximate Bill Patient No", text)
        ' A non-zero discount adds a Discount header cell.
        Assert.Contains(">Discount</th>", html)
        AssertHeader(text, branch.Code, "12 LAKE VIEW KOCHI KERALA")
        ' Pharmacy nets 250 − 10 = 240, which also shows as its category total, and the 'Y' flag
        ' prints as an asterisk before the item. The advance line sits in its own table, which
        ' repeats the column headings.
        Assert.Contains(" Description Date Qty Rate Gross Amount Discount Net Amount Room Rent 6,000.00 Private Room 10/12/2026 2.00 3,000.00 6,000.00 0.00 6,000.00 " &
            "11/12/2026 0.00 0.00 0.00 0.00 0.00 Pharmacy 240.00 * Paracetamol 11/12/2026 10.00 2.50 250.00 10.00 240.00 " &
            "Description Date Qty Rate Gross Amount Discount Net Amount IP Advance Receipt Details 5,000.00 10/12/2026 0.00 0.00 5,000.00 0.00 5,000.00 Gross Amount", text)
    End Sub

    <Fact>
    Public Sub NoDiscountHidesTheDiscountColumnAndRow()
        Dim branch As Branch = WithBill(0)
        Dim html As String = branch.Html("Page=APROXBILPRINT&type=detailed&Slno=" & branch.Code)
        Assert.DoesNotContain(">Discount</th>", html)
        ' With a zero discount the Discount summary row stays in the markup but is hidden.
        Assert.Contains("<tr style=""display:none;""><td>Discount</td>", html)
        ' Without the discount cell, 6,000.00 shows once as gross and again as net.
        Assert.Contains(" Gross Amount Net Amount Room Rent 6,000.00 Private Room 10/12/2026 2.00 3,000.00 6,000.00 6,000.00 ", branch.Print("Page=APROXBILPRINT&type=detailed&Slno=" & branch.Code))
    End Sub

    <Fact>
    Public Sub Form95BillLeavesOutARoomLineWithNoItem()
        Dim branch As Branch = WithBill(654)
        ' A '95' parameter row for the branch switches the bill to the form 95 layout.
        branch.Db("INSERT INTO PARAMETER_SETTINGS VALUES (@k, '95');")
        Dim text As String = branch.Print("Page=APROXBILPRINT&type=detailed&Slno=" & branch.Code)
        Assert.Contains(" Approximate Bill (Form 95) Patient No", text)
        AssertHeader(text, branch.Code, "12 Lake View Kochi Kerala")
        ' This layout leaves out the room line with no item, which the plain detailed layout
        ' prints as zeros.
        Assert.Contains(" Room Rent 6,000.00 Private Room 10/12/2026 2.00 3,000.00 6,000.00 0.00 6,000.00 Pharmacy 240.00 * Paracetamol 11/12/2026 10.00 2.50 250.00 10.00 240.00 ", text)
        Assert.Contains(" IP Advance Receipt Details 5,000.00 10/12/2026 0.00 0.00 5,000.00 0.00 5,000.00 ", text)
    End Sub

    <Fact>
    Public Sub SummaryBillPrintsTheCategoryTotals()
        Dim branch As Branch = WithBill(654)
        Dim text As String = branch.Print("Page=APROXBILPRINT&type=summary&Slno=" & branch.Code)
        AssertHeader(text, branch.Code, "12 LAKE VIEW KOCHI KERALA")
        ' Each category's total is numbered, and the advance table starts its numbering again at
        ' 1.
        Assert.Contains(" Slno Description Net Amount 1 Room Rent 6,000.00 2 Pharmacy 240.00 Slno Description Net Amount 1 IP Advance Receipt Details 5,000.00 Gross Amount", text)
    End Sub

    ''' <summary>The three bill layouts: detailed, summary and the branch's form 95.</summary>
    Private Shared Function PrintAll(ByVal branch As Branch) As String()
        ' Order matters here. The form 95 setting goes in only after the first two prints, so only
        ' the third result uses form 95, and the setting stays for any later print of this branch.
        Dim detailed As String = branch.Print("Page=APROXBILPRINT&type=detailed&Slno=" & branch.Code)
        Dim summary As String = branch.Print("Page=APROXBILPRINT&type=summary&Slno=" & branch.Code)
        branch.Db("INSERT INTO PARAMETER_SETTINGS VALUES (@k, '95');")
        Return {detailed, summary, branch.Print("Page=APROXBILPRINT&type=detailed&Slno=" & branch.Code)}
    End Function

    <Fact>
    Public Sub ABillOfAdvancesAlonePrintsTheAdvanceTable()
        Dim branch As Branch = WithBill(654)
        ' Only the advance line remains, so the first item table prints its headings alone.
        branch.Db("DELETE FROM IP_BILL_DETAIL WHERE IP_NO = @k AND PC_DESCRIPTION <> 'IP Advance Receipt Details';")
        Dim texts As String() = PrintAll(branch)
        Assert.Contains(" Net Amount Description Date Qty Rate Gross Amount Discount Net Amount IP Advance Receipt Details 5,000.00 10/12/2026 0.00 0.00 5,000.00 0.00 5,000.00 ", texts(0))
        Assert.Contains(" Slno Description Net Amount Slno Description Net Amount 1 IP Advance Receipt Details 5,000.00 ", texts(1))
        Assert.Contains(" Net Amount Description Date Qty Rate Gross Amount Discount Net Amount IP Advance Receipt Details 5,000.00 10/12/2026 0.00 0.00 5,000.00 0.00 5,000.00 ", texts(2))
    End Sub

    <Fact>
    Public Sub LineDiscountsAndNetsKeepTheirFractions()
        Dim branch As Branch = WithBill(654)
        ' MOC_CODE 'PHA' and '' pick the pharmacy and advance lines. Pharmacy becomes 250.75 −
        ' 10.50 = 240.25 and the advance 5000.75 − 0.50 = 5000.25.
        branch.Db("UPDATE IP_BILL_DETAIL SET ITN_AMOUNT = ITN_AMOUNT + 0.75, ITN_DISAMOUNT = ITN_DISAMOUNT + 0.5 WHERE IP_NO = @k AND MOC_CODE IN ('PHA', '');")
        Dim texts As String() = PrintAll(branch)
        ' Line cells appear only in the detailed and form 95 prints, so the summary is skipped.
        For Each text As String In {texts(0), texts(2)}
            Assert.Contains(" Pharmacy 240.25 * Paracetamol 11/12/2026 10.00 2.50 250.75 10.50 240.25 ", text)
            Assert.Contains(" IP Advance Receipt Details 5,000.25 10/12/2026 0.00 0.00 5,000.75 0.50 5,000.25 ", text)
        Next
    End Sub

    <Fact>
    Public Sub NullDiscountMlcItemCodeAndQuantityStillPrintTheBill()
        Dim branch As Branch = WithBill(654)
        ' This nulls the bill discount, the MLC flag, the quantity of the room line with no item
        ' and the pharmacy MOC_CODE.
        branch.Db("UPDATE IP_BILL SET IPN_DISCOUNT = NULL WHERE IP_NO = @k; UPDATE INPATIENT SET IPC_MLC = NULL WHERE IP_NO = @k;" &
            "UPDATE IP_BILL_DETAIL SET QTY = NULL WHERE IP_NO = @k AND ITC_DESC IS NULL; UPDATE IP_BILL_DETAIL SET MOC_CODE = NULL WHERE IP_NO = @k AND MOC_CODE = 'PHA';")
        Dim texts As String() = PrintAll(branch)
        For Each text As String In texts
            ' A null IPC_MLC prints the IP number with no -MLC suffix.
            Assert.Contains(" IP No: " & branch.Code & " Name: John Mathew ", text)
            ' The pharmacy total stays 240.00 even with a null MOC_CODE.
            Assert.Contains(" Pharmacy 240.00 ", text)
        Next
        ' A null discount is laid out like a zero one, and the null quantity prints as 0.00.
        Assert.Contains(" Gross Amount Net Amount Room Rent 6,000.00 Private Room 10/12/2026 2.00 3,000.00 6,000.00 6,000.00 11/12/2026 0.00 0.00 0.00 0.00 Pharmacy ", texts(0))
        ' Form 95 still leaves out the room line with no item.
        Assert.Contains(" Gross Amount Net Amount Room Rent 6,000.00 Private Room 10/12/2026 2.00 3,000.00 6,000.00 6,000.00 Pharmacy ", texts(2))
    End Sub

    <Fact>
    Public Sub UnknownTypePrintsNothing()
        Dim branch As Branch = WithBill(654)
        ' 'Detailed' with a capital D matches no layout, so the print area stays empty.
        Assert.Contains("<div id=""PrintAreaDiv""></div>", branch.Html("Page=APROXBILPRINT&type=Detailed&Slno=" & branch.Code))
    End Sub

End Class
