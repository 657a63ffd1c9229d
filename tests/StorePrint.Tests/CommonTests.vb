''' <summary>
''' PharmacyStoreBLL.NumberToWords for registration type "U" (the seeded hospital's), seen through a
''' job that prints it: the purchase return of a store without GST (ST2) puts it in [RupeeWords].
''' A whole amount has no coin part (the non-GST return of ReceiptReturnTests spells a fraction in the coin name).
''' </summary>
Public Class CommonTests
    <Theory>
    <InlineData("H0-PR2", 1000.0, 120.0, "One Thousand One Hundred Twenty Rupees Only")>
    Public Sub PurchaseReturnPrintsTheAmountInWords(slno As String, amount As Decimal, tax As Decimal, words As String)
        Seed.Common()
        TestDb.Exec("DELETE FROM purreturndetail WHERE PRC_SLNO = @p0", slno)
        TestDb.Exec("DELETE FROM purreturnmaster WHERE PRC_SLNO = @p0", slno)
        TestDb.Exec("INSERT INTO purreturnmaster (PRC_SLNO, PR_NO, PRD_DATE, PRC_BILLNO, PRC_TYPE, SU_CODE, PSC_CODE, PRC_IGSTBILL, " &
                    "PRN_AMOUNT, PRN_TAX, PRC_CANCEL, USC_CODE) VALUES (@p0, @p0, @p1, 'B-1', 'C', @p2, 'ST2', 'N', @p3, @p4, 'N', 'U1')",
                    slno, New Date(2026, 12, 1), Seed.SupplierCode, amount, tax)
        TestDb.Exec("INSERT INTO purreturndetail (PRC_SLNO, PRN_LINE, IT_CODE, ITC_BATCHNO, PRC_RETTYPE, PRN_QTY, PRN_FREE, ITN_PRATE, " &
                    "ITN_MRP, PRN_TAXPER, PRN_TAXAMT, PRN_AMOUNT) VALUES (@p0, 1, 'H0-IT', 'B1', 'D', 1, 0, @p1, @p1, 12, @p2, @p1)",
                    slno, amount, tax)

        Dim html As String = New PrintClient("ST2").GetHtml("Page=StorePurchaseReturn&Purslno=" & slno)

        Assert.Contains(words, html)
    End Sub
End Class
