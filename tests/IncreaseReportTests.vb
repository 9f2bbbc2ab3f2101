Imports Xunit

Public Class IncreaseReportTests

    ''' <summary>An admitted patient of the branch, stayed 7 days, with a final assessment and 8000 billed.</summary>
    Private Shared Sub Admit(ByVal branch As Branch, ByVal id As String, ByVal payCash As String, ByVal roomDays As Integer, ByVal approvalDays As String,
                             ByVal estimate As Integer, ByVal approvalAmount As String, Optional ByVal customer As String = "NULL", Optional ByVal creditLimit As Integer = 0)
        ' k is SQL text, not a value, so each id becomes the branch code followed by the letter,
        ' e.g. the code then 'A'.
        Dim k As String = "@k || '" & id & "'"
        ' An admission seven days back gives a Current Stay of 7, and the single 8000 room-rent
        ' line is what the limit report shows as the current amount. approvalDays and
        ' approvalAmount go in as SQL text, so "NULL" stores a null, and the customer is quoted
        ' unless it is "NULL".
        branch.Db(String.Format("INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTC_SEX) VALUES ({0}, 'Patient {1}', 'M');" &
            "INSERT INTO INPATIENT (IP_NO, PT_NO, HO_CODE, CU_CODE, CREDIT_LIMIT, IPD_FROM) VALUES ({0}, {0}, @k, {7}, {8}, date('now', '-7 days'));" &
            "INSERT INTO PASSESSMENT (AssessmentCode, AssessmentNo, MHCODE, PT_NO, IP_NO, FINAL_ASSESSMENT, PAYCASH, PNROOMDAYS, APPROVALDAY, ESTAMOUNT, APPROVALAMT, TOTAL)" &
            " VALUES ({0}, 'AS-{1}', @k, {0}, {0}, 'Y', '{2}', {3}, {4}, {5}, {6}, 9000);" &
            "INSERT INTO IP_BILL_DETAIL (IP_NO, PC_DESCRIPTION, BMD_DATE, ITN_AMOUNT) VALUES ({0}, 'Room Rent', date('now', '-1 days'), 8000);",
            k, id, payCash, roomDays, approvalDays, estimate, approvalAmount, If(customer = "NULL", customer, "'" & customer & "'"), creditLimit))
    End Sub

    ''' <summary>
    ''' A: cash, past the doctor's days and the estimate. B: cash, within both, though an advance
    ''' receipt would take it past the estimate. C: not cash, past the approved days and amount.
    ''' D: not cash, no approval amount.
    ''' </summary>
    Private Shared Function FourAdmissions() As Branch
        Dim branch As New Branch
        Admit(branch, "A", "Y", 3, "NULL", 5000, "NULL")
        Admit(branch, "B", "Y", 10, "NULL", 10000, "NULL")
        ' With this 5000 advance, B would reach 13000 against its 10000 estimate. The limit test
        ' expects B to be absent, so the advance does not count toward the current amount.
        branch.Db("INSERT INTO IP_BILL_DETAIL (IP_NO, PC_DESCRIPTION, BMD_DATE, ITN_AMOUNT) VALUES (@k || 'B', 'IP Advance Receipt Details', date('now', '-1 days'), 5000);")
        Admit(branch, "C", "N", 0, "3", 20000, "6000")
        Admit(branch, "D", "N", 0, "10", 20000, "NULL")
        Return branch
    End Function

    <Fact>
    Public Sub StayIncreaseListsCashPatientsPastTheDoctorsDaysAndOthersPastTheApprovedDays()
        Dim branch As Branch = FourAdmissions()
        Dim k As String = branch.Code
        ' In the cash layout A's 3 days are fewer than its 7-day stay, so A is listed, while B's
        ' 10 days are not exceeded.
        Dim text As String = branch.Print("Page=STAYINC&Type=CA")
        Assert.Contains("Assessment Stay Increase Report Date: " & Today.ToString("dd/MM/yyyy") & " Entered by: user " & k & " Based on probable no. of days in hospital by doctor", text)
        ' The cash layout shows the assessment number AS-A.
        Assert.Contains(" Ass. Room Days Current Stay 1 " & k & "A Patient A " & k & "A AS-A Completed 3 7 ", text)
        Assert.DoesNotContain("Patient B", text)
        Assert.DoesNotContain("Patient C", text)
        ' With no Type, approval days apply. C's 3 days are over 0 and under 7, so C is listed,
        ' but D's 10 days are not exceeded and A is cash.
        text = branch.Print("Page=STAYINC")
        ' In this layout the second code cell holds the assessment code, not AS-C.
        Assert.Contains(" Approved Room Days Current Stay 1 " & k & "C Patient C " & k & "C " & k & "C Completed 3 7 ", text)
        Assert.DoesNotContain("Patient A", text)
        Assert.DoesNotContain("Patient D", text)
    End Sub

    <Fact>
    Public Sub LimitIncreaseListsCashPatientsPastTheEstimateAndOthersPastTheApprovedAmount()
        Dim branch As Branch = FourAdmissions()
        Dim k As String = branch.Code
        Dim text As String = branch.Print("Page=LIMITINC&Type=CA")
        ' A's total is 9000, its estimate 5000 and its current amount 8000, and 8000 > 5000 lists
        ' it. B's 8000 stays under its 10000 estimate.
        Assert.Contains(" Current Approximate Amount 1 " & k & "A Patient A " & k & "A " & k & "A Completed 9000 5000 8000 ", text)
        Assert.DoesNotContain("Patient B", text)
        Assert.DoesNotContain("Patient C", text)
        ' An empty Type also gives the non-cash layout. C's 6000 approval is below 8000, and D,
        ' with no approval amount, is left out.
        text = branch.Print("Page=LIMITINC&Type=")
        Assert.Contains("by corporate or insurance approval Amount", text)
        Assert.Contains(" Current Approximate Amount 1 " & k & "C Patient C " & k & "C " & k & "C Completed 9000 6000 8000 ", text)
        Assert.DoesNotContain("Patient A", text)
        Assert.DoesNotContain("Patient D", text)
    End Sub

    <Fact>
    Public Sub CreditLimitIncreaseListsCreditPatientsPastTheirLimit()
        Dim branch As New Branch
        Dim k As String = branch.Code
        branch.Db("INSERT INTO CUSTOMER VALUES (@k, 'Star Insurance');")
        ' E's 75000 estimate exceeds its 50000 credit limit, while F's 100000 limit covers the
        ' same 75000.
        Admit(branch, "E", "N", 0, "NULL", 75000, "NULL", k, 50000)
        Admit(branch, "F", "N", 0, "NULL", 75000, "NULL", k, 100000)
        Dim text As String = branch.Print("Page=CREDITINC")
        Assert.Contains("Credit Limit Increase Report", text)
        Assert.Contains(" Credit Limit 1 " & k & "E Patient E " & k & "E " & k & "E Completed Star Insurance 9000 75000 50000 ", text)
        Assert.DoesNotContain("Patient F", text)
    End Sub

    <Fact>
    Public Sub NoAdmittedPatientsPrintsTheHeadingAndNoTable()
        Dim branch As New Branch
        Dim text As String = branch.Print("Page=STAYINC&Type=CA")
        Assert.Contains("Assessment Stay Increase Report", text)
        ' With no inpatients there is no table, not even a header row, and the [SubHead] token is
        ' cleared.
        Assert.DoesNotContain("Sl#", text)
        Assert.DoesNotContain("[SubHead]", text)
    End Sub

End Class
