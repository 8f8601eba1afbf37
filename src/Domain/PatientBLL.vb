Namespace Cylaza.Sysatro.CAS.Domain
    Public Class PatientBLL
        ''' <summary>The patient's row, with the age as text (PtAge).</summary>
        Public Function GetPatientById(ByVal PT_NO As String, ByVal Arg2 As String, ByVal Arg3 As String, ByVal Arg4 As String, ByVal Arg5 As String) As DataTable
            ' PtAge is the whole years from ptd_dob, or ptn_age when the date is null, followed by
            ' " Years", for example "7 Years". If both are null, the concatenation gives null.
            Return Database.Query("SELECT *, COALESCE(date_part('year', age(ptd_dob))::int, ptn_age) || ' Years' AS PtAge " &
                "FROM patients WHERE pt_no = @p0", PT_NO)
        End Function
    End Class
End Namespace
