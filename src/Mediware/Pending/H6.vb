' PENDING: placeholders of the members that helper H6 writes for real. Delete each one as it is written; delete this file when empty.
Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class PharmacyStoreBLL
        Public Function GetEnquiryDetails(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetEnquiryDetails")
        End Function
        Public Function GetItemMasterEnquiry(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetItemMasterEnquiry")
        End Function
        Public Function GetManuf(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetManuf")
        End Function
        Public Function GetManufAndSupplierWiseQutationDetailData(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetManufAndSupplierWiseQutationDetailData")
        End Function
        Public Function GetManufAndSupplierWiseQutationMasterData(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetManufAndSupplierWiseQutationMasterData")
        End Function
        Public Function GetPurchaseClaimDetails(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetPurchaseClaimDetails")
        End Function
        Public Function GetPurchaseClaimMaster(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetPurchaseClaimMaster")
        End Function
        Public Function GetQutationMaster(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetQutationMaster")
        End Function
        Public Function GetSupplierwiseDetails(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetSupplierwiseDetails")
        End Function
        Public Function LoadpurchaseforPrint(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.LoadpurchaseforPrint")
        End Function
        Public Function getQutationDetail(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.getQutationDetail")
        End Function
    End Class
End Namespace
