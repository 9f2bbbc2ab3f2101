Imports Xunit

Public Class CoverLetterTests

    <Fact>
    Public Sub PrintsTheLetterWithTheAmountInWords()
        Dim branch As New Branch
        Dim k As String = branch.Code
        ' Of the three diagnosis rows, the expected letter names only the description of ICD @k ||
        ' 'I', so the other two rows must be passed over.
        branch.Db("INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTC_SEX) VALUES (@k, 'John Mathew', 'M'); INSERT INTO ICD VALUES (@k, 'Osteoarthritis'), (@k || 'I', 'Fracture');" &
            "INSERT INTO PATIENT_DIAGNOSIS VALUES (@k, NULL, @k, @k, 0, '2026-12-10'), (@k, @k, @k, @k || 'I', 0, '2026-12-11'), (@k, NULL, @k || 'X', @k || 'I', 0, '2026-12-12');" &
            "INSERT INTO PASSESSMENT (AssessmentCode, MHCODE, PT_NO, IP_NO, DO_CODE, ASSREASONCODE, EXADMDATE, PNROOMDAYS, ESTAMOUNT, RINAME)" &
            " VALUES (@k, @k, @k, @k, @k, 'AD', '2026-12-20', 5, 1234567.5, 'Mary');" &
            "INSERT INTO PASSESSMENT_SURGERY (AssessmentCode, SurgeryDesc) VALUES (@k, 'Knee Replacement'), (@k, 'Arthroscopy');")
        ' PanNo carries the assessment code inserted above.
        Dim text As String = branch.Print("Page=COVERLETTER&PanNo=" & k)
        Assert.Contains("Date: " & Today.ToString("dd/MM/yyyy"), text)
        Assert.Contains("treatment of John Mathew (Patient No. " & k & ", IP No. " & k & ")", text)
        ' An admission of a patient with an IP number: the doctor's in-patient diagnosis.
        Assert.Contains("John Mathew, relative Mary, is to be admitted on 20/12/2026 for Fracture. The planned surgery is Knee Replacement,Arthroscopy, with an expected stay of 5 days.", text)
        ' 1234567.5 prints with two decimals and no grouping. In words it reads as 12 lakh, 34
        ' thousand, 567 rupees and 50 paise.
        Assert.Contains("The estimated cost of treatment is 1234567.50 (Twelve Lakh Thirty Four Thousand Five Hundred and Sixty Seven Rupees and Fifty Paise Only).", text)
    End Sub

    <Fact>
    Public Sub NoRelativeDiagnosisOrSurgeryPrintsBlankLines()
        Dim branch As New Branch
        branch.Db("INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTC_SEX) VALUES (@k, 'John Mathew', 'M');" &
            "INSERT INTO PASSESSMENT (AssessmentCode, MHCODE, PT_NO, ASSREASONCODE, ESTAMOUNT) VALUES (@k, @k, @k, 'LI', 2000);")
        Dim text As String = branch.Print("Page=COVERLETTER&PanNo=" & branch.Code)
        ' The missing relative, admission date, diagnosis and surgery print as underscore blanks,
        ' and the null room days print as 0. The 2000 in words ends with a space and no rupees,
        ' paise or 'Only'.
        Assert.Contains("relative ________________________________, is to be admitted on __________ for ______________________________________. " &
            "The planned surgery is _________________________________________, with an expected stay of 0 days. The estimated cost of treatment is 2000.00 (Two Thousand ).", text)
    End Sub

End Class
