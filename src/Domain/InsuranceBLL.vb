Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>
    ''' Declares no members; callers get only the default constructor.
    ''' </summary>
    Public Class InsuranceBLL
    End Class
End Namespace
