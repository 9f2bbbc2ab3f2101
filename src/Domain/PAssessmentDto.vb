Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' A patient assessment with its surgeries, investigations and rooms. Text starts empty, so a
    ''' DTO with no match has an empty Pt_No.
    ''' </summary>
    Public Class PAssessmentDto
        Public Property AssessmentCode As String = ""
        Public Property AssessmentNo As String = ""
        Public Property Pt_No As String = ""
        ''' <summary>
        ''' PtName, DOCNAME and ROOMCATEGORY come from left joins in the assessment query, so a
        ''' missing patient, doctor or room category leaves them empty; DOCODE is the assessment's
        ''' own DO_CODE under an alias.
        ''' </summary>
        Public Property PtName As String = ""
        Public Property Ip_No As String = ""
        Public Property DOCNAME As String = ""
        Public Property DOCODE As String = ""
        Public Property ASSREASONCODE As String = ""
        ''' <summary>
        ''' A null date column leaves the Date default of 1 January, year 1.
        ''' </summary>
        Public Property EXADMDATE As Date
        Public Property ASMTDATE As Date
        Public Property ADMREASON As String = ""
        Public Property SPECIALIMPLANTS As String = ""
        ''' <summary>
        ''' Decimal properties take the column value through Convert.ChangeType, so an integer
        ''' column holding 1500 becomes 1500D; a null column leaves 0.
        ''' </summary>
        Public Property ESTIMPLANTSCOST As Decimal
        Public Property SPECIALDISPOSABLES As String = ""
        Public Property ESTDISPOSABLESCOST As Decimal
        Public Property VENTILATOR As String = ""
        Public Property BLOODTRANSUNITS As Decimal
        Public Property PNROOMDAYS As Decimal
        Public Property ICUROOMDAYS As Decimal
        Public Property MEDICASHLESS As String = ""
        Public Property TPAINSDESC As String = ""
        Public Property SC_CODE As String = ""
        Public Property SPECIALINVESTIGATION As String = ""
        Public Property DOCTORREMARKS As String = ""
        Public Property ROOMCATEGORY As String = ""
        Public Property IMPLANT_AMT As Decimal
        Public Property SPECIALDISPOSABLES_AMT As Decimal
        Public Property SURGERY_AMT As Decimal
        Public Property SPECIALINVESTIGATION_AMT As Decimal
        Public Property ROOM_AMT As Decimal
        Public Property InvestigationCost As Decimal
        Public Property MedicationAndOtherCharges As Decimal
        ''' <summary>
        ''' Read from the same ESTAMOUNT column that the credit-limit list compares with the
        ''' admission's CREDIT_LIMIT.
        ''' </summary>
        Public Property ESTAMOUNT As Decimal
        Public Property TOBEADVCOLLECTED As Decimal
        Public Property PREVESTAMOUNT As Decimal
        Public Property PREVADVCOLLECTED As Decimal
        Public Property REMARKS As String = ""
        Public Property ASSESSMENTPENDING As String = ""
        ''' <summary>
        ''' The in-patient lists select only assessments whose FINAL_ASSESSMENT column is 'Y'.
        ''' </summary>
        Public Property FINAL_ASSESSMENT As String = ""
        Public Property RINAME As String = ""
        Public Property RELATION As String = ""
        Public Property PROCCUPATIONDESC As String = ""
        Public Property PRORGANISATION As String = ""
        Public Property PAYCORPCR As String = ""
        Public Property PAYCOMPANYNAME As String = ""
        Public Property LetterNo As String = ""
        Public Property PAYINSURANCE As String = ""
        Public Property ASSTPAINSDESC As String = ""
        ''' <summary>
        ''' Each list starts empty and is replaced by its table's rows in rowid order.
        ''' </summary>
        Public Property AssSurgeryDtoList As New List(Of AssessmentSurgeryDto)
        Public Property AssInvestDtoList As New List(Of AssessmentInvestigationDto)
        Public Property AssRoomDtoList As New List(Of AssessmentRoomsDto)
    End Class

    ''' <summary>
    ''' Columns are matched to properties by name, ignoring case. Columns with no matching property
    ''' are skipped, and a property with no column keeps its default.
    ''' </summary>
    Public Class AssessmentSurgeryDto
        Public Property AssSurgeryExptDate As Date
        Public Property SurgeryDesc As String = ""
        Public Property SurgName As String = ""
        Public Property AnathesiaType As String = ""
        Public Property AnesthesiaCharge As Decimal
        Public Property TheatreCharge As Decimal
        Public Property SurgeryBalenceAmount As Decimal
        Public Property TotalAmount As Decimal
    End Class

    Public Class AssessmentInvestigationDto
        Public Property InvestigationDesc As String = ""
        Public Property TotalAmount As Decimal
    End Class

    Public Class AssessmentRoomsDto
        Public Property AssessmentRoomDet As String = ""
        Public Property AssessmentRoomDays As Decimal
        Public Property TotalAmount As Decimal
    End Class

End Namespace
