Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>Hospital system settings (SettingsBLL.GetHospitalSettings).</summary>
    Public Class HospitalSettingsDto
        ''' <summary>True when the hospital runs a central store (hospital.HOC_CENTRALSTORE = 'Y').</summary>
        Public Property CentralStore As Boolean
    End Class
End Namespace
