Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>
    ''' Every property starts as an empty string, so a field that is never set reads as "" rather
    ''' than Nothing.
    ''' </summary>
    Public Class DoctorDto
        Public Property DoCode As String = ""
        Public Property DocName As String = ""
        Public Property Salutation As String = ""
        Public Property DocQualification As String = ""
        Public Property DepartmentName As String = ""
    End Class
End Namespace
