Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>
    ''' Declares no properties, so an instance carries no data.
    ''' </summary>
    Public Class OpConsultDto
    End Class
End Namespace
