Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class PharmacyStoreBLL

        ''' <summary>
        ''' The return statement (credit note) crcSlno: one row per line, in line order, each carrying
        ''' the header (number, date, bill no., supplier and its address, other amount).
        ''' No row when the statement does not exist.
        ''' </summary>
        Public Function GetReturnStatementForPrint(ByVal crcSlno As String) As DataTable
            Return StoreDb.Query(
                "SELECT m.CRD_DATE AS Crd_Date, m.CR_NO AS Cr_No, m.CRC_BILLNO AS Crc_Billno, s.SUC_NAME AS Suc_Name," &
                " s.SUC_GSTIN AS Suc_Gstin, s.SUC_ADD1, s.SUC_ADD2, s.SUC_ADD3, s.SUC_ADD4, m.CRN_OTHAMT AS Crn_Othamt," &
                " d.PDN_RATE AS Pdn_Rate, d.CRN_QTY AS Crn_Qty, d.RJN_QTY AS Rjn_Qty, d.RPN_QTY AS Rpn_Qty, d.PDN_TAXAMT AS Pdn_Taxamt," &
                " i.ITC_DESC AS Itc_Desc, d.ITC_BATCHNO AS Itc_Batchno, i.ITC_HSNCODE AS Itc_Hsncode, d.ITD_EXPDATE AS Itd_Expdate," &
                " d.ITC_PURTYPE AS Itc_Purtype, d.ITN_MRP AS Itn_Mrp" &
                " FROM returnstmtmaster m" &
                " JOIN returnstmtdetail d ON d.CRC_SLNO = m.CRC_SLNO" &
                " LEFT JOIN supplier s ON s.SU_CODE = m.SU_CODE" &
                " LEFT JOIN item i ON i.IT_CODE = d.IT_CODE" &
                " WHERE m.CRC_SLNO = @p0" &
                " ORDER BY d.CRN_LINE", crcSlno)
        End Function

    End Class
End Namespace
