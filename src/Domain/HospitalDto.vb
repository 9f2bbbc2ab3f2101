Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' A hospital (branch): what its printouts show in their heading, and the decimal places of
    ''' its amounts.
    ''' </summary>
    Public Class HospitalDto
        Public Property HospitalName As String = ""
        Public Property HospitalAddress As String = ""
        Public Property HospitalPhone As String = ""
        Public Property HospitalDecimal As Integer
    End Class

End Namespace
