''' <summary>
''' Page=PurchaseOrderPrinting in each format that Web.config's PurchaseOrderPrintType names, but the default
''' Type8 (PurchaseOrderTests). scripts/test serves a copy of the page for each format, with that setting, at
''' $STOREPRINT_FORMATS_URL/&lt;format&gt;/ (Type5Print6: Type5 for a store named in StoreCodeForPrint6).
''' </summary>
Public Class PurchaseOrderFormatTests
    Private Shared ReadOnly FormatsUrl As String = If(Environment.GetEnvironmentVariable("STOREPRINT_FORMATS_URL"), "http://127.0.0.1:8090/")

    <Theory>
    <InlineData("Type1", "Y", "Stock|Grand Total : 653.00|Six Hundred Fifty Three Rupees Only")>
    <InlineData("Type2", "Y", "Discount (0.95%)|139.25|Six Hundred Seventy Three Rupees Only", "Freight")>
    <InlineData("Type2", "N", "Absorbent Cotton Roll|2.50")>
    <InlineData("Type3", "Y", "Delivery Location : Main Store Receiving|Grand Total : 653.00|Six Hundred Fifty Three Rupees Only")>
    <InlineData("Type4", "Y", "Requisition No : IN-H3-7|Rs. 653.00|Six Hundred Fifty Three Rupees Only")>
    <InlineData("Type5", "Y", "Absorbent Cotton Roll|TOTAL 653.00")>
    <InlineData("Type5Print6", "Y", "Drug Licence No|Manufacturer : H0 Laboratories|Six Hundred Fifty Three Rupees Only")>
    <InlineData("Type7", "Y", "Grand Total 673.00|(Six Hundred and Seventy Three Rupees)")>
    Public Sub EachFormatPrintsTheOrder(format As String, rateType As String, expected As String, Optional hidden As String = Nothing)
        PurchaseOrderTests.InsertOrder("H3-PO4", "H3/PO/0004", approved:=True, igst:=False)
        Dim text As String = New PrintClient(url:=FormatsUrl & format & "/").
            GetPdfText("Page=PurchaseOrderPrinting&POrderSno=H3-PO4&RateType=" & rateType & "&SupAdrs=Y&pono=H3%2FPO%2F0004")
        For Each part In {"H3/PO/0004", "H3 Surgical Supplies", "Paracetamol", "Goods must carry batch and expiry."}.Concat(expected.Split("|"c))
            Assert.Contains(part, text)
        Next
        ' Type2 hides its VAT columns (the other charges, tax) on a GST store (ST1).
        If hidden IsNot Nothing Then Assert.DoesNotContain(hidden, text)
    End Sub

    ''' <summary>
    ''' Type2 on a store without GST (ST2) adds a % and an Rs column for each master charge: with five charges the
    ''' grid is wider than A4, and the PDF shrinks it onto the page with every column and line value.
    ''' </summary>
    <Fact>
    Public Sub Type2WithoutGstShrinksAWideGridOntoThePage()
        PurchaseOrderTests.InsertOrder("H3-PO4", "H3/PO/0004", approved:=True, igst:=False)
        For Each charge In {"Insurance", "Packing", "Loading", "Handling"}
            TestDb.Exec("INSERT IGNORE INTO pochargemaster (CH_CODE, CHC_DESC) VALUES (@p0, @p1)", "H3-" & charge, charge)
        Next
        Dim text As String = New PrintClient(storeCounter:="ST2", url:=FormatsUrl & "Type2/").
            GetPdfText("Page=PurchaseOrderPrinting&POrderSno=H3-PO4&RateType=Y&SupAdrs=Y&pono=H3%2FPO%2F0004")
        For Each part In {"Loading(Rs) Packing(Rs) Tax Amt Gross Value", "6.25 2.50 0.00 0.00 0.00 0.00 14.25 139.25 133.00",
                          "20.00 420 420.00", "100 100.00", "Grand Total 673"}
            Assert.Contains(part, text)
        Next
    End Sub

    ''' <summary>Item and order text holding "&lt;" prints as written, not taken for markup.</summary>
    <Theory>
    <InlineData("Type3")>
    <InlineData("Type5")>
    Public Sub ItemAndRemarkTextPrintAsWritten(format As String)
        PurchaseOrderTests.InsertOrder("H3-PO6", "H3/PO/0006", approved:=True, igst:=False)
        TestDb.Exec("INSERT IGNORE INTO item (IT_CODE, ITC_DESC, ITC_ALIAS, UN_CODE, MF_CODE, MC_CODE) VALUES ('H3-IT9', 'Gauze Swab <Sterile>', 'H3-IT9', 'H3-UN', 'H0-MF', 'H3-MC')")
        TestDb.Exec("UPDATE podetail SET IT_CODE = 'H3-IT9' WHERE POC_SLNO = 'H3-PO6' AND PDN_SLNO = 3")
        TestDb.Exec("UPDATE pomaster SET POC_REMARK = 'Deliver to <Ward 3>' WHERE POC_SLNO = 'H3-PO6'")
        Dim text As String = New PrintClient(url:=FormatsUrl & format & "/").
            GetPdfText("Page=PurchaseOrderPrinting&POrderSno=H3-PO6&RateType=Y&SupAdrs=Y&pono=H3%2FPO%2F0006")
        Assert.Contains("Gauze Swab <Sterile>", text)
        If format = "Type3" Then Assert.Contains("Deliver to <Ward 3>", text)
    End Sub
End Class
