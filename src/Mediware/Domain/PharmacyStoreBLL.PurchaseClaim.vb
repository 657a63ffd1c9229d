Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class PharmacyStoreBLL

        ''' <summary>Header of one purchase claim: supplier with address and GSTIN, claim number, date, cash/credit.</summary>
        Public Function GetPurchaseClaimMaster(ByVal PurchaseClaimSlno As String) As DataTable
            ' The LEFT JOIN keeps the claim row even when its supplier code matches no supplier;
            ' the supplier columns then come back as DBNull. A serial that matches no claim gives
            ' an empty table.
            Return StoreDb.Query(
                "SELECT s.SUC_NAME, s.SUC_ADD1, s.SUC_ADD2, s.SUC_ADD3, s.SUC_ADD4, s.SUC_GSTIN, c.PC_NO, c.PCD_DATE, c.PCC_CACR " &
                "FROM purchaseclaimmast c LEFT JOIN supplier s ON s.SU_CODE = c.SU_CODE " &
                "WHERE c.PC_SLNO = @p0", PurchaseClaimSlno)
        End Function

        ''' <summary>Items of one purchase claim in line order.</summary>
        Public Function GetPurchaseClaimDetails(ByVal PurClaimSlNo As String) As DataTable
            ' The aliases rename the claim columns to PRC_ and PDN_ names, so readers of this
            ' table use those names. A line whose item code has no item still appears, with
            ' ITC_DESC as DBNull.
            Return StoreDb.Query(
                "SELECT i.ITC_DESC, d.PCC_RETTYPE AS PRC_RETTYPE, d.PCN_QTY AS PDN_QTY, d.ITC_BATCHNO, d.ITD_EXPDATE, " &
                "d.PCN_TAXAMT AS PDN_TAXAMT, d.PCN_RATE AS PDN_RATE, d.ITN_MRP, d.PCN_AMOUNT AS PDN_AMOUNT " &
                "FROM purchaseclaimdetl d LEFT JOIN item i ON i.IT_CODE = d.IT_CODE " &
                "WHERE d.PC_SLNO = @p0 ORDER BY d.PCN_LINE", PurClaimSlNo)
        End Function

    End Class
End Namespace
