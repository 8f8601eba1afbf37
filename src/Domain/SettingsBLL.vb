Namespace Cylaza.Sysatro.CAS.Domain
    Public Class SettingsBLL
        ''' <summary>The doctor's settings; DefaultDocLabel is "" when none is set.</summary>
        Public Function GetDoctorSettings(ByVal DoCode As String) As DoctorSettingsDto
            ' Only the first column of the first row is read, so any further matching rows are
            ' ignored.
            Dim dt As DataTable = Database.Query("SELECT defaultdoclabel FROM doctor_settings WHERE docode = @p0", DoCode)
            Return New DoctorSettingsDto With {.DefaultDocLabel = If(dt.Rows.Count > 0, dt.Rows(0)(0).ToString(), "")}
        End Function
    End Class

    ''' <summary>
    ''' Holds one value. Built outside GetDoctorSettings, DefaultDocLabel stays Nothing rather than
    ''' "".
    ''' </summary>
    Public Class DoctorSettingsDto
        Public Property DefaultDocLabel As String
    End Class
End Namespace
