' PENDING: placeholders of the members that helper H0 writes for real. Delete each one as it is written; delete this file when empty.
Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class HospitalBLL
        Public Function RetrieveAsDt(ParamArray args() As Object) As Object
            Throw New NotImplementedException("HospitalBLL.RetrieveAsDt")
        End Function
    End Class
End Namespace
Namespace Cylaza.Mediware.CAS.Core
    Partial Public Class HospitalSettingsDto
        Public Property CentralStore As Object
    End Class
End Namespace
Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class MultiHospitalBLL
        Public Function RetrieveAsDt(ParamArray args() As Object) As Object
            Throw New NotImplementedException("MultiHospitalBLL.RetrieveAsDt")
        End Function
    End Class
End Namespace
Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class PharmacyStoreBLL
        Public Function GetDrugLicenseNo(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetDrugLicenseNo")
        End Function
        Public Function GetGRNbasedParameters(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetGRNbasedParameters")
        End Function
        Public Function GetInventorySettingsForHospital(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetInventorySettingsForHospital")
        End Function
        Public Function GetRegType(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetRegType")
        End Function
        Public Function GetStore(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetStore")
        End Function
        Public Function GetStoreParams(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetStoreParams")
        End Function
        Public Function GetSupplier(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetSupplier")
        End Function
        Public Function GetTinNumber(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetTinNumber")
        End Function
        Public Function LoadCommonParameters(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.LoadCommonParameters")
        End Function
        Public Function NumberToWords(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.NumberToWords")
        End Function
    End Class
End Namespace
Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class SettingsBLL
        Public Function GetHospitalSettings(ParamArray args() As Object) As Object
            Throw New NotImplementedException("SettingsBLL.GetHospitalSettings")
        End Function
    End Class
End Namespace
Namespace Cylaza.Mediware.CAS.Core
    Partial Public Class StoreParameterDto
        Public Property HON_INVENTORYDECIMAL As Object
        Public Property PSC_PORDER_APPROVEDBY As Object
        Public Property PSN_ADDRESS1 As Object
        Public Property PSN_ADDRESS2 As Object
        Public Property PSN_ADDRESS3 As Object
        Public Property PSN_ADDRESS4 As Object
    End Class
End Namespace
Namespace Cylaza.Mediware.CAS.Core
    Partial Public Class OpConsultDto
    End Class
End Namespace
Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class OpConsultBLL
    End Class
End Namespace
Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class PatientBLL
    End Class
End Namespace
