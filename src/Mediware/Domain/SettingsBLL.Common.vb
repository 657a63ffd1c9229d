Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class SettingsBLL
        ''' <summary>The hospital's system settings; Nothing when there is no hospital row.</summary>
        Public Function GetHospitalSettings() As HospitalSettingsDto
            Dim dt As DataTable = StoreDb.Query("SELECT HOC_CENTRALSTORE FROM hospital ORDER BY HO_CODE LIMIT 1")
            If dt.Rows.Count = 0 Then Return Nothing
            Return New HospitalSettingsDto With {.CentralStore = Convert.ToString(dt.Rows(0)("HOC_CENTRALSTORE")).Trim().ToUpper() = "Y"}
        End Function
    End Class
End Namespace
