' PENDING: placeholders of the members that helper H3 writes for real. Delete each one as it is written; delete this file when empty.
Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class HospitalBLL
        Public Function getcurrency(ParamArray args() As Object) As Object
            Throw New NotImplementedException("HospitalBLL.getcurrency")
        End Function
    End Class
End Namespace
Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class PharmacyStoreBLL
        Public Function GetIndentNo(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetIndentNo")
        End Function
        Public Function GetPOApprovalDetails(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetPOApprovalDetails")
        End Function
        Public Function GetPOCharges(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetPOCharges")
        End Function
        Public Function GetPurchaseOrderDetailData(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetPurchaseOrderDetailData")
        End Function
        Public Function GetPurchaseOrderMasterData(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetPurchaseOrderMasterData")
        End Function
        Public Function GetSavedPOterms(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetSavedPOterms")
        End Function
        Public Function GetpoOtherCharges(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetpoOtherCharges")
        End Function
    End Class
End Namespace
