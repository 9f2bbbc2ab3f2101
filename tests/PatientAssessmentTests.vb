Imports Xunit

Public Class PatientAssessmentTests

    ''' <summary>A patient with an assessment of the branch: one surgery, investigation and room line.</summary>
    Private Shared Function WithAssessment() As Branch
        Dim branch As New Branch
        ' Every key is the branch code @k, so these rows belong to this test's branch alone. The
        ' second room category, @k || 'G' ('General Ward'), is used only by the PASSESSMENT_RATE
        ' row. The surgery line's 0, 8000 and 42000 add up to its 50000.
        branch.Db("INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTC_SEX, PTD_DOB) VALUES (@k, 'John Mathew', 'M', '1970-05-01');" &
            "INSERT INTO DOCTOR VALUES (@k, 'Ravi Kumar', 'Orthopaedics'); INSERT INTO ROOM_CATEGORY VALUES (@k, 'Private Room'), (@k || 'G', 'General Ward');" &
            "INSERT INTO PASSESSMENT (AssessmentCode, AssessmentNo, MHCODE, PT_NO, DO_CODE, RC_CODE, ASSREASONCODE, EXADMDATE, PNROOMDAYS, SURGERY_AMT, ESTAMOUNT) " &
            "VALUES (@k, 'AS/7', @k, @k, @k, @k, 'AD', '2026-12-20', 5, 50000, 75000);" &
            "INSERT INTO PASSESSMENT_SURGERY VALUES (@k, '2026-12-21', 'TOTAL KNEE REPLACEMENT', 'ravi kumar', 'GENERAL', 0, 8000, 42000, 50000);" &
            "INSERT INTO PASSESSMENT_INVESTIGATION VALUES (@k, 'MRI KNEE', 4000); INSERT INTO PASSESSMENT_ROOM VALUES (@k, 'PRIVATE ROOM', 5, 15000);" &
            "INSERT INTO PASSESSMENT_RATE VALUES (@k, @k || 'G', 9000);")
        Return branch
    End Function

    <Fact>
    Public Sub PrintsTheAssessmentWithItsSurgeryInvestigationAndRoom()
        Dim branch As Branch = WithAssessment()
        ' The diagnosis is added only in this test. Its ICD code is @k, and the print shows that
        ' code after the diagnosis text.
        branch.Db("INSERT INTO ICD VALUES (@k, 'Osteoarthritis of knee'); INSERT INTO PATIENT_DIAGNOSIS VALUES (@k, NULL, @k, @k, 0, '2026-12-10');")
        ' Both PAssNo and PT_NO are the branch code, because WithAssessment keys the assessment
        ' and the patient by @k.
        Dim text As String = branch.Print("Page=PASSESSMENT&PAssNo=" & branch.Code & "&PT_NO=" & branch.Code)
        Assert.Contains("Name: John Mathew Room category: Private Room", text)
        ' The stored reason 'AD' is expected as "Admission", and dates stored as yyyy-MM-dd are
        ' expected as dd/MM/yyyy.
        Assert.Contains(" AS/7 Doctor: Ravi Kumar Assessment Reason: Admission Expected Date of Admission: 20/12/2026 ", text)
        ' Upper- and lower-case names come out in title case, the doctor with a "Dr." prefix, and
        ' amounts with two decimals.
        Assert.Contains(" 1 21/12/2026 Total Knee Replacement Dr.Ravi Kumar General 50000.00 ", text)
        Assert.Contains(" 1 Mri Knee 4000.00 ", text)
        Assert.Contains(" 1 Private Room 5 15000.00 ", text)
        Assert.Contains(" 1 Ravi Kumar Osteoarthritis of knee " & branch.Code & " Primary 10/12/2026 ", text)
        ' No anaesthesia charge: the theatre charges still show, by their own total.
        Assert.DoesNotContain("Anesthesia Charges", text)
        ' The charges add up as 8000 theatre plus 42000 surgery, giving the 50000 surgery total.
        Assert.Contains(" Theatre Charges 8000.00 Surgery Amount 42000.00 Surgery Total 50000.00 ", text)
        Assert.Contains(" Estimated Amount 75000.00 ", text)
        ' Without WithAll in the query, the room category rates section must not appear.
        Assert.DoesNotContain("All Room category", text)
    End Sub

    <Fact>
    Public Sub AssessmentOfAnotherBranchPrintsNoDetails()
        Dim branch As Branch = WithAssessment()
        Dim other As New Branch
        ' The other branch's user asks for this branch's assessment. The patient name still
        ' prints, but the room category stays as the literal [opdcategoerty] and no assessment
        ' details follow.
        Dim text As String = other.Print("Page=PASSESSMENT&PAssNo=" & branch.Code & "&PT_NO=" & branch.Code)
        Assert.Contains("Name: John Mathew Room category: [opdcategoerty]", text)
        Assert.DoesNotContain("Total Knee Replacement", text)
        Assert.DoesNotContain("Estimate", text)
    End Sub

    <Fact>
    Public Sub WithAllAddsTheRoomCategoryRates()
        Dim branch As Branch = WithAssessment()
        ' The WithAll parameter is present with an empty value.
        Dim text As String = branch.Print("Page=PASSESSMENT&PAssNo=" & branch.Code & "&PT_NO=" & branch.Code & "&WithAll=")
        ' The single rate row, General Ward at 9000, is listed as entry 1.
        Assert.Contains(" All Room category rates Sl No Room Category Total Amount 1 General Ward 9000 ", text)
    End Sub

End Class
