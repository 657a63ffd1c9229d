Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>Parameters of a store counter and the hospital's inventory decimals (PharmacyStoreBLL.LoadCommonParameters).</summary>
    Public Class StoreParameterDto
        Public Property PSC_PORDER_APPROVEDBY As String
        Public Property PSN_ADDRESS1 As String
        Public Property PSN_ADDRESS2 As String
        Public Property PSN_ADDRESS3 As String
        Public Property PSN_ADDRESS4 As String
        Public Property HON_INVENTORYDECIMAL As Integer
    End Class
End Namespace
