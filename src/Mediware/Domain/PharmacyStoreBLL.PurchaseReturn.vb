Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class PharmacyStoreBLL

        ''' <summary>
        ''' The header of purchase return purSlno, one row (none when it does not exist): numbers,
        ''' dates, bill type, IGST flag and bill tax, gross and tax amounts, the supplier with its
        ''' address, GSTIN, drug licence and state, the store with its drug licence, the cancel flag
        ''' and the user who made it.
        ''' </summary>
        Public Function GetPurchaseReturnMasterforPrint(ByVal purSlno As String) As DataTable
            Return StoreDb.Query(
                "SELECT m.PRC_SLNO, m.PR_NO, m.PRD_DATE, m.PRC_BILLNO, m.PRD_BILLDATE AS BILLEDDATE, m.PRC_TYPE, m.PRC_IGSTBILL," &
                " m.PRN_CGSTAMT, m.PRN_SGSTAMT, m.PRN_AMOUNT, m.PRN_TAX, m.PRC_CANCEL," &
                " s.SUC_NAME, s.SUC_ADD1, s.SUC_ADD2, s.SUC_ADD3, s.SUC_GSTIN, s.SUC_DLNO AS SupplierLicense," &
                " s.SUC_STATENAME AS STATENAME, s.SUC_STATECODE AS STATECODE," &
                " sc.PSC_DESC AS STC_DESC, sc.PSC_DLNO1 AS StoreLicense, u.USC_NAME" &
                " FROM purreturnmaster m" &
                " LEFT JOIN supplier s ON s.SU_CODE = m.SU_CODE" &
                " LEFT JOIN storecounter sc ON sc.PSC_CODE = m.PSC_CODE" &
                " LEFT JOIN users u ON u.USC_CODE = m.USC_CODE" &
                " WHERE m.PRC_SLNO = @p0", purSlno)
        End Function

        ''' <summary>
        ''' The lines of purchase return purSlno in line order. IGST is the bill's IGST flag (text
        ''' Y/N) on every line; on IGST bills PRN_CGSTAMT and PRN_CGSTPER hold the IGST. The expiry
        ''' comes both as a date (ITD_EXPDATE) and as dd/MM/yyyy text (expirydate).
        ''' </summary>
        Public Function GetPurchaseReturnDetails(ByVal purSlno As String) As DataTable
            Return StoreDb.Query(
                "SELECT d.PRN_LINE, d.IT_CODE, i.ITC_DESC, i.ITC_HSNCODE, un.UNC_ALIAS, d.ITC_BATCHNO," &
                " d.ITD_EXPDATE, DATE_FORMAT(d.ITD_EXPDATE, '%d/%m/%Y') AS expirydate, d.PRC_RETTYPE, d.ITC_PURTYPE," &
                " d.PRN_QTY, d.PRN_FREE, d.ITN_PRATE, d.ITN_MRP, d.PRN_TAXPER, d.PRN_CGSTPER, d.PRN_SGSTPER," &
                " d.PRN_CGSTAMT, d.PRN_SGSTAMT, d.PRN_TAXAMT, d.PRN_AMOUNT, m.PRC_IGSTBILL AS IGST" &
                " FROM purreturndetail d" &
                " JOIN purreturnmaster m ON m.PRC_SLNO = d.PRC_SLNO" &
                " LEFT JOIN item i ON i.IT_CODE = d.IT_CODE" &
                " LEFT JOIN unit un ON un.UN_CODE = i.UN_CODE" &
                " WHERE d.PRC_SLNO = @p0" &
                " ORDER BY d.PRN_LINE", purSlno)
        End Function

    End Class
End Namespace
