Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>
    ''' A temporary goods receipt (goods received before the bill) with its lines. The members are
    ''' Object and hold DBNull.Value where the database has NULL, as the prints test them with
    ''' IsDBNull; RealName alone is Nothing when the user has no real name.
    ''' </summary>
    Public Class TemporaryGrnMasterDTO
        Public Property GRC_SLNO As Object
        Public Property GR_NO As Object
        Public Property GRD_DATE As Object
        Public Property GRC_DELNO As Object
        Public Property GRD_DELDATE As Object
        Public Property GRC_CANCEL As Object
        ''' <summary>Y: IGST bill; N: CGST and SGST.</summary>
        Public Property GRC_IGSTBILL As Object
        Public Property GRN_CGSTAMT As Object
        Public Property GRN_SGSTAMT As Object
        Public Property GRN_IGSTAMT As Object
        Public Property SupplierCode As Object
        Public Property UserName As Object
        Public Property RealName As Object
        ''' <summary>The lines in line order.</summary>
        Public Property ListDetailDTO As New List(Of TemporaryGrnDetailDTO)
    End Class

    ''' <summary>One line of a temporary goods receipt: item, batch, quantities, rate, discount, taxes and the purchase order it was received against.</summary>
    Public Class TemporaryGrnDetailDTO
        Public Property SupplierCode As Object
        Public Property ItemCode As Object
        Public Property ItemDesc As Object
        Public Property ItemAlias As Object
        Public Property ItemHSNcode As Object
        Public Property BatchNo As Object
        Public Property ExpDate As Object
        Public Property GRN_QTY As Object
        Public Property GRN_FREE As Object
        Public Property GRN_RATE As Object
        Public Property GRN_DISPER As Object
        Public Property GRN_DISAMT As Object
        Public Property GRN_TAXAMT As Object
        Public Property ITN_MRP As Object
        Public Property ITN_ORIGINALMRP As Object
        Public Property GRC_IGSTBILL As Object
        Public Property GDN_CGSTPER As Object
        Public Property GDN_SGSTPER As Object
        Public Property GDN_IGSTPER As Object
        Public Property GDN_CGSTAMT As Object
        Public Property GDN_SGSTAMT As Object
        Public Property GDN_IGSTAMT As Object
        ''' <summary>B box, P pack.</summary>
        Public Property PurType As Object
        Public Property FreeType As Object
        Public Property PONO As Object
        ''' <summary>The order's date as dd/MM/yyyy text.</summary>
        Public Property PODATE As Object
    End Class
End Namespace
