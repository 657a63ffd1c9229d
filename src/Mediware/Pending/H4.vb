' PENDING: placeholders of the members that helper H4 writes for real. Delete each one as it is written; delete this file when empty.
Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class PharmacyStoreBLL
        Public Function GetBatchWiseOtherCharges(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetBatchWiseOtherCharges")
        End Function
        Public Function GetCurrency(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetCurrency")
        End Function
        Public Function GetPODetailsfromPOPrint(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetPODetailsfromPOPrint")
        End Function
        Public Function GetPurchaseReturnDetails(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetPurchaseReturnDetails")
        End Function
        Public Function GetPurchaseReturnMasterforPrint(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetPurchaseReturnMasterforPrint")
        End Function
        Public Function GetReturnStatementForPrint(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetReturnStatementForPrint")
        End Function
        Public Function GetSavedGRNdetailInfo(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetSavedGRNdetailInfo")
        End Function
        Public Function GetSavedGRNmasterInfo(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetSavedGRNmasterInfo")
        End Function
        Public Function GetlastThreePurchaseDetailsGRN(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetlastThreePurchaseDetailsGRN")
        End Function
        Public Function LoadDamageEntryforPrint(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.LoadDamageEntryforPrint")
        End Function
        Public Function LoadTemperoryGrn(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.LoadTemperoryGrn")
        End Function
    End Class
End Namespace
Namespace Cylaza.Mediware.CAS.Core
    Partial Public Class TemporaryGrnMasterDTO
        Public Property GRC_CANCEL As Object
        Public Property GRC_DELNO As Object
        Public Property GRC_IGSTBILL As Object
        Public Property GRD_DATE As Object
        Public Property GRD_DELDATE As Object
        Public Property GRN_CGSTAMT As Object
        Public Property GRN_IGSTAMT As Object
        Public Property GRN_SGSTAMT As Object
        Public Property GR_NO As Object
        Public Property ListDetailDTO As Object
        Public Property RealName As Object
        Public Property SupplierCode As Object
        Public Property UserName As Object
    End Class
End Namespace
