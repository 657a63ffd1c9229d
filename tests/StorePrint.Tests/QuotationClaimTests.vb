''' <summary>
''' Quotations (QuotationPrinting, QuotationManufAndSupWise), the quotation enquiry, the purchase
''' claim, the purchase-order marking and its supplier-wise pending-order report (PartywisePrint) and
''' the item master enquiry, printed through the page from rows these tests insert (keys H6-...).
''' Each document has a line with NULLs that the prints check for.
''' </summary>
Public Class QuotationClaimTests
    ''' <summary>
    ''' Shared by all instances. xUnit builds a new instance for every test, so the constructor runs
    ''' each time, but the rows are inserted once per process.
    ''' </summary>
    Private Shared ReadOnly Lock As New Object()
    Private Shared _seeded As Boolean
    ''' <summary>
    ''' Per instance: each test gets its own cookie container and session, signed in as U1 at ST1.
    ''' </summary>
    Private ReadOnly _client As PrintClient

    Public Sub New()
        SyncLock Lock
            If Not _seeded Then
                Seed.Common()
                InsertRows()
                _seeded = True
            End If
        End SyncLock
        _client = New PrintClient()
    End Sub

    ''' <summary>
    ''' The values in each Insert call below follow the order of these column lists.
    ''' </summary>
    Private Const ItemCols As String = "IT_CODE, ITC_DESC, UN_CODE, MF_CODE, MC_CODE, IY_CODE, MJ_CODE, MN_CODE, CM_CODE, ITC_NARCOTIC, ITC_BATCHREQ, ITC_VED, ITC_ACTIVE, ITC_STOCKABLE, ITN_SELLPRICE, ITN_PURPRICE, ITN_SALESTAX, ITC_PRIMARYSTORE"
    Private Const QuMastCols As String = "QU_SLNO, QU_NO, QUD_DATE, PSC_CODE, SU_CODE, QUC_MFCODE, QUC_TYPE, QUC_DESC, QUD_EXPIRY"
    Private Const QuDetlCols As String = "QU_SLNO, QUN_LINE, IT_CODE, QUN_QTY, QUN_FREEQTY, QUN_RATE, QUN_MRP, TX_CODE, QUN_TAXAMT, QUN_DISPER, QUN_DISAMT, QUN_NETUNITRATE"
    Private Const ClaimCols As String = "PC_SLNO, PCN_LINE, IT_CODE, PCC_RETTYPE, PCN_QTY, ITC_BATCHNO, ITD_EXPDATE, PCN_RATE, PCN_TAXAMT, ITN_MRP, PCN_AMOUNT"
    Private Const MarkCols As String = "OR_SLNO, ORN_LINE, OR_DATE, PSC_CODE, SU_CODE, OU_CODE, IT_CODE, ORN_QOH, ORN_PHQOH, ORN_MANUAL, ORN_FREE, ORN_RATE, POC_SLNO"

    ''' <summary>
    ''' Deletes child tables before their masters and items before the lookup tables. LIKE 'H6%'
    ''' removes every row whose key starts with H6, including leftovers from an earlier run.
    ''' </summary>
    Private Shared Sub InsertRows()
        For Each t In {"quotationdetl|QU_SLNO", "quotationmast|QU_SLNO", "quotenquirydetl|QEC_SLNO", "quotenquirymast|QEC_SLNO",
                       "purchaseclaimdetl|PC_SLNO", "purchaseclaimmast|PC_SLNO", "pordermarking|OR_SLNO", "outlet|OU_CODE",
                       "item|IT_CODE", "supplier|SU_CODE", "manufacturer|MF_CODE", "unit|UN_CODE", "medcategory|MC_CODE", "tax|TX_CODE",
                       "itemtype|IY_CODE", "itemmajorgroup|MJ_CODE", "itemminorgroup|MN_CODE", "genericname|CM_CODE"}
            ' Each entry is "table|key column".
            Dim p = t.Split("|"c)
            TestDb.Exec("DELETE FROM " & p(0) & " WHERE " & p(1) & " LIKE 'H6%'")
        Next
        ' Supplier 1 has no second address line; supplier 2 has neither contact person nor phone.
        TestDb.Insert("supplier", "SU_CODE, SUC_NAME, SUC_ADD1, SUC_ADD2, SUC_ADD3, SUC_ADD4, SUC_PHONE, SUC_FAX, SUC_GSTIN, SUC_EMAIL, SUC_PERSON",
            "H6-SUP1", "H6 Acme & Sons Pharma", "12 Market Street", Nothing, "Lake Town", "Pin 500001", "040-555111", "040-555112",
            "36BBBBB1111B1Z5", "sales@acme.example", "Ravi Kumar")
        ' Only the first address line is set. The other columns are left out, so the pending-order
        ' print shows just "4 Hill Road" under Address.
        TestDb.Insert("supplier", "SU_CODE, SUC_NAME, SUC_ADD1", "H6-SUP2", "H6 Zenith Medicals", "4 Hill Road")
        TestDb.Insert("manufacturer", "MF_CODE, MFC_NAME, MFC_ADD1, MFC_ADD3, MFC_EMAIL, MFC_PHONE",
            "H6-MF1", "H6 Helix Labs", "Plot 9 Industrial Area", "Pune", "orders@helix.example", "020-777000")
        TestDb.Insert("unit", "UN_CODE, UNC_DESC, UNC_ALIAS", "H6-UN1", "Strip", "STR")
        TestDb.Insert("unit", "UN_CODE, UNC_DESC, UNC_ALIAS", "H6-UN2", "Bottle", "BTL")
        TestDb.Insert("medcategory", "MC_CODE, MCC_DESC, MCC_ALIAS", "H6-MC1", "Tablet", "TAB")
        TestDb.Insert("medcategory", "MC_CODE, MCC_DESC, MCC_ALIAS", "H6-MC2", "Syrup", "SYP")
        TestDb.Insert("tax", "TX_CODE, TXC_DESC, TXC_ALIAS, TXN_PURPER", "H6-TX5", "GST 5%", "GST5", 5D)
        TestDb.Insert("itemtype", "IY_CODE, IYC_DESC", "H6-D", "Drug")
        TestDb.Insert("itemmajorgroup", "MJ_CODE, MJC_DESC", "H6-MJ1", "Analgesics")
        TestDb.Insert("itemminorgroup", "MN_CODE, MNC_DESC", "H6-MN1", "Non-opioid")
        TestDb.Insert("genericname", "CM_CODE, CMC_DESC", "H6-CM1", "Paracetamol")
        TestDb.Insert("item", ItemCols, "H6-IT1", "H6 Paracetamol 500mg", "H6-UN1", "H6-MF1", "H6-MC1", "H6-D", "H6-MJ1", "H6-MN1", "H6-CM1",
            "N", "Y", "V", "Y", "Y", 25.5D, 18.25D, 5D, "ST1")
        ' Item 2 has no type, groups or generic name. Its narcotic flag is NULL and its batch flag
        ' is "N".
        TestDb.Insert("item", ItemCols, "H6-IT2", "H6 Cough Syrup & Honey", "H6-UN2", "H6-MF1", "H6-MC2", Nothing, Nothing, Nothing, Nothing,
            Nothing, "N", Nothing, "N", Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Item 3 has no manufacturer, so its manufacturer cell in the quotation print is "".
        TestDb.Insert("item", ItemCols, "H6-IT3", "H6 Vitamin C 100mg", "H6-UN1", Nothing, "H6-MC1", Nothing, Nothing, Nothing, Nothing,
            "Y", Nothing, Nothing, Nothing, "N", 0.5D, Nothing, Nothing, Nothing)

        ' Quotation 1 from supplier 1; its second line has no free quantity, tax or discount.
        TestDb.Insert("quotationmast", QuMastCols, "H6-QT1", "QT-H6-001", New Date(2026, 3, 5, 10, 30, 0), "ST1", "H6-SUP1", Nothing, "P", "Mr Rep One", New Date(2026, 6, 30))
        ' QUN_NETUNITRATE times quantity gives the line amount in QuotationManufAndSupWise: 13.875
        ' x 100 = 1387.50, 45.75 x 50 = 2287.50 and 1.26 x 200 = 252.00.
        TestDb.Insert("quotationdetl", QuDetlCols, "H6-QT1", 1, "H6-IT1", 100D, 10D, 12.5D, 20D, "H6-TX5", 62.5D, 2D, 25D, 13.875D)
        ' NULL free quantity prints as "0" in QuotationPrinting but as "" in
        ' QuotationManufAndSupWise.
        TestDb.Insert("quotationdetl", QuDetlCols, "H6-QT1", 2, "H6-IT2", 50D, Nothing, 45.75D, 60D, Nothing, Nothing, Nothing, Nothing, 45.75D)
        TestDb.Insert("quotationdetl", QuDetlCols, "H6-QT1", 3, "H6-IT3", 200D, 0D, 1.2D, 2.5D, "H6-TX5", 12D, 0D, 0D, 1.26D)
        ' Quotation 2 from manufacturer 1 only, with no representative and no expiry.
        TestDb.Insert("quotationmast", QuMastCols, "H6-QT2", "QT-H6-002", New Date(2026, 3, 7), "ST1", Nothing, "H6-MF1", "T", Nothing, Nothing)
        TestDb.Insert("quotationdetl", QuDetlCols, "H6-QT2", 1, "H6-IT1", 30D, 0D, 11D, 20D, "H6-TX5", 16.5D, 0D, 0D, 11.55D)
        TestDb.Insert("quotationdetl", QuDetlCols, "H6-QT2", 2, "H6-IT3", 10D, 2D, 1.1D, 2.5D, Nothing, Nothing, Nothing, Nothing, 1.1D)
        ' Header-only quotations H6-QTYT and H6-QTYX exercise the type labels: "T" prints
        ' Temporary and any other value prints blank.
        For Each type In {"T", "X"}
            TestDb.Insert("quotationmast", QuMastCols, "H6-QTY" & type, "QT-H6-Y" & type, New Date(2026, 3, 8), "ST1", "H6-SUP1", Nothing, type, Nothing, Nothing)
        Next

        ' Enquiry 1 to supplier 1; its second line has no quantity.
        TestDb.Insert("quotenquirymast", "QEC_SLNO, QE_NO, QED_DATE, PSC_CODE, SU_CODE", "H6-QE1", "QE-H6-001", New Date(2026, 3, 2), "ST1", "H6-SUP1")
        TestDb.Insert("quotenquirydetl", "QEC_SLNO, QEN_LINE, IT_CODE, QEN_QTY", "H6-QE1", 1, "H6-IT1", 500D)
        ' The NULL quantity prints as "0.00"; 1234.5 on the next line prints as "1234.50".
        TestDb.Insert("quotenquirydetl", "QEC_SLNO, QEN_LINE, IT_CODE, QEN_QTY", "H6-QE1", 2, "H6-IT2", Nothing)
        TestDb.Insert("quotenquirydetl", "QEC_SLNO, QEN_LINE, IT_CODE, QEN_QTY", "H6-QE1", 3, "H6-IT3", 1234.5D)

        ' Claim 1 on supplier 1 (credit); its third line has no expiry, rate, tax or amount.
        TestDb.Insert("purchaseclaimmast", "PC_SLNO, PC_NO, PCD_DATE, PSC_CODE, SU_CODE, PCC_CACR", "H6-PC1", "pc-h6-001", New Date(2026, 3, 9), "ST1", "H6-SUP1", "R")
        ' Return types D, E and R print as Damage, Expiry and Rejected.
        TestDb.Insert("purchaseclaimdetl", ClaimCols, "H6-PC1", 1, "H6-IT1", "D", 10D, "B101", New Date(2027, 1, 31), 12.5D, 6.25D, 20D, 131.25D)
        TestDb.Insert("purchaseclaimdetl", ClaimCols, "H6-PC1", 2, "H6-IT2", "E", 4D, Nothing, New Date(2026, 2, 28), 45D, 9D, 60D, 189D)
        TestDb.Insert("purchaseclaimdetl", ClaimCols, "H6-PC1", 3, "H6-IT3", "R", 20D, "C7", Nothing, Nothing, Nothing, 2.5D, Nothing)

        ' Order marking of store ST1. H6-OR5 is already ordered (a PO was made from it): not pending.
        TestDb.Insert("outlet", "OU_CODE, OUC_DESC", "H6-OU1", "h6 ward a")
        TestDb.Insert("outlet", "OU_CODE, OUC_DESC", "H6-OU2", "h6 pharmacy b")
        ' The marking times pick what each date range in the PartywisePrint test includes. H6-OR2
        ' falls at 18:45 on 10/03 and H6-OR6 at midnight on 11/03.
        TestDb.Insert("pordermarking", MarkCols, "H6-OR1", 1, New Date(2026, 3, 1, 9, 0, 0), "ST1", "H6-SUP1", "H6-OU1", "H6-IT1", 120D, 15D, 200D, 20D, 12.5D, Nothing)
        TestDb.Insert("pordermarking", MarkCols, "H6-OR1", 2, New Date(2026, 3, 1, 9, 0, 0), "ST1", "H6-SUP1", "H6-OU2", "H6-IT2", 8D, 0.5D, 40D, 0D, 45D, Nothing)
        TestDb.Insert("pordermarking", MarkCols, "H6-OR1", 3, New Date(2026, 3, 1, 9, 0, 0), "ST1", "H6-SUP1", "H6-OU1", "H6-IT3", 300D, 40D, 150D, 0D, 1.2D, Nothing)
        TestDb.Insert("pordermarking", MarkCols, "H6-OR2", 1, New Date(2026, 3, 10, 18, 45, 0), "ST1", "H6-SUP1", "H6-OU1", "H6-IT2", 5D, 1D, 25D, 0D, 44D, Nothing)
        TestDb.Insert("pordermarking", MarkCols, "H6-OR3", 1, New Date(2026, 3, 5, 11, 0, 0), "ST1", "H6-SUP2", "H6-OU2", "H6-IT1", 0D, 0D, 75D, 5D, 13D, Nothing)
        TestDb.Insert("pordermarking", MarkCols, "H6-OR4", 1, New Date(2026, 2, 28, 23, 0, 0), "ST1", "H6-SUP2", "H6-OU2", "H6-IT3", 0D, 0D, 999D, 0D, 1D, Nothing)
        ' POC_SLNO is set here, so this 888 line is never pending.
        TestDb.Insert("pordermarking", MarkCols, "H6-OR5", 1, New Date(2026, 3, 4, 10, 0, 0), "ST1", "H6-SUP1", "H6-OU1", "H6-IT3", 0D, 0D, 888D, 0D, 1D, "H6-PO1")
        TestDb.Insert("pordermarking", MarkCols, "H6-OR6", 1, New Date(2026, 3, 11), "ST1", "H6-SUP1", "H6-OU1", "H6-IT1", 0D, 0D, 777D, 0D, 1D, Nothing)
    End Sub

    ''' <summary>The filled print area of the page.</summary>
    Private Function PrintArea(query As String) As String
        ' Cuts the page from the print area's id attribute to the "aspNetHidden" marker, or to the
        ' end when that marker is not found after it.
        Dim html As String = _client.GetHtml(query)
        Dim start As Integer = html.IndexOf("id=""PrintAreaDiv""")
        Assert.True(start >= 0, "no print area in: " & html)
        Dim finish As Integer = html.IndexOf("aspNetHidden", start)
        ' When finish is -1 (not found), it is not greater than start, so the cut runs to the end
        ' of the page.
        Return html.Substring(start, If(finish > start, finish, html.Length) - start)
    End Function

    ''' <summary>The cell texts of the print area, tags removed, one per line, blank ones kept as "".</summary>
    Private Shared Function Cells(area As String) As String()
        ' Splits on opening td tags and drops the text before the first one. Each piece is cut at
        ' its first "</td>" and its tags are removed, so a cell holding a nested table keeps only
        ' the text up to the first inner cell's end.
        Return Text.RegularExpressions.Regex.Split(area, "<td[^>]*>").Skip(1).
            Select(Function(c) Text.RegularExpressions.Regex.Replace(c.Split({"</td>"}, StringSplitOptions.None)(0), "<[^>]*>", "").Trim()).ToArray()
    End Function

    <Fact>
    Public Sub QuotationPrintsHeaderAndItemsInLineOrder()
        Dim area = PrintArea("Page=QuotationPrinting&QTID=H6-QT1")
        ' The trailing "<" anchors the end of the value, so a longer value would not match.
        Assert.Contains(": QT-H6-001<", area)
        Assert.Contains(": 05/03/2026<", area)
        ' The page writes the supplier's ampersand encoded, with two spaces on each side.
        Assert.Contains(": H6 Acme  &amp;  Sons Pharma<", area)
        Assert.Contains(": Permanent<", area)
        Assert.Contains(": Mr Rep One<", area)
        Assert.Contains(": 30/06/2026<", area)
        Assert.Contains("Test General Hospital", area)
        Assert.Contains("Store : Main Store", area)
        Dim c = Cells(area)
        ' The first cell "1" is the first line's serial number; 36 cells are 3 lines of 12
        ' columns.
        Dim first = Array.IndexOf(c, "1")
        Assert.Equal({"1", "H6 Paracetamol 500mg", "H6 Helix Labs", "TAB", "100.00", "10.00", "12.50", "20.00", "GST5", "62.50", "2.00", "25.00",
                      "2", "H6 Cough Syrup  &amp;  Honey", "H6 Helix Labs", "SYP", "50.00", "0", "45.75", "60.00", "", "0.00", "0.00", "0.00",
                      "3", "H6 Vitamin C 100mg", "", "TAB", "200.00", "0.00", "1.20", "2.50", "GST5", "12.00", "0.00", "0.00"},
                     c.Skip(first).Take(36).ToArray())
        ' The HospGST comment holds a "[", so it is removed before checking that no marker is left
        ' unfilled.
        Assert.DoesNotContain("[", area.Replace("<!--[HospGST=Y]-->", ""))
    End Sub

    <Theory>
    <InlineData("T", "Temporary")>
    <InlineData("X", "")>
    Public Sub QuotationTypeTPrintsTemporaryPPermanentOtherBlank(type As String, expected As String)
        Dim area = PrintArea("Page=QuotationPrinting&QTID=H6-QTY" & type)
        ' Type "P" (Permanent) is covered by the full quotation test; "T" and "X" cover the other
        ' two cases.
        Assert.Contains("<td>Quotation Type</td><td>: " & expected & "</td>", area)
    End Sub

    <Fact>
    Public Sub QuotationEnquiryPrintsSupplierAddressAndItems()
        Dim area = PrintArea("Page=QuotationEnquiryPrinting&QTID=H6-QE1")
        Assert.Contains(": QE-H6-001<", area)
        Assert.Contains(": 02/03/2026<", area)
        Assert.Contains("<b>H6 Acme  &amp;  Sons Pharma</b>", area)
        ' The supplier's missing second address line leaves no empty line between "12 Market
        ' Street" and "Lake Town".
        Assert.Contains("12 Market Street<div class='clear'></div> Lake Town<div class='clear'></div> Pin 500001<div class='clear'></div>" &
                        "Fax : 040-555112<div class='clear'></div> Email : sales@acme.example<div class='clear'></div>Phone : 040-555111", area)
        Assert.Contains("Prepared by : Tester", area)
        Dim c = Cells(area)
        Dim first = Array.IndexOf(c, "1")
        ' 12 cells are 3 lines of 4 columns.
        Assert.Equal({"1", "H6 Paracetamol 500mg", "500.00", "Strip", "2", "H6 Cough Syrup  &amp;  Honey", "0.00", "Bottle",
                      "3", "H6 Vitamin C 100mg", "1234.50", "Strip"}, c.Skip(first).Take(12).ToArray())
    End Sub

    <Theory>
    <InlineData("H6-QT1", "<b>H6 Acme  &amp;  Sons Pharma</b><br/>|12 Market Street<br/>|Lake Town<br/>|Pin 500001<br/>|Email : sales@acme.example<br/>|Phone : 040-555111",
                "Quotation No :Qt-H6-001<br/>|Date : 05/03/2026<br/>",
                "1|H6 Paracetamol 500Mg|100.00|10.00|12.5000|62.50|25.00|13.8750|1387.50|2|H6 Cough Syrup  &amp;  Honey|50.00||45.7500|||45.7500|2287.50|" &
                "3|H6 Vitamin C 100Mg|200.00|0.00|1.2000|12.00|0.00|1.2600|252.00|")>
    <InlineData("H6-QT2", "<b>H6 Helix Labs</b><br/>|Plot 9 Industrial Area<br/>|Pune<br/>|Email : orders@helix.example<br/>|Phone : 020-777000",
                "Quotation No :Qt-H6-002<br/>|Date : 07/03/2026<br/>",
                "1|H6 Paracetamol 500Mg|30.00|0.00|11.0000|16.50|0.00|11.5500|346.50|2|H6 Vitamin C 100Mg|10.00|2.00|1.1000|||1.1000|11.00|")>
    Public Sub ManufacturerAndSupplierWiseQuotationTakesClientFromSupplierElseManufacturer(id As String, client As String, header As String, lines As String)
        ' The total printed is the AMT from the query, not a sum. 3927.00 equals QT1's 1387.50 +
        ' 2287.50 + 252.00 but is also printed for QT2.
        Dim area = PrintArea("Page=QuotationManufAndSupWise&ID=" & id & "&AMT=3927.00")
        For Each part In (client & "|" & header).Split("|"c)
            Assert.Contains(part, area)
        Next
        Assert.Contains(">3927.00</td>", area)
        Assert.Contains("Prepared by : Tester", area)
        Assert.DoesNotContain("[", area)
        Dim c = Cells(area)
        Dim expected = lines.Split("|"c)
        Assert.Equal(expected, c.Skip(Array.IndexOf(c, "1")).Take(expected.Length).ToArray())
    End Sub

    <Fact>
    Public Sub PurchaseClaimPrintsSupplierItemsAndTotals()
        Dim area = PrintArea("Page=PurchaseClaim&PurClaimSlNo=H6-PC1")
        Assert.Contains("<b>H6 Acme  &amp;  Sons Pharma</b>", area)
        Assert.Contains("12 Market Street<br/> Lake Town<br/> Pin 500001<br/>", area)
        Assert.Contains("GSTIN : 36BBBBB1111B1Z5", area)
        Assert.Contains("Claim No : Pc-H6-001<br/>", area)
        Assert.Contains("Date : 09/03/2026<br/>", area)
        Assert.Contains("Type : Credit", area)
        Dim c = Cells(area)
        Dim first = Array.IndexOf(c, "1")
        ' 30 cells are 3 lines of 10 columns. NULL batch, expiry, rate, tax and amount print as
        ' "".
        Assert.Equal({"1", "H6 Paracetamol 500Mg", "Damage", "10.00", "B101", "31/01/2027", "6.25", "12.50", "20.00", "131.25",
                      "2", "H6 Cough Syrup  &amp;  Honey", "Expiry", "4.00", "", "28/02/2026", "9.00", "45.00", "60.00", "189.00",
                      "3", "H6 Vitamin C 100Mg", "Rejected", "20.00", "C7", "", "", "", "2.50", ""}, c.Skip(first).Take(30).ToArray())
        ' Gross is quantity x rate of the lines with a rate: 10 x 12.5 + 4 x 45 = 305; tax 6.25 + 9.
        Assert.Contains(">Gross Value :</td><td style=""text-align:right;"">305</td>", area)
        ' Tax is 6.25 + 9 = 15.25, and the net is 305 + 15.25 = 320.25.
        Assert.Contains(">Tax Amount :</td><td style=""text-align:right;"">15.25</td>", area)
        Assert.Contains(">320.25</td>", area)
        ' The words come from the page's NumberToWords with the currency names (PharmacyStoreBLL.GetCurrency).
        Assert.Contains("Amount in words : Three Hundred  And Twenty Rupees And Twenty Five Paise Only", area)
        Assert.Contains("Prepared by : Tester", area)
    End Sub

    <Theory>
    <InlineData("H6-SUP1", "Supplier Name:|H6 Acme  &amp;  Sons Pharma|Address:|12 Market Street||Lake Town, Pin 500001|Contact:|Ravi Kumar 040-555111",
                "Outlet:H6 Ward A|H6 Paracetamol 500mg|120.00|15.00|200.00|20.00|12.50|H6 Vitamin C 100mg|300.00|40.00|150.00|.00|1.20|" &
                "H6 Cough Syrup  &amp;  Honey|5.00|1.00|25.00|.00|44.00|H6 Paracetamol 500mg|.00|.00|777.00|.00|1.00|" &
                "Outlet:H6 Pharmacy B|H6 Cough Syrup  &amp;  Honey|8.00|.50|40.00|.00|45.00")>
    <InlineData("H6-SUP2", "Supplier Name:|H6 Zenith Medicals|Address:|4 Hill Road",
                "Outlet:H6 Pharmacy B|H6 Vitamin C 100mg|.00|.00|999.00|.00|1.00|H6 Paracetamol 500mg|.00|.00|75.00|5.00|13.00")>
    Public Sub OrderMarkingPrintsSupplierAndPendingLinesByOutlet(supplier As String, supplierCells As String, lineCells As String)
        ' Only lines of this supplier at ST1 with no POC_SLNO are printed.
        Dim area = PrintArea("Page=PURCHASEORDERMARKING&sucode=" & supplier & "&counter=ST1")
        Dim c = Cells(area)
        Dim supplierPart = supplierCells.Split("|"c)
        Dim s = Array.IndexOf(c, "Supplier Name:")
        Assert.Equal(supplierPart, c.Skip(s).Take(supplierPart.Length).ToArray())
        ' The print carries a timestamp with seconds and AM/PM.
        Assert.Matches("\d\d/\d\d/\d{4} \d\d:\d\d:\d\d [AP]M", area)
        Dim linePart = lineCells.Split("|"c)
        Dim o = Array.FindIndex(c, Function(x) x.StartsWith("Outlet:"))
        Assert.Equal(linePart, c.Skip(o).ToArray())
        ' 888.00 belongs to H6-OR5, which is already on an order.
        Assert.DoesNotContain("888.00", area)
    End Sub

    <Theory>
    <InlineData("01/03/2026", "10/03/2026", "", "200.00|40.00|150.00|25.00|75.00", "999.00|888.00|777.00")>
    <InlineData("02/03/2026", "13/03/2026", "", "25.00|777.00|75.00", "200.00|999.00|888.00")>
    <InlineData("01/02/2026", "31/03/2026", "H6-SUP2", "999.00|75.00", "200.00|25.00|777.00|888.00")>
    Public Sub SupplierWisePendingOrdersKeepTheDaysFromToBothIncluded(fromDate As String, toDate As String, supplier As String, shown As String, hidden As String)
        ' Dates are passed as dd/MM/yyyy. Row 1's to date 10/03 still includes H6-OR2 at 18:45
        ' (25.00) and excludes H6-OR6 on 11/03 (777.00). Row 2's from date 02/03 drops H6-OR1 on
        ' 01/03 (200.00).
        Dim area = PrintArea("Page=PartywisePrint&Fromdate=" & fromDate & "&todate=" & toDate & "&Val=" & supplier)
        Dim heading = Text.RegularExpressions.Regex.Match(area, "<h3[^>]*>(.*?)</h3>").Groups(1).Value
        Assert.StartsWith("Supplier Wise Pending Order From:", heading)
        ' The heading dates carry no time part and are never the empty date (year 0001).
        Assert.DoesNotContain("00:00:00", heading)
        Assert.DoesNotContain("0001", heading)
        ' Quantity cells all end in ".00"; rates such as 12.50 do not, so they drop out.
        Dim quantities = Cells(area).Where(Function(x) x.EndsWith(".00")).ToArray()
        For Each q In shown.Split("|"c)
            Assert.Contains(q, quantities)
        Next
        For Each q In hidden.Split("|"c)
            Assert.DoesNotContain(q, quantities)
        Next
        ' One heading per supplier, in name order.
        Dim names = Cells(area).Where(Function(x) x.StartsWith("H6 Acme") OrElse x.StartsWith("H6 Zenith")).ToArray()
        ' In this report the supplier name has single spaces around the encoded ampersand, unlike
        ' the other prints.
        Assert.Equal(If(supplier = "", {"H6 Acme &amp; Sons Pharma", "H6 Zenith Medicals"}, {"H6 Zenith Medicals"}), names)
    End Sub

    <Theory>
    <InlineData("H6-IT1", "H6-IT1|H6 Paracetamol 500mg|NA|H6-D|Drug|H6-MJ1|Analgesics|H6-MN1|Non-opioid|Strip|No|Batch Item|V|Yes|25.50|18.25|5.00%|Main Store|Yes|Paracetamol")>
    <InlineData("H6-IT3", "H6-IT3|H6 Vitamin C 100mg|NA|||||||Strip|Yes||||.50||||No|")>
    Public Sub ItemMasterEnquiryPrintsTheItemsFieldsAndFlags(code As String, values As String)
        Dim area = PrintArea("Page=ItemMasterEnquiry&ItCode=" & code)
        Assert.Contains("Test General Hospital", area)
        ' The ":" separator cells are dropped, so the list alternates label and value.
        Dim c = Cells(area).Where(Function(x) x <> ":").ToArray()
        Dim first = Array.IndexOf(c, "Item Code")
        Dim labels = {"Item Code", "Item Description", "Item Short Description", "Item Type", "Major Code Description", "Minor Code Description",
                      "Unit of Measurement", "Narcotic Drug", "Batch or Non Batch", "VED", "Active Status", "Sell Price", "Pur Price", "Sales Tax",
                      "Primary Store", "Stocked Item", "Generic Name"}
        ' These labels are followed by two cells, code and description; every other label has one.
        Dim twoCells = {"Item Type", "Major Code Description", "Minor Code Description"}
        Dim expected As New List(Of String)
        Dim v = values.Split("|"c)
        ' k walks through the expected values: once for every label and once more for each
        ' two-cell label.
        Dim k = 0
        For Each label In labels
            expected.Add(label)
            expected.Add(v(k)) : k += 1
            If twoCells.Contains(label) Then expected.Add(v(k)) : k += 1
        Next
        Assert.Equal(expected.ToArray(), c.Skip(first).Take(expected.Count).ToArray())
    End Sub

    <Theory>
    <InlineData("Page=QuotationPrinting&QTID=H6-NONE", "[QUOTATIONID]")>
    <InlineData("Page=QuotationEnquiryPrinting&QTID=H6-NONE", "[QUOTATIONID]")>
    <InlineData("Page=QuotationManufAndSupWise&ID=H6-NONE&AMT=0", "[CLIENTNAME]")>
    <InlineData("Page=PurchaseClaim&PurClaimSlNo=H6-NONE", "[SupName]")>
    <InlineData("Page=PURCHASEORDERMARKING&sucode=H6-NONE&counter=ST1", "[Supplier1]")>
    <InlineData("Page=PartywisePrint&Fromdate=01/01/2020&todate=02/01/2020&Val=", "[Supplier1]")>
    <InlineData("Page=ItemMasterEnquiry&ItCode=H6-NONE", "ITEM MASTER")>
    Public Sub UnknownCodePrintsTheTemplateWithoutRows(query As String, marker As String)
        ' For an unknown code, the bracketed template marker (or the bare heading) remains, no H6
        ' text appears and no ":" field cell is printed.
        Dim area = PrintArea(query)
        Assert.Contains(marker, area)
        Assert.DoesNotContain("H6 ", area)
        Assert.DoesNotContain("<td>:</td>", area)
    End Sub
End Class
