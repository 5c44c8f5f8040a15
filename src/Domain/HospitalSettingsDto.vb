Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>The hospital's settings, as SettingsBLL.GetHospitalSettings returns them.</summary>
    Public Class HospitalSettingsDto
    End Class
End Namespace
