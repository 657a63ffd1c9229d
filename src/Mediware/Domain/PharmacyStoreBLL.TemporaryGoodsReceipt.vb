Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class PharmacyStoreBLL

        ''' <summary>
        ''' The temporary GRN grnSlnoCode with its lines in line order; Nothing when there is no such
        ''' temporary GRN. NULL columns come as DBNull.Value (RealName as Nothing).
        ''' </summary>
        Public Function LoadTemperoryGrn(ByVal grnSlnoCode As String) As TemporaryGrnMasterDTO
            ' The LEFT JOINs return one row per detail line, and each row repeats the master
            ' columns. A master with no lines still gives one row, with every detail column
            ' DBNull. PODATE arrives already formatted by MySQL as dd/mm/yyyy text.
            Dim dt As DataTable = StoreDb.Query(
                "SELECT m.GRC_SLNO, m.GR_NO, m.GRD_DATE, m.GRC_DELNO, m.GRD_DELDATE, m.GRC_CANCEL, m.GRC_IGSTBILL," &
                " m.GRN_CGSTAMT, m.GRN_SGSTAMT, m.GRN_IGSTAMT, m.SU_CODE, u.USC_NAME, u.USC_REALNAME," &
                " d.GRN_LINE, d.IT_CODE, i.ITC_DESC, i.ITC_ALIAS, i.ITC_HSNCODE, d.ITC_BATCHNO, d.ITD_EXPDATE," &
                " d.GRN_QTY, d.GRN_FREE, d.GRN_RATE, d.GRN_DISPER, d.GRN_DISAMT, d.GRN_TAXAMT, d.ITN_MRP, d.ITN_ORIGINALMRP," &
                " d.GDN_CGSTPER, d.GDN_SGSTPER, d.GDN_IGSTPER, d.GDN_CGSTAMT, d.GDN_SGSTAMT, d.GDN_IGSTAMT," &
                " d.GRC_PURTYPE, d.GRC_FREETYPE, po.POC_PONO, DATE_FORMAT(po.POD_DATE, '%d/%m/%Y') AS PODATE" &
                " FROM tempgrnmaster m" &
                " LEFT JOIN users u ON u.USC_CODE = m.USC_CODE" &
                " LEFT JOIN tempgrndetail d ON d.GRC_SLNO = m.GRC_SLNO" &
                " LEFT JOIN item i ON i.IT_CODE = d.IT_CODE" &
                " LEFT JOIN pomaster po ON po.POC_SLNO = d.POC_SLNO" &
                " WHERE m.GRC_SLNO = @p0" &
                " ORDER BY d.GRN_LINE", grnSlnoCode)
            ' The joins never drop the master row, so zero rows means only that no master matched
            ' grnSlnoCode.
            If dt.Rows.Count = 0 Then Return Nothing

            ' Every joined row carries the same master values, so row 0 is enough for the header.
            Dim m As DataRow = dt.Rows(0)
            Dim grn As New TemporaryGrnMasterDTO With {
                .GRC_SLNO = m("GRC_SLNO"), .GR_NO = m("GR_NO"), .GRD_DATE = m("GRD_DATE"), .GRC_DELNO = m("GRC_DELNO"),
                .GRD_DELDATE = m("GRD_DELDATE"), .GRC_CANCEL = m("GRC_CANCEL"), .GRC_IGSTBILL = m("GRC_IGSTBILL"),
                .GRN_CGSTAMT = m("GRN_CGSTAMT"), .GRN_SGSTAMT = m("GRN_SGSTAMT"), .GRN_IGSTAMT = m("GRN_IGSTAMT"),
                .SupplierCode = m("SU_CODE"), .UserName = m("USC_NAME"),
                .RealName = If(IsDBNull(m("USC_REALNAME")), Nothing, m("USC_REALNAME"))}
            ' The rows come in GRN_LINE order from the ORDER BY, so lines are added in that order.
            For Each r As DataRow In dt.Rows
                ' A null GRN_LINE skips the lone row of a master without lines. That GRN then
                ' comes back with an empty detail list, not one blank line.
                If IsDBNull(r("GRN_LINE")) Then Continue For
                ' SupplierCode and GRC_IGSTBILL on each line come from the master columns repeated
                ' on the row. Item columns are DBNull when IT_CODE has no item row, and PONO and
                ' PODATE are DBNull when there is no matching pomaster row.
                grn.ListDetailDTO.Add(New TemporaryGrnDetailDTO With {
                    .SupplierCode = r("SU_CODE"), .ItemCode = r("IT_CODE"), .ItemDesc = r("ITC_DESC"), .ItemAlias = r("ITC_ALIAS"),
                    .ItemHSNcode = r("ITC_HSNCODE"), .BatchNo = r("ITC_BATCHNO"), .ExpDate = r("ITD_EXPDATE"),
                    .GRN_QTY = r("GRN_QTY"), .GRN_FREE = r("GRN_FREE"), .GRN_RATE = r("GRN_RATE"), .GRN_DISPER = r("GRN_DISPER"),
                    .GRN_DISAMT = r("GRN_DISAMT"), .GRN_TAXAMT = r("GRN_TAXAMT"), .ITN_MRP = r("ITN_MRP"),
                    .ITN_ORIGINALMRP = r("ITN_ORIGINALMRP"), .GRC_IGSTBILL = r("GRC_IGSTBILL"),
                    .GDN_CGSTPER = r("GDN_CGSTPER"), .GDN_SGSTPER = r("GDN_SGSTPER"), .GDN_IGSTPER = r("GDN_IGSTPER"),
                    .GDN_CGSTAMT = r("GDN_CGSTAMT"), .GDN_SGSTAMT = r("GDN_SGSTAMT"), .GDN_IGSTAMT = r("GDN_IGSTAMT"),
                    .PurType = r("GRC_PURTYPE"), .FreeType = r("GRC_FREETYPE"), .PONO = r("POC_PONO"), .PODATE = r("PODATE")})
            Next
            ' A master is returned even when it has no lines, so callers must allow an empty
            ' ListDetailDTO.
            Return grn
        End Function

    End Class
End Namespace
