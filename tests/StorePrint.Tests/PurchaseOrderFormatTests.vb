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
End Class
