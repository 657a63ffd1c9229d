Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class PharmacyStoreBLL

        ''' <summary>
        ''' The header of GRN pucSlno, one row (none when it does not exist): numbers, dates, bill,
        ''' type, supplier code, the bill's amounts and charges, the user who made it, and
        ''' PDC_IGSTBILL, the IGST flag of its lines ('Y' when any line is an IGST line).
        ''' </summary>
        Public Function GetSavedGRNmasterInfo(ByVal pucSlno As String) As DataTable
            Return StoreDb.Query(
                "SELECT m.PUC_SLNO, m.SU_CODE, m.PU_NO, m.PUD_DATE, m.PUD_RECDATE, m.PUC_BILLNO, m.PUD_BILLDATE, m.PUC_DESC, m.PUC_TYPE," &
                " (SELECT MAX(d.PDC_IGSTBILL) FROM grndetail d WHERE d.PUC_SLNO = m.PUC_SLNO) AS PDC_IGSTBILL," &
                " m.PUN_AMOUNT, m.PUN_TAX, m.PUN_CGSTAMT, m.PUN_SGSTAMT, m.PUN_IGSTAMT, m.PUN_CESS, m.PUN_OTHRAMT," &
                " m.PUN_OTHRAMTEXCTCS, m.PUN_TCSCHARGE, m.PUN_CASHDISCOUNT AS pun_cashdiscount, u.USC_NAME, u.USC_REALNAME" &
                " FROM grnmaster m" &
                " LEFT JOIN users u ON u.USC_CODE = m.USC_CODE" &
                " WHERE m.PUC_SLNO = @p0", pucSlno)
        End Function

        ''' <summary>
        ''' The lines of GRN pucSlno in line order, with the item (description, code, HSN), batch,
        ''' quantities, rates, discount and taxes, and where the line came from: GR_NO and GR_DATE
        ''' (dd/MM/yyyy text) of its temporary GRN (PDC_TYPE 'G'), PO_NO of its purchase order
        ''' (PDC_TYPE 'P'), and PDD_DOCDT, the date of that document.
        ''' </summary>
        Public Function GetSavedGRNdetailInfo(ByVal pucSlno As String) As DataTable
            Return StoreDb.Query(
                "SELECT d.PDN_LINE, d.PDC_TYPE, d.IT_CODE, d.ITC_SLNO, i.ITC_DESC, i.ITC_ALIAS, i.ITC_HSNCODE AS HSNCode," &
                " d.ITC_BATCHNO, d.ITD_EXPDATE, d.PDN_QTY, d.PDN_FREE, d.PDN_RATE, d.PDN_DISPER, d.PDN_DISAMT, d.PDN_TAXAMT," &
                " d.PDC_IGSTBILL, d.PDN_CGSTPER, d.PDN_SGSTPER, d.PDN_IGSTPER, d.PDN_CGSTAMT, d.PDN_SGSTAMT, d.PDN_IGSTAMT," &
                " d.PUN_CESS, d.ITN_MRP, d.ITN_ORIGINALMRP, d.PURTYPE, d.ITC_FRETYPE," &
                " g.GR_NO, DATE_FORMAT(g.GRD_DATE, '%d/%m/%Y') AS GR_DATE, po.POC_PONO AS PO_NO," &
                " CASE d.PDC_TYPE WHEN 'G' THEN g.GRD_DATE WHEN 'P' THEN po.POD_DATE END AS PDD_DOCDT" &
                " FROM grndetail d" &
                " LEFT JOIN item i ON i.IT_CODE = d.IT_CODE" &
                " LEFT JOIN tempgrnmaster g ON d.PDC_TYPE = 'G' AND g.GRC_SLNO = d.PDC_REFSLNO" &
                " LEFT JOIN pomaster po ON d.PDC_TYPE = 'P' AND po.POC_SLNO = d.PDC_REFSLNO" &
                " WHERE d.PUC_SLNO = @p0" &
                " ORDER BY d.PDN_LINE", pucSlno)
        End Function

        ''' <summary>
        ''' The other charges of GRN pucSlno spread over one batch (itcSlno) of item itCode: one row,
        ''' PUN_AMOUNT, 0 when there are none.
        ''' </summary>
        Public Function GetBatchWiseOtherCharges(ByVal pucSlno As String, ByVal itcSlno As Object, ByVal itCode As Object, ByVal pdcType As Object) As DataTable
            Return StoreDb.Query(
                "SELECT COALESCE(SUM(c.PUN_AMOUNT), 0) AS PUN_AMOUNT FROM grnothercharge c" &
                " WHERE c.PUC_SLNO = @p0 AND c.ITC_SLNO = @p1 AND c.IT_CODE = @p2 AND c.PDC_TYPE = @p3",
                pucSlno, itcSlno, itCode, pdcType)
        End Function

        ''' <summary>
        ''' The purchase orders behind the lines of GRN pucSlno: per line its IT_CODE and PDC_TYPE, the
        ''' order number PO_No and its date Poddate (dd/MM/yyyy text). A line received against an
        ''' order ('P') names it itself; a line from a temporary GRN ('G') names the order of the
        ''' temporary GRN's line of the same item. Lines without an order are left out.
        ''' </summary>
        Public Function GetPODetailsfromPOPrint(ByVal pucSlno As String) As DataTable
            Return StoreDb.Query(
                "SELECT d.IT_CODE, d.PDC_TYPE, po.POC_SLNO, po.POC_PONO AS PO_No, DATE_FORMAT(po.POD_DATE, '%d/%m/%Y') AS Poddate" &
                " FROM grndetail d" &
                " LEFT JOIN tempgrndetail gd ON d.PDC_TYPE = 'G' AND gd.GRC_SLNO = d.PDC_REFSLNO AND gd.IT_CODE = d.IT_CODE" &
                " JOIN pomaster po ON po.POC_SLNO = CASE WHEN d.PDC_TYPE = 'P' THEN d.PDC_REFSLNO ELSE gd.POC_SLNO END" &
                " WHERE d.PUC_SLNO = @p0" &
                " ORDER BY d.PDN_LINE", pucSlno)
        End Function

        ''' <summary>
        ''' The last three receipts of item itCode, newest first: GRN number and date, supplier,
        ''' quantity, free, rate and MRP. The caller's second argument (always True) is taken, but its
        ''' meaning is not visible in the page, so it does not change the result.
        ''' </summary>
        Public Function GetlastThreePurchaseDetailsGRN(ByVal itCode As Object, ByVal flag As Boolean) As DataTable
            Return StoreDb.Query(
                "SELECT m.PU_NO, m.PUD_DATE, s.SUC_NAME, d.PDN_QTY, d.PDN_FREE, d.PDN_RATE, d.ITN_MRP" &
                " FROM grndetail d" &
                " JOIN grnmaster m ON m.PUC_SLNO = d.PUC_SLNO" &
                " LEFT JOIN supplier s ON s.SU_CODE = m.SU_CODE" &
                " WHERE d.IT_CODE = @p0" &
                " ORDER BY m.PUD_DATE DESC, m.PUC_SLNO DESC LIMIT 3", itCode)
        End Function

    End Class
End Namespace
