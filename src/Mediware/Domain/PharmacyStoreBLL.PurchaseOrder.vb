Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>The purchase-order reads of the print page (Page=PurchaseOrderPrinting, every format).</summary>
    Partial Public Class PharmacyStoreBLL

        ''' <summary>
        ''' The order header with its supplier, preparer (USC_NAME, USC_REALNAME, SIG), approver
        ''' (Appr_Uscname is DBNull while the order is unapproved) and manufacturer. POC_IGSTBILL
        ''' is always 'Y' or 'N'; PON_CESS and pon_taxamt are never DBNull.
        ''' </summary>
        Public Function GetPurchaseOrderMasterData(ByVal POrderSno As String) As DataTable
            Return StoreDb.Query(
                "SELECT m.POC_SLNO, m.POC_PONO AS po_no, m.POD_DATE AS pod_date, m.POC_PRIORTYPE," &
                " COALESCE(m.PON_CESS, 0) AS PON_CESS, COALESCE(m.PON_TAXAMT, 0) AS pon_taxamt," &
                " IF(m.POC_IGSTBILL = 'Y', 'Y', 'N') AS POC_IGSTBILL, m.PON_IGSTAMT, m.PON_CGSTAMT, m.PON_SGSTAMT," &
                " m.SU_CODE, s.SUC_NAME, m.PON_AMOUNT, m.PON_OTHRAMT," &
                " CASE WHEN m.POC_APPRUSER IS NULL THEN NULL ELSE COALESCE(a.USC_NAME, m.POC_APPRUSER) END AS Appr_Uscname," &
                " a.USC_REALNAME AS Appr_Realname, m.POC_APPREMARK AS Poc_Appremark," &
                " m.POC_REMARK, m.POC_DELIVERY, m.POC_PAYMENT, m.POC_REPNAME AS Poc_Repname," &
                " m.POD_VALIDUPTO, m.POD_EDD, m.POC_DISPATCH AS poc_dispatch, m.POC_MHCODE," &
                " p.USC_REALNAME, COALESCE(p.USC_NAME, m.POC_USER) AS USC_NAME, p.SIG," &
                " m.POC_BUDGET, m.POC_REFNO, f.MFC_NAME AS MFC_DESC" &
                " FROM pomaster m" &
                " LEFT JOIN supplier s ON s.SU_CODE = m.SU_CODE" &
                " LEFT JOIN users a ON a.USC_CODE = m.POC_APPRUSER" &
                " LEFT JOIN users p ON p.USC_CODE = m.POC_USER" &
                " LEFT JOIN manufacturer f ON f.MF_CODE = m.MF_CODE" &
                " WHERE m.POC_SLNO = TRIM(@p0)", POrderSno)
        End Function

        ''' <summary>
        ''' The order's item lines in serial (Sl) order. Every column is returned whatever the mode
        ''' and the Boolean (the callers that pass True read the GST split, the others the rest).
        ''' A line without tax gives Tx_Code "" and 0 for its tax figures; pdn_value is never DBNull.
        ''' The tax of a line is split in halves into CGST and SGST; on an IGST order (POC_IGSTBILL
        ''' 'Y') the whole IGST goes into CGSTamount and CGSTper and SGST is 0. PD_SUPQUDATE and
        ''' t_dlydate are dd/MM/yyyy text.
        ''' </summary>
        Public Function GetPurchaseOrderDetailData(ByVal POrderSno As String, ByVal mode As Char, ByVal withGstSplit As Boolean) As DataTable
            Return StoreDb.Query(
                "SELECT d.PDN_SLNO AS Sl, d.IT_CODE AS it_code, i.ITC_DESC, i.ITC_ALIAS, i.ITC_HSNCODE AS HSNCode," &
                " c.MCC_ALIAS, u.UNC_DESC, u.UNC_ALIAS, u.UNC_DESC AS qtyType, u.UNC_DESC AS FreeType," &
                " d.PDN_QOH AS ITN_QOH, d.PDN_QTY AS pdn_qty, d.PDN_FREE AS pdn_free, d.PDN_RATE AS pdn_rate," &
                " d.PDN_ORIGINALMRP AS pdn_originalmrp, d.PDN_DISPER AS pdn_disper, d.PDN_DISAMT AS pdn_disamt," &
                " COALESCE(d.TX_CODE, '') AS Tx_Code, t.TXC_DESC, COALESCE(t.TXN_PURPER, 0) AS taxper," &
                " COALESCE(t.TXN_PURPER, 0) AS txn_purper, COALESCE(d.PDN_TAXAMT, 0) AS taxAmount, d.PDN_CESSAMT AS CeszAmount," &
                " COALESCE(d.PDN_VALUE, 0) AS pdn_value," &
                " COALESCE(d.PDN_VALUE, 0) - COALESCE(d.PDN_TAXAMT, 0) - COALESCE(d.PDN_CESSAMT, 0) AS pdn_exvalue," &
                " DATE_FORMAT(d.PDD_DLYDATE, '%d/%m/%Y') AS t_dlydate, d.PDN_SPECIFICATION, d.IN_NO," &
                " d.PD_SUPQUNO, DATE_FORMAT(d.PD_SUPQUDATE, '%d/%m/%Y') AS PD_SUPQUDATE," &
                " CASE WHEN m.POC_IGSTBILL = 'Y' THEN COALESCE(d.PDN_TAXAMT, 0) ELSE ROUND(COALESCE(d.PDN_TAXAMT, 0) / 2, 2) END AS CGSTamount," &
                " CASE WHEN m.POC_IGSTBILL = 'Y' THEN COALESCE(t.TXN_PURPER, 0) ELSE COALESCE(t.TXN_PURPER, 0) / 2 END AS CGSTper," &
                " CASE WHEN m.POC_IGSTBILL = 'Y' THEN 0 ELSE COALESCE(d.PDN_TAXAMT, 0) - ROUND(COALESCE(d.PDN_TAXAMT, 0) / 2, 2) END AS SGSTamount," &
                " CASE WHEN m.POC_IGSTBILL = 'Y' THEN 0 ELSE COALESCE(t.TXN_PURPER, 0) / 2 END AS SGSTper" &
                " FROM podetail d" &
                " JOIN pomaster m ON m.POC_SLNO = d.POC_SLNO" &
                " LEFT JOIN item i ON i.IT_CODE = d.IT_CODE" &
                " LEFT JOIN unit u ON u.UN_CODE = i.UN_CODE" &
                " LEFT JOIN medcategory c ON c.MC_CODE = i.MC_CODE" &
                " LEFT JOIN tax t ON t.TX_CODE = d.TX_CODE" &
                " WHERE d.POC_SLNO = TRIM(@p0)" &
                " ORDER BY d.PDN_SLNO", POrderSno)
        End Function

        ''' <summary>The master list of other charges (CH_CODE, charges), always in CH_CODE order.</summary>
        Public Function GetpoOtherCharges() As DataTable
            Return StoreDb.Query("SELECT CH_CODE, CHC_DESC AS charges FROM pochargemaster ORDER BY CH_CODE")
        End Function

        ''' <summary>The other charges of one order per item (IT_CODE, CH_CODE, PON_PER, PON_AMOUNT).</summary>
        Public Function GetPOCharges(ByVal POrderSno As String) As DataTable
            Return StoreDb.Query(
                "SELECT IT_CODE, CH_CODE, PON_PER, PON_AMOUNT FROM pocharges" &
                " WHERE POC_SLNO = TRIM(@p0) ORDER BY IT_CODE, CH_CODE", POrderSno)
        End Function

        ''' <summary>The saved terms (POC_TEMPLATE, HTML) of the orders that the WHERE fragment selects, e.g. "POC_SLNO='PO-1'".</summary>
        Public Function GetSavedPOterms(ByVal criteria As String) As DataTable
            Return StoreDb.Query("SELECT POC_SLNO, POC_TEMPLATE FROM poterms WHERE " & criteria)
        End Function

        ''' <summary>
        ''' The approvers of one order in approval order, the final approver last: SIG (Byte() or
        ''' DBNull), USC_REALNAME, USC_NAME and DSG_NAME.
        ''' </summary>
        Public Function GetPOApprovalDetails(ByVal POrderSno As String) As DataTable
            Return StoreDb.Query(
                "SELECT a.PAN_LEVEL, u.SIG, u.USC_REALNAME, COALESCE(u.USC_NAME, a.USC_CODE) AS USC_NAME, g.DSG_NAME, a.PAD_DATE" &
                " FROM poapproval a" &
                " LEFT JOIN users u ON u.USC_CODE = a.USC_CODE" &
                " LEFT JOIN designation g ON g.DSG_CODE = u.DSG_CODE" &
                " WHERE a.POC_SLNO = TRIM(@p0)" &
                " ORDER BY a.PAN_LEVEL", POrderSno)
        End Function

        ''' <summary>The indent numbers that the order's lines come from, comma-joined; "" when none.</summary>
        Public Function GetIndentNo(ByVal POrderSno As String) As String
            Dim value As Object = StoreDb.Scalar(
                "SELECT GROUP_CONCAT(DISTINCT IN_NO ORDER BY IN_NO SEPARATOR ', ') FROM podetail" &
                " WHERE POC_SLNO = TRIM(@p0) AND IN_NO IS NOT NULL AND IN_NO <> ''", POrderSno)
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            Return value.ToString()
        End Function
    End Class
End Namespace
