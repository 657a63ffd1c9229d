''' <summary>
''' Goods receipts (Grn), temporary receipts (TempGR), purchase returns (GST PDF on store ST1, plain
''' HTML on ST2), the return statement and the damage entry, printed through the page from rows
''' that these tests insert (keys H4-...). Each document has one line with NULLs that the prints
''' check for (no batch, no expiry, no MRP, no free quantity or discount).
''' </summary>
Public Class ReceiptReturnTests
    ''' <summary>
    ''' Guards the one-time seeding below, since the constructor runs once for each test instance.
    ''' </summary>
    Private Shared ReadOnly Lock As New Object()
    ''' <summary>
    ''' Stays True for the rest of the process once the rows are in, so later test instances skip
    ''' seeding.
    ''' </summary>
    Private Shared _seeded As Boolean

    ''' <summary>
    ''' Seeds the shared rows and then this class's rows, both under the lock, so concurrent
    ''' constructors cannot insert twice. If seeding throws, the flag stays False and the next
    ''' instance tries again.
    ''' </summary>
    Public Sub New()
        SyncLock Lock
            If Not _seeded Then
                Seed.Common()
                InsertRows()
                _seeded = True
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Column list shared by every grndetail insert. Values are passed by position, so each insert
    ''' must supply these 22 values in this order, with Nothing for a NULL column.
    ''' </summary>
    Private Const GrnCols As String = "PUC_SLNO, PDN_LINE, PDC_TYPE, PDC_REFSLNO, IT_CODE, ITC_SLNO, ITC_BATCHNO, ITD_EXPDATE, PDN_QTY, PDN_FREE, PDN_RATE, PDN_DISPER, PDN_DISAMT, PDC_IGSTBILL, PDN_CGSTPER, PDN_SGSTPER, PDN_IGSTPER, PDN_CGSTAMT, PDN_SGSTAMT, PDN_IGSTAMT, PUN_CESS, ITN_MRP"
    ''' <summary>
    ''' Column list for tempgrndetail inserts; the 19 positional values must follow this order.
    ''' </summary>
    Private Const TgCols As String = "GRC_SLNO, GRN_LINE, IT_CODE, POC_SLNO, ITC_BATCHNO, ITD_EXPDATE, GRN_QTY, GRN_FREE, GRN_RATE, GRN_DISPER, GRN_DISAMT, GRN_TAXAMT, GDN_CGSTPER, GDN_SGSTPER, GDN_IGSTPER, GDN_CGSTAMT, GDN_SGSTAMT, GDN_IGSTAMT, ITN_MRP"
    ''' <summary>
    ''' Column list for purreturndetail inserts; the 18 positional values must follow this order.
    ''' </summary>
    Private Const PrCols As String = "PRC_SLNO, PRN_LINE, IT_CODE, ITC_BATCHNO, ITD_EXPDATE, PRC_RETTYPE, ITC_PURTYPE, PRN_QTY, PRN_FREE, ITN_PRATE, ITN_MRP, PRN_TAXPER, PRN_CGSTPER, PRN_SGSTPER, PRN_CGSTAMT, PRN_SGSTAMT, PRN_TAXAMT, PRN_AMOUNT"
    ''' <summary>
    ''' Column list for purreturnmaster inserts; the 14 positional values must follow this order.
    ''' </summary>
    Private Const PrmCols As String = "PRC_SLNO, PR_NO, PRD_DATE, PRC_BILLNO, PRD_BILLDATE, PRC_TYPE, SU_CODE, PSC_CODE, PRC_IGSTBILL, PRN_AMOUNT, PRN_TAX, PRN_CGSTAMT, PRN_SGSTAMT, USC_CODE"

    ''' <summary>A GRN of one line (qty 1, no tax) whose net amount is the rate: for the amount in words.</summary>
    Private Shared Sub PutOneLineGrn(slno As String, amount As Decimal)
        ' The row is deleted before it is inserted, so each theory case can put its own amount
        ' under the same key. The H4 prefix also lets InsertRows clear it on the next run.
        TestDb.Exec("DELETE FROM grndetail WHERE PUC_SLNO = @p0", slno)
        TestDb.Exec("DELETE FROM grnmaster WHERE PUC_SLNO = @p0", slno)
        TestDb.Insert("grnmaster", "PUC_SLNO, PU_NO, PUD_DATE, SU_CODE, PSC_CODE, USC_CODE", slno, "42999", #2026-12-05#, "H4-SUP1", "ST1", "H4U1")
        ' A quantity of 1, no discount and zero taxes make the net line amount, and so the printed
        ' total, equal the amount passed in. For example, 319.05 gives 1 × 319.05 = 319.05.
        TestDb.Insert("grndetail", GrnCols, slno, 1, "D", Nothing, "H4-IT3", "H4-B9", "B909", #2028-01-31#, 1, 0, amount, 0, 0, "N", 0, 0, 0, 0, 0, 0, 0, 30)
    End Sub

    ''' <summary>
    ''' Clears every H4-keyed row from the earlier run, then inserts the reference data and the six
    ''' document types that the tests print.
    ''' </summary>
    Private Shared Sub InsertRows()
        ' Detail tables come before their masters, and documents come before the items, suppliers,
        ' units, categories and users they point to. Each row this class inserts has a key
        ' starting with H4, so the LIKE pattern removes exactly these rows.
        For Each t In {"grndetail|PUC_SLNO", "grnmaster|PUC_SLNO", "grnothercharge|PUC_SLNO", "tempgrndetail|GRC_SLNO", "tempgrnmaster|GRC_SLNO",
                       "purreturndetail|PRC_SLNO", "purreturnmaster|PRC_SLNO", "returnstmtdetail|CRC_SLNO", "returnstmtmaster|CRC_SLNO",
                       "damagedetail|DMC_SLNO", "damagemaster|DMC_SLNO", "pomaster|POC_SLNO", "item|IT_CODE", "supplier|SU_CODE",
                       "unit|UN_CODE", "medcategory|MC_CODE", "users|USC_CODE"}
            Dim p = t.Split("|"c)
            TestDb.Exec("DELETE FROM " & p(0) & " WHERE " & p(1) & " LIKE 'H4%'")
        Next
        ' The unit, category and items are shared by all documents. Item H4-IT3 has no unit and no
        ' category, so the prints must cope with those lookups being empty.
        TestDb.Insert("unit", "UN_CODE, UNC_DESC, UNC_ALIAS", "H4-UN1", "Strip of 10", "STRIP")
        TestDb.Insert("medcategory", "MC_CODE, MCC_DESC, MCC_ALIAS", "H4-CAT1", "Tablets", "TAB")
        TestDb.Insert("item", "IT_CODE, ITC_DESC, ITC_ALIAS, ITC_HSNCODE, UN_CODE, MC_CODE", "H4-IT1", "PARACETAMOL 500 MG TAB", "PCM500", "30049011", "H4-UN1", "H4-CAT1")
        TestDb.Insert("item", "IT_CODE, ITC_DESC, ITC_ALIAS, ITC_HSNCODE, UN_CODE, MC_CODE", "H4-IT2", "AMOXICILLIN 250 MG CAP", "AMX250", "30041010", "H4-UN1", "H4-CAT1")
        TestDb.Insert("item", "IT_CODE, ITC_DESC, ITC_ALIAS, ITC_HSNCODE, UN_CODE, MC_CODE", "H4-IT3", "ORS SACHET", "ORS01", "30049099", Nothing, Nothing)
        ' The first supplier is in the same state as the store and is used on the CGST/SGST bills.
        ' The second, from another state, is used on the IGST bills.
        TestDb.Insert("supplier", "SU_CODE, SUC_NAME, SUC_ADD1, SUC_ADD2, SUC_GSTIN, SUC_DLNO, SUC_STATENAME, SUC_STATECODE",
            "H4-SUP1", "MEDLINE DISTRIBUTORS", "12 MG ROAD", "KOCHI", "32ABCDE1234F1Z5", "KL-EKM-20B-1234", "Kerala", "32")
        TestDb.Insert("supplier", "SU_CODE, SUC_NAME, SUC_ADD1, SUC_ADD2, SUC_GSTIN, SUC_DLNO, SUC_STATENAME, SUC_STATECODE",
            "H4-SUP2", "NORTHERN PHARMA", "5 RING ROAD", "NEW DELHI", "07XYZAB9876K1Z2", "DL-20B-777", "Delhi", "07")
        TestDb.Insert("users", "USC_CODE, USC_NAME, USC_REALNAME", "H4U1", "storeclerk", "Anita Varghese")
        ' The order numbers are picked so that one, PO-41, is a prefix of the other, PO-4101. This
        ' tests that the temporary GRN print lists both.
        TestDb.Insert("pomaster", "POC_SLNO, POC_PONO, POD_DATE, SU_CODE", "H4-PO1", "PO-4101", #2026-11-20#, "H4-SUP1")
        TestDb.Insert("pomaster", "POC_SLNO, POC_PONO, POD_DATE, SU_CODE", "H4-PO2", "PO-41", #2026-11-21#, "H4-SUP1")

        ' Temporary GRN 41001 (CGST): the second line has no batch, expiry, free, discount, MRP or order.
        TestDb.Insert("tempgrnmaster", "GRC_SLNO, GR_NO, GRD_DATE, GRC_DELNO, GRD_DELDATE, SU_CODE, PSC_CODE, GRC_IGSTBILL, GRN_CGSTAMT, GRN_SGSTAMT, USC_CODE",
            "H4-TG1", "41001", #2026-11-25#, "DC-881", #2026-11-24#, "H4-SUP1", "ST1", "N", 33.25, 33.25, "H4U1")
        TestDb.Insert("tempgrndetail", TgCols, "H4-TG1", 1, "H4-IT1", "H4-PO1", "T101", #2027-05-31#, 10, 2, 50, 10, 50, 54, 6, 6, 0, 27, 27, 0, 75)
        TestDb.Insert("tempgrndetail", TgCols, "H4-TG1", 2, "H4-IT2", Nothing, Nothing, Nothing, 20, Nothing, 12.5, Nothing, Nothing, 12.5, 2.5, 2.5, 0, 6.25, 6.25, 0, Nothing)
        ' Temporary GRN 41002 (IGST) from the other state's supplier.
        TestDb.Insert("tempgrnmaster", "GRC_SLNO, GR_NO, GRD_DATE, SU_CODE, PSC_CODE, GRC_IGSTBILL, GRN_IGSTAMT, USC_CODE",
            "H4-TG2", "41002", #2026-11-26#, "H4-SUP2", "ST1", "Y", 18, "H4U1")
        ' An IGST-only line: 5 × 20 = 100, plus IGST 18, prints as 118.00. Its CGST and SGST
        ' columns are zero.
        TestDb.Insert("tempgrndetail", TgCols, "H4-TG2", 1, "H4-IT3", Nothing, "T303", #2028-01-31#, 5, 0, 20, 0, 0, 18, 0, 0, 18, 0, 0, 18, 30)
        ' Temporary GRN 1001, whose number stands inside 41001, from order PO-4101 and order PO-41, which stands inside it.
        TestDb.Insert("tempgrnmaster", "GRC_SLNO, GR_NO, GRD_DATE, SU_CODE, PSC_CODE, GRC_IGSTBILL, USC_CODE", "H4-TG3", "1001", #2026-11-27#, "H4-SUP1", "ST1", "N", "H4U1")
        ' Temporary GRN 1001 has one line from each order. The print must show both order numbers
        ' even though one is contained in the other.
        TestDb.Insert("tempgrndetail", TgCols, "H4-TG3", 1, "H4-IT1", "H4-PO1", "T111", #2027-05-31#, 2, 0, 50, 0, 0, 12, 6, 6, 0, 6, 6, 0, 75)
        TestDb.Insert("tempgrndetail", TgCols, "H4-TG3", 2, "H4-IT2", "H4-PO2", "T222", #2027-07-31#, 4, 0, 12.5, 0, 0, 5, 2.5, 2.5, 0, 1.25, 1.25, 0, 18)

        ' GRN 42001 (CGST): a line from temporary GRN H4-TG1 (its order H4-PO1), one from the order
        ' itself with no batch, expiry, free, discount or MRP, and a direct one with cess.
        TestDb.Insert("grnmaster", "PUC_SLNO, PU_NO, PUD_DATE, PUD_RECDATE, PUC_BILLNO, PUD_BILLDATE, PUC_DESC, PUC_TYPE, SU_CODE, PSC_CODE, PUN_AMOUNT, PUN_TAX, PUN_CGSTAMT, PUN_SGSTAMT, PUN_CESS, PUN_OTHRAMT, PUN_OTHRAMTEXCTCS, PUN_TCSCHARGE, PUN_CASHDISCOUNT, USC_CODE",
            "H4-GRN1", "42001", #2026-12-01#, #2026-11-30#, "INV-5521", #2026-11-29#, "Monthly stock", "R", "H4-SUP1", "ST1", 800, 84.5, 42.25, 42.25, 1, 60, 55, 5, 0, "H4U1")
        ' The "G" line points to temporary GRN H4-TG1. The print reaches that receipt's number and
        ' date, and the number and date of its line's order, through this reference. It nets 450
        ' with 27 CGST and 27 SGST.
        TestDb.Insert("grndetail", GrnCols, "H4-GRN1", 1, "G", "H4-TG1", "H4-IT1", "H4-B1", "B101", #2027-06-30#, 10, 2, 50, 10, 50, "N", 6, 6, 0, 27, 27, 0, 0, 75)
        ' The "P" line points straight to order H4-PO1. Its batch number, expiry, free quantity,
        ' discount and MRP are NULL: 20 × 12.5 = 250, plus 6.25 per tax.
        TestDb.Insert("grndetail", GrnCols, "H4-GRN1", 2, "P", "H4-PO1", "H4-IT2", "H4-B2", Nothing, Nothing, 20, Nothing, 12.5, Nothing, Nothing, "N", 2.5, 2.5, 0, 6.25, 6.25, 0, 0, Nothing)
        TestDb.Insert("grndetail", GrnCols, "H4-GRN1", 3, "D", Nothing, "H4-IT3", "H4-B3", "B303", #2028-01-31#, 5, 0, 20, 0, 0, "N", 9, 9, 0, 9, 9, 0, 1, 30)
        ' GRN 42002 (IGST).
        TestDb.Insert("grnmaster", "PUC_SLNO, PU_NO, PUD_DATE, PUC_BILLNO, PUC_TYPE, SU_CODE, PSC_CODE, PUN_AMOUNT, PUN_TAX, PUN_IGSTAMT, USC_CODE",
            "H4-GRN2", "42002", #2026-12-02#, "NP-17", "C", "H4-SUP2", "ST1", 200, 24, 24, "H4U1")
        ' An IGST bill flagged "Y": 4 × 50 = 200, plus IGST 24 (12%), prints as 224.00.
        TestDb.Insert("grndetail", GrnCols, "H4-GRN2", 1, "D", Nothing, "H4-IT1", "H4-B4", "B404", #2027-08-31#, 4, 0, 50, 0, 0, "Y", 0, 0, 12, 0, 0, 24, 0, 75)
        ' GRN 42003 from temporary GRNs 41001 and 1001 (orders PO-4101 and PO-41); its second line has no cess.
        TestDb.Insert("grnmaster", "PUC_SLNO, PU_NO, PUD_DATE, SU_CODE, PSC_CODE, USC_CODE", "H4-GRN3", "42003", #2026-12-03#, "H4-SUP1", "ST1", "H4U1")
        ' GRN 42003 draws on two different temporary GRNs, so each line resolves its own receipt
        ' and order.
        TestDb.Insert("grndetail", GrnCols, "H4-GRN3", 1, "G", "H4-TG1", "H4-IT1", "H4-B5", "B501", #2027-06-30#, 2, 0, 50, 0, 0, "N", 6, 6, 0, 6, 6, 0, 0, 75)
        TestDb.Insert("grndetail", GrnCols, "H4-GRN3", 2, "G", "H4-TG3", "H4-IT2", "H4-B6", "B601", #2027-07-31#, 4, 0, 12.5, 0, 0, "N", 2.5, 2.5, 0, 1.25, 1.25, 0, Nothing, 18)

        ' Purchase returns: 43001 (CGST, the second line without batch and expiry), 43002 (no GST,
        ' store ST2), 43003 (IGST).
        TestDb.Insert("purreturnmaster", PrmCols, "H4-PR1", "43001", #2026-12-03#, "INV-5521", #2026-11-29#, "R", "H4-SUP1", "ST1", "N", 160, 22.8, 11.4, 11.4, "H4U1")
        ' 2 × purchase rate 50 = 100, with 6 each of CGST and SGST.
        TestDb.Insert("purreturndetail", PrCols, "H4-PR1", 1, "H4-IT1", "B101", #2027-06-30#, "D", "B", 2, 0, 50, 75, 12, 6, 6, 6, 6, 12, 100)
        ' No batch and no expiry: 3 × 20 = 60, with 5.40 per tax. This makes 160 plus 22.80 =
        ' 182.80.
        TestDb.Insert("purreturndetail", PrCols, "H4-PR1", 2, "H4-IT3", Nothing, Nothing, "E", "P", 3, 0, 20, 30, 18, 9, 9, 5.4, 5.4, 10.8, 60)
        ' Return 43002 is on store ST2 and its CGST and SGST amounts are NULL. It goes through the
        ' HTML layout and must print no CGST label.
        TestDb.Insert("purreturnmaster", PrmCols, "H4-PR2", "43002", #2026-12-04#, "INV-5600", #2026-11-28#, "C", "H4-SUP1", "ST2", "N", 150, 7.5, Nothing, Nothing, "H4U1")
        ' 8 × 12.5 = 100, with 2 free and tax 5.
        TestDb.Insert("purreturndetail", PrCols, "H4-PR2", 1, "H4-IT2", "A202", #2027-02-28#, "D", "B", 8, 2, 12.5, 18, 5, Nothing, Nothing, Nothing, Nothing, 5, 100)
        ' A fractional quantity with no free quantity and no purchase type: 2.5 × 20 = 50, tax
        ' 2.5. This gives 150 + 7.50 = 157.50.
        TestDb.Insert("purreturndetail", PrCols, "H4-PR2", 2, "H4-IT3", Nothing, Nothing, "X", Nothing, 2.5, Nothing, 20, Nothing, 5, Nothing, Nothing, Nothing, Nothing, 2.5, 50)
        ' An IGST return to the other state's supplier: 10 × 12.5 = 125, plus 15, makes 140.
        TestDb.Insert("purreturnmaster", PrmCols, "H4-PR3", "43003", #2026-12-05#, "NP-17", #2026-12-02#, "C", "H4-SUP2", "ST1", "Y", 125, 15, 15, 0, "H4U1")
        TestDb.Insert("purreturndetail", PrCols, "H4-PR3", 1, "H4-IT2", "A205", #2027-03-31#, "D", "B", 10, 0, 12.5, 18, 12, 12, 0, 15, 0, 15, 125)
        ' 43004 (CGST): the second line has no quantity, free quantity or MRP.
        TestDb.Insert("purreturnmaster", PrmCols, "H4-PR4", "43004", #2026-12-06#, "INV-5700", #2026-11-30#, "R", "H4-SUP1", "ST1", "N", 100, 12, 6, 6, "H4U1")
        TestDb.Insert("purreturndetail", PrCols, "H4-PR4", 1, "H4-IT1", "B101", #2027-06-30#, "D", "B", 2, 0, 50, 75, 12, 6, 6, 6, 6, 12, 100)
        TestDb.Insert("purreturndetail", PrCols, "H4-PR4", 2, "H4-IT3", "B303", #2028-01-31#, "E", "P", Nothing, Nothing, 20, Nothing, 0, 0, 0, 0, 0, 0, 0)

        ' Return statement 44001: the second line has no batch and no MRP.
        TestDb.Insert("returnstmtmaster", "CRC_SLNO, CR_NO, CRD_DATE, CRC_BILLNO, SU_CODE, PSC_CODE, CRN_OTHAMT", "H4-CR1", "44001", #2026-12-06 14:30:00#, "INV-7788", "H4-SUP1", "ST1", 5)
        ' The expected figures fit with (5 + 2 + 1) × 10 = 80 for this line.
        TestDb.Insert("returnstmtdetail", "CRC_SLNO, CRN_LINE, IT_CODE, ITC_BATCHNO, ITD_EXPDATE, ITC_PURTYPE, CRN_QTY, RJN_QTY, RPN_QTY, PDN_RATE, PDN_TAXAMT, ITN_MRP",
            "H4-CR1", 1, "H4-IT1", "B101", #2027-06-30#, "B", 5, 2, 1, 10, 9.6, 15)
        ' The expected figures fit with 3 × 12.5 = 37.50 for this line. The batch and MRP are
        ' NULL, and the expiry prints in month/year form.
        TestDb.Insert("returnstmtdetail", "CRC_SLNO, CRN_LINE, IT_CODE, ITC_BATCHNO, ITD_EXPDATE, ITC_PURTYPE, CRN_QTY, RJN_QTY, RPN_QTY, PDN_RATE, PDN_TAXAMT, ITN_MRP",
            "H4-CR1", 2, "H4-IT2", Nothing, #2026-12-31#, "P", 3, 0, 0, 12.5, 4.5, Nothing)

        ' Damage entry of store ST1: the second line has no batch, no expiry and no category.
        TestDb.Insert("damagemaster", "DMC_SLNO, DM_NO, DMD_DATE, PSC_CODE", "H4-DM1", "45001", #2026-12-07#, "ST1")
        TestDb.Insert("damagedetail", "DMC_SLNO, DAN_LINE, IT_CODE, ITC_BATCHNO, ITD_EXPDATE, DAN_QTY, ITN_PRATE, DAN_AMOUNT", "H4-DM1", 1, "H4-IT1", "B101", #2027-06-30#, 2, 50, 100)
        ' No batch and no expiry; a fractional quantity, 1.5 × 20 = 30. The totals come to 3.50
        ' qty and 130.00.
        TestDb.Insert("damagedetail", "DMC_SLNO, DAN_LINE, IT_CODE, ITC_BATCHNO, ITD_EXPDATE, DAN_QTY, ITN_PRATE, DAN_AMOUNT", "H4-DM1", 2, "H4-IT3", Nothing, Nothing, 1.5, 20, 30)
    End Sub

    ''' <summary>
    ''' Asserts each expected fragment in turn, so the first one missing fails with that fragment
    ''' shown. An empty parts list passes.
    ''' </summary>
    Private Shared Sub ContainsAll(text As String, ParamArray parts() As String)
        For Each p In parts
            Assert.Contains(p, text)
        Next
    End Sub

    <Fact>
    Public Sub Grn_PrintsSupplierLinesCgstSgstTotalsAndWords()
        ' The expected strings show the supplier and item names in title case on this print.
        ' "Credit" is the master's type, and the tax and amount figures are the ones traced at the
        ' GRN 42001 rows.
        Dim pdf = New PrintClient().GetPdfText("Page=Grn&PucSlno=H4-GRN1")
        ContainsAll(pdf, "Medline Distributors", "32ABCDE1234F1Z5", "42001", "INV-5521", "01/12/2026", "Credit",
                    "Paracetamol 500 Mg", "Amoxicillin 250 Mg Cap", "Ors Sachet", "B101", "30/06/2027",
                    "PO-4101", "41001-25/11/2026", "PO-4101-20/11/2026",
                    "450.00", "250.00", "100.00", "CGST", "SGST", "42.25", "84.50", "800.00", "945.50",
                    "Nine Hundred and Forty Five Rupees and Fifty Paise Only", "Anita Varghese")
        ' No square bracket may appear anywhere in the extracted text, so bracketed text left in
        ' the print fails the test.
        Assert.DoesNotContain("[", pdf)
    End Sub

    <Fact>
    Public Sub TempGR_PrintsDeliveryLinesCgstSgstTotalsAndWords()
        ' Expects the delivery number title-cased, but the supplier name as stored.
        Dim pdf = New PrintClient().GetPdfText("Page=TempGR&GrnSlnoCode=H4-TG1")
        ContainsAll(pdf, "41001", "25/11/2026", "Dc-881", "24/11/2026", "MEDLINE DISTRIBUTORS", "32ABCDE1234F1Z5",
                    "Paracetamol 500 Mg", "Amoxicillin 250 Mg Cap", "T101", "31/05/2027", "PO-4101",
                    "450.00", "250.00", "33.25", "66.50", "700.00", "766.50",
                    "Seven Hundred and Sixty Six Rupees and Fifty Paise Only", "Anita Varghese")
        Assert.DoesNotContain("[", pdf)
    End Sub

    <Fact>
    Public Sub StorePurchaseReturn_OnGstStore_PrintsGstDebitNotePdf()
        ' The store ST1 client gets the GST debit-note PDF for this return.
        Dim pdf = New PrintClient("ST1").GetPdfText("Page=StorePurchaseReturn&Purslno=H4-PR1")
        ContainsAll(pdf, "43001", "03/12/2026", "INV-5521", "29/11/2026", "MEDLINE DISTRIBUTORS", "12 MG ROAD",
                    "KL-EKM-20B-1234", "Kerala", "32ABCDE1234F1Z5", "Paracetamol 500 Mg Tab", "Ors Sachet", "B101", "30/06/2027",
                    "Strip", "100.00", "60.00", "11.40", "160.00", "182.80",
                    "One Hundred and Eighty Two Rupees and Eighty Paise Only", "storeclerk")
        Assert.DoesNotContain("[", pdf)
    End Sub

    ''' <summary>A line without a quantity prints and adds nothing, after a line with one.</summary>
    <Fact>
    Public Sub StorePurchaseReturn_OnGstStore_LineWithoutQuantityAddsNothing()
        Dim pdf = New PrintClient("ST1").GetPdfText("Page=StorePurchaseReturn&Purslno=H4-PR4")
        ContainsAll(pdf, "43004", "Ors Sachet", "112.00", "One Hundred and Twelve Rupees")
    End Sub

    <Fact>
    Public Sub StorePurchaseReturn_OnStoreWithoutGst_PrintsHtmlReturn()
        ' The same page on store ST2 answers with HTML rather than a PDF.
        Dim html = New PrintClient("ST2").GetHtml("Page=StorePurchaseReturn&Purslno=H4-PR2")
        ContainsAll(html, "tblStoreIssue", "43002", "04/12/2026", "INV-5600", "Cash", "MEDLINE DISTRIBUTORS", "12 Mg Road Kochi",
                    "Amoxicillin 250 Mg Cap", "A202", "28/02/2027", "Damage", "Others", "Box", "8.00", "2.50", "12.50",
                    "150.00", "7.50", "157.50", "One Hundred Fifty Seven Rupees and Fifty Paise Only")
        ' The non-GST layout must print no CGST column.
        Assert.DoesNotContain("CGST", html)
        Assert.DoesNotContain("Print Failed", html)
    End Sub

    <Fact>
    Public Sub ReturnStatement_PrintsCreditNoteAmounts()
        ' The time of day on the master's date prints in 12-hour form, and expiries print as
        ' month/year.
        Dim pdf = New PrintClient().GetPdfText("Page=ReturnStatement&Crcslno=H4-CR1")
        ' The expected figures fit with 80 + 37.50 = 87.50, then 20 and 10 for the rejected and
        ' replaced quantities, making 117.50. Adding other charges of 5 and tax of 9.60 + 4.50 =
        ' 14.10 gives 136.60.
        ContainsAll(pdf, Seed.HospitalName, "44001", "06/12/2026 02:30 PM", "INV-7788", "MEDLINE DISTRIBUTORS", "32ABCDE1234F1Z5", "12 MG ROAD",
                    "PARACETAMOL 500 MG TAB", "B101", "06/27", "12/26", "80.00", "37.50",
                    "87.50", "20.00", "10.00", "117.50", "5.00", "14.10", "136.60")
    End Sub

    <Fact>
    Public Sub DamageEntry_PrintsLinesAndTotals()
        ' The damage page takes its store, key, number and cancel flag from the query. With
        ' canceld=N, no cancellation mark may appear.
        Dim html = New PrintClient().GetHtml("Page=DamageEntry&counter=ST1&slno=H4-DM1&No=45001&canceld=N")
        ContainsAll(html, "45001", "07/12/2026", "Damage Item", "TAB", "PARACETAMOL 500 MG TAB", "B101", "30/06/2027",
                    "2.00", "50.00", "100.00", "ORS SACHET", "1.50", "30.00", "3.50", "130.00", "Printed by : U1")
        Assert.DoesNotContain("Cancelled", html)
    End Sub

    ''' <summary>
    ''' A GRN line without cess prints; a temporary GRN lists every order once with its date, even one
    ''' whose number stands inside another listed number and date.
    ''' </summary>
    <Theory>
    <InlineData("Page=Grn&PucSlno=H4-GRN3", "B501|B601")>
    <InlineData("Page=TempGR&GrnSlnoCode=H4-TG3", "T222|PO-4101,PO-41|PO-4101-20/11/2026,PO-41-21/11/2026")>
    Public Sub ReceiptsPrintEveryLineAndOrder(query As String, expected As String)
        ' The expected string is split on "|" into the fragments. Its commas are part of the
        ' fragments, so the order list must print in that exact order and form.
        ContainsAll(New PrintClient().GetPdfText(query), expected.Split("|"c))
    End Sub

    ''' <summary>An IGST bill prints IGST in place of the CGST and SGST columns, with the IGST total.</summary>
    <Theory>
    <InlineData("Page=Grn&PucSlno=H4-GRN2", "24.00", "224.00")>
    <InlineData("Page=TempGR&GrnSlnoCode=H4-TG2", "18.00", "118.00")>
    <InlineData("Page=StorePurchaseReturn&Purslno=H4-PR3", "15.00", "140.00")>
    Public Sub IgstBill_PrintsIgstColumnInsteadOfCgstSgst(query As String, igst As String, total As String)
        ' Each case is an IGST bill from the other state's supplier. A case-insensitive match is
        ' used because the GRN prints the name in title case and the return in capitals.
        Dim pdf = New PrintClient("ST1").GetPdfText(query)
        Assert.Matches("(?i)northern pharma", pdf)
        ContainsAll(pdf, "IGST %", igst, total)
        ' The IGST layout must not print the CGST rate column at all.
        Assert.DoesNotContain("CGST %", pdf)
    End Sub

    ''' <summary>The page's amount in words (Indian grouping; " Only" after the coins).</summary>
    <Theory>
    <InlineData("1040.00", "One Thousand Forty Rupees")>
    <InlineData("2500000.25", "Twenty Five Lakh Rupees and Twenty Five Paise Only")>
    <InlineData("319.05", "Three Hundred and Nineteen Rupees and Five Paise Only")>
    Public Sub Grn_AmountInWords(amount As String, words As String)
        ' The invariant culture keeps "2500000.25" parsing as the same decimal whatever the
        ' machine's culture is.
        PutOneLineGrn("H4-GRN9", Decimal.Parse(amount, Globalization.CultureInfo.InvariantCulture))
        ' The first case checks only the rupee words, so it holds whatever follows them.
        Dim pdf = New PrintClient().GetPdfText("Page=Grn&PucSlno=H4-GRN9")
        Assert.Contains(words, pdf)
    End Sub

    ''' <summary>A number that does not exist prints no document and does not break the page.</summary>
    <Theory>
    <InlineData("ST1", "Page=Grn&PucSlno=H4-NONE", "")>
    <InlineData("ST1", "Page=TempGR&GrnSlnoCode=H4-NONE", "")>
    <InlineData("ST1", "Page=StorePurchaseReturn&Purslno=H4-NONE", "Print Failed")>
    <InlineData("ST2", "Page=StorePurchaseReturn&Purslno=H4-NONE", "Print Failed")>
    <InlineData("ST1", "Page=DamageEntry&counter=ST1&slno=H4-NONE&No=1&canceld=N", "")>
    Public Sub UnknownNumber_PrintsNoDocument(counter As String, query As String, message As String)
        ' GetJob returns the raw response, so the status code and content type can be checked
        ' rather than just the text.
        Dim r = New PrintClient(counter).GetJob(query)
        Assert.Equal(Net.HttpStatusCode.OK, r.StatusCode)
        Dim body = r.Content.ReadAsStringAsync().Result
        ' The content type is read with ?. so a response without one passes this check.
        Assert.NotEqual("application/pdf", r.Content.Headers.ContentType?.MediaType)
        ' The page frame must still render even though there is no document to put in it.
        Assert.Contains("PrintAreaDiv", body)
        Assert.DoesNotContain("Paracetamol", body)
        ' For cases with an empty message, Contains always passes. Those cases are checked only by
        ' the assertions above.
        Assert.Contains(message, body)
    End Sub
End Class
