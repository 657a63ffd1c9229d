' PENDING: placeholders of the members that helper H5 writes for real. Delete each one as it is written; delete this file when empty.
Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class OPBillBLL
        Public Function GetCurrencyAsDt(ParamArray args() As Object) As Object
            Throw New NotImplementedException("OPBillBLL.GetCurrencyAsDt")
        End Function
    End Class
End Namespace
Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class PendingRequestBLL
        Public Function GetRequistionItemRemarks(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PendingRequestBLL.GetRequistionItemRemarks")
        End Function
        Public Function PendingRequestFetch(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PendingRequestBLL.PendingRequestFetch")
        End Function
    End Class
End Namespace
Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class PharmacyStoreBLL
        Public Function GetDeptWiseIssueDetailsPrint(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetDeptWiseIssueDetailsPrint")
        End Function
        Public Function GetDirectStoreIssueItemDetails(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetDirectStoreIssueItemDetails")
        End Function
        Public Function GetDrugLicenseNoOutlet(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetDrugLicenseNoOutlet")
        End Function
        Public Function GetStoreIssueDetails(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetStoreIssueDetails")
        End Function
        Public Function GetStoreIssueDetailsPrint(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetStoreIssueDetailsPrint")
        End Function
        Public Function GetStoreIssueItemDetails(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetStoreIssueItemDetails")
        End Function
        Public Function GetStoreIssueItemDetailsFromRequest(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetStoreIssueItemDetailsFromRequest")
        End Function
        Public Function GetStoreToStoreIssueDetails(ParamArray args() As Object) As Object
            Throw New NotImplementedException("PharmacyStoreBLL.GetStoreToStoreIssueDetails")
        End Function
    End Class
End Namespace
