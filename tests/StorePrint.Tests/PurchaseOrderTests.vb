Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Page=PurchaseOrderPrinting in the committed format (Web.config PurchaseOrderPrintType Type8): the PDF
''' download, and sendEmail=Y, which mails the PDF through the local SMTP server of scripts/test.
''' Each test inserts its own order H3-PO.. with three lines: a taxed line with a discount, a line with
''' no discount (NULL) and a line with no tax (NULL). Lines: 10 x 12.50 - 6.25 + 14.25 = 133.00,
''' 4 x 100 + 20 = 420.00, 2.5 x 40 = 100.00; other charges 20.00; net 673.00; tax 34.25.
''' </summary>
Public Class PurchaseOrderTests
    Private Const SupplierName As String = "H3 Surgical Supplies"
    ''' <summary>A 48x16 grey PNG: the approvers' signature.</summary>
    Private Shared ReadOnly Sig As Byte() = Convert.FromBase64String(
        "iVBORw0KGgoAAAANSUhEUgAAADAAAAAQCAAAAAB1xaNtAAAASUlEQVR42mNgAIP/RAAGNECsamQOQdUgNqYQHtUIDbj0YArik8ZuBIGgwHAkA/7gwyJLqQbSnESap0kLVtIijrSkQXLiIzV5AwDsUPYY+SauTAAAAABJRU5ErkJggg==")
    ''' <summary>
    ''' This lock is separate from Seed's. SeedMasters calls Seed.Common while holding it, and the
    ''' two locks are always taken in that order.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()
    Private Shared _seeded As Boolean

    ''' <summary>The rows every order uses: supplier, unit, category, taxes, items, approvers, a charge.</summary>
    Private Shared Sub SeedMasters()
        SyncLock _lock
            If _seeded Then Return
            ' Runs first because the rows below refer to the common H0-MF manufacturer, and the
            ' orders refer to ST1, H1 and U1.
            Seed.Common()
            Replace("supplier", "SU_CODE", "H3-SUP",
                    "INSERT INTO supplier (SU_CODE, SUC_NAME, SUC_ADD1, SUC_ADD2, SUC_ADD3, SUC_ADD4, SUC_PHONE, SUC_MOBILE, SUC_FAX, SUC_GSTIN, " &
                    "SUC_EMAIL, SUC_PANNO, SUC_PERSON) VALUES (@p0, @p1, '14 Dock Road', 'Willingdon Island', 'Kochi', 'Kerala 682003', " &
                    "'0484-2666777', '9847012345', NULL, '32AAHCS3333K1Z9', 'orders@h3surgical.example', 'AAHCS3333K', 'Meera Nair')", SupplierName)
            Replace("unit", "UN_CODE", "H3-UN", "INSERT INTO unit (UN_CODE, UNC_DESC, UNC_ALIAS) VALUES (@p0, 'Box', 'BOX')")
            Replace("medcategory", "MC_CODE", "H3-MC", "INSERT INTO medcategory (MC_CODE, MCC_DESC, MCC_ALIAS) VALUES (@p0, 'Tablets', 'TAB')")
            ' The first order line uses the 12% tax (14.25), the second the 5% tax (20.00), and
            ' the third uses neither.
            Replace("tax", "TX_CODE", "H3-G12", "INSERT INTO tax (TX_CODE, TXC_DESC, TXN_PURPER) VALUES (@p0, 'GST 12%', 12)")
            Replace("tax", "TX_CODE", "H3-G5", "INSERT INTO tax (TX_CODE, TXC_DESC, TXN_PURPER) VALUES (@p0, 'GST 5%', 5)")
            ' Each triple is code, description and HSN code. The item code also serves as the
            ' alias (ITC_ALIAS = @p0).
            For Each it In {({"H3-IT1", "Paracetamol Tablets", "30049099"}), ({"H3-IT2", "Surgical Gloves Medium", "40151900"}),
                            ({"H3-IT3", "Absorbent Cotton Roll", "30059010"})}
                Replace("item", "IT_CODE", it(0), "INSERT INTO item (IT_CODE, ITC_DESC, ITC_ALIAS, ITC_HSNCODE, UN_CODE, MF_CODE, MC_CODE) " &
                        "VALUES (@p0, @p1, @p0, @p2, 'H3-UN', 'H0-MF', 'H3-MC')", it(1), it(2))
            Next
            Replace("designation", "DSG_CODE", "H3-DS1", "INSERT INTO designation (DSG_CODE, DSG_NAME) VALUES (@p0, 'Store Manager')")
            Replace("designation", "DSG_CODE", "H3-DS2", "INSERT INTO designation (DSG_CODE, DSG_NAME) VALUES (@p0, 'Medical Superintendent')")
            ' Both approvers carry the same signature image, which is why the approved order
            ' contains three images. H3-AP1 has a real name, printed in title case.
            Replace("users", "USC_CODE", "H3-AP1", "INSERT INTO users (USC_CODE, USC_NAME, USC_REALNAME, DSG_CODE, SIG) VALUES (@p0, 'ravi', 'RAVI MENON', 'H3-DS1', @p1)", Sig)
            ' H3-AP2 has no real name. The approved print shows its USC_NAME in the "Approved by"
            ' line and its designation under its signature.
            Replace("users", "USC_CODE", "H3-AP2", "INSERT INTO users (USC_CODE, USC_NAME, USC_REALNAME, DSG_CODE, SIG) VALUES (@p0, 'leela', NULL, 'H3-DS2', @p1)", Sig)
            ' This charge is referenced by the pocharges row of every order. Type2 hides its name
            ' on a GST store.
            Replace("pochargemaster", "CH_CODE", "H3-FR", "INSERT INTO pochargemaster (CH_CODE, CHC_DESC) VALUES (@p0, 'Freight')")
            _seeded = True
        End SyncLock
    End Sub

    Private Shared Sub Replace(table As String, key As String, value As String, insertSql As String, ParamArray more() As Object)
        TestDb.Exec("START TRANSACTION; DELETE FROM " & table & " WHERE " & key & " = @p0; " & insertSql & "; COMMIT;",
                    (New Object() {value}).Concat(more).ToArray())
    End Sub

    ''' <summary>
    ''' Order slno (number pono) of supplier H3-SUP at store ST1. approved: approved by H3-AP2 after
    ''' H3-AP1, with saved terms; otherwise no approver, no approvals and no terms. igst: an IGST bill.
    ''' </summary>
    Friend Shared Sub InsertOrder(slno As String, pono As String, approved As Boolean, igst As Boolean)
        ' Seeds on the first call only; later calls return from SeedMasters at once.
        SeedMasters()
        ' Removes every row of this slno from each order table, so a rerun or a second test
        ' reusing the slno (the format tests share H3-PO4) starts from exactly the rows inserted
        ' below.
        For Each t In {"pomaster", "podetail", "pocharges", "poterms", "poapproval"}
            TestDb.Exec("DELETE FROM " & t & " WHERE POC_SLNO = @p0", slno)
        Next
        ' Every order totals 673.00 with tax 34.25 and other charges 20.00. A non-IGST bill splits
        ' the tax into CGST 17.13 + SGST 17.12 = 34.25 with IGST NULL. An IGST bill puts all 34.25
        ' in IGST with CGST and SGST NULL. CType(Nothing, Object) gives If an Object result;
        ' without it, If(igst, 34.25D, Nothing) would type as Decimal and pass 0D instead of
        ' Nothing.
        TestDb.Exec("INSERT INTO pomaster (POC_SLNO, POC_PONO, POD_DATE, PSC_CODE, POC_MHCODE, SU_CODE, MF_CODE, POC_PRIORTYPE, POC_IGSTBILL, " &
                    "PON_AMOUNT, PON_TAXAMT, PON_CESS, PON_OTHRAMT, PON_IGSTAMT, PON_CGSTAMT, PON_SGSTAMT, POC_REMARK, POC_DELIVERY, POC_PAYMENT, " &
                    "POC_DISPATCH, POC_REPNAME, POC_BUDGET, POC_REFNO, POD_VALIDUPTO, POD_EDD, POC_USER, POC_APPRUSER, POC_APPREMARK) VALUES " &
                    "(@p0, @p1, '2026-12-10 10:30:00', 'ST1', 'H1', 'H3-SUP', 'H0-MF', 'HI', @p2, 673.00, 34.25, 0, 20.00, @p3, @p4, @p5, " &
                    "'Urgent for ward stock', 'Within 7 days', '30 days credit', 'Main Store Receiving', 'Suresh Babu', 'Pharmacy budget 2026', " &
                    "'REF-H3-77', '2027-01-31', '2026-12-20', 'U1', @p6, @p7)",
                    slno, pono, If(igst, "Y", "N"), If(igst, 34.25D, CType(Nothing, Object)), If(igst, Nothing, CType(17.13D, Object)),
                    If(igst, Nothing, CType(17.12D, Object)), If(approved, "H3-AP2", Nothing), If(approved, "Approved for purchase", Nothing))
        Dim lines As String = "INSERT INTO podetail (POC_SLNO, PDN_SLNO, IT_CODE, PDN_QTY, PDN_FREE, PDN_RATE, PDN_ORIGINALMRP, PDN_DISPER, PDN_DISAMT, " &
                              "TX_CODE, PDN_TAXAMT, PDN_CESSAMT, PDN_VALUE, PDN_QOH, PDD_DLYDATE, PDN_SPECIFICATION, PD_SUPQUNO, PD_SUPQUDATE, IN_NO) VALUES " &
                              "(@p0, 1, 'H3-IT1', 10, 2, 12.50, 15.00, 5, 6.25, 'H3-G12', 14.25, 0, 133.00, 40, '2026-12-20', 'keep below 25 c', 'Q-H3-1', '2026-12-01', 'IN-H3-7'), " &
                              "(@p0, 2, 'H3-IT2', 4, NULL, 100.00, 120.00, NULL, NULL, 'H3-G5', 20.00, 0, 420.00, 12, '2026-12-20', NULL, 'Q-H3-1', '2026-12-01', 'IN-H3-7'), " &
                              "(@p0, 3, 'H3-IT3', 2.5, 0, 40.00, 45.00, 0, 0, NULL, NULL, NULL, 100.00, 0, NULL, NULL, NULL, NULL, NULL)"
        TestDb.Exec(lines, slno)
        TestDb.Exec("INSERT INTO pocharges (POC_SLNO, IT_CODE, CH_CODE, PON_PER, PON_AMOUNT) VALUES (@p0, 'H3-IT1', 'H3-FR', 2, 2.50)", slno)
        If approved Then
            ' Terms exist only for approved orders. The unapproved test checks that their text is
            ' absent.
            TestDb.Exec("INSERT INTO poterms (POC_SLNO, POC_TEMPLATE) VALUES (@p0, '<p>Goods must carry batch and expiry.</p><p>,</p>,')", slno)
            ' Level 2 is inserted before level 1, so the print must sort by level to put the
            ' level-1 approver left of the level-2 one, as the first test checks.
            TestDb.Exec("INSERT INTO poapproval (POC_SLNO, PAN_LEVEL, USC_CODE, PAD_DATE) VALUES (@p0, 2, 'H3-AP2', '2026-12-11'), (@p0, 1, 'H3-AP1', '2026-12-10')", slno)
        End If
    End Sub

    ''' <summary>
    ''' pono holds "/", which EscapeDataString sends as %2F. For example, "H3/PO/0001" becomes
    ''' "H3%2FPO%2F0001".
    ''' </summary>
    Private Shared Function Query(slno As String, pono As String, Optional supAdrs As String = "Y") As String
        Return "Page=PurchaseOrderPrinting&POrderSno=" & slno & "&RateType=Y&SupAdrs=" & supAdrs & "&pono=" & Uri.EscapeDataString(pono)
    End Function

    <Fact>
    Public Sub ApprovedOrderDownloadsAsPdfWithItsValuesTermsAndSignatures()
        ' Each test uses its own slno, so tests running in parallel never delete each other's
        ' rows.
        InsertOrder("H3-PO1", "H3/PO/0001", approved:=True, igst:=False)
        Dim r = New PrintClient().GetJob(Query("H3-PO1", "H3/PO/0001"))
        r.EnsureSuccessStatusCode()
        Assert.Equal("application/pdf", r.Content.Headers.ContentType?.MediaType)
        ' The attachment name comes from POrderSno, not from the order number that contains
        ' slashes.
        Assert.Equal("PurchaseOrder_H3-PO1.pdf", r.Content.Headers.ContentDisposition?.FileName)
        Dim bytes = r.Content.ReadAsByteArrayAsync().Result
        Dim text = PrintClient.PdfText(bytes)

        ' Dates print as dd/MM/yyyy, so the stored 2026-12-10 appears as "10/12/2026".
        For Each expected In {"PURCHASE ORDER (FINAL)", "H3/PO/0001", "10/12/2026", SupplierName, "14 Dock Road", "Telephone : 0484-2666777, 9847012345",
                              "Contact Person : Meera Nair", "Paracetamol Tablets", "Surgical Gloves Medium", "Absorbent Cotton Roll",
                              "Remarks :- Keep Below 25 C", "IN-H3-7", "Q-H3-1", "01/12/2026",
                              "Gross Total 625.00", "Discount 6.25", "Tax 34.25", "CGST 17.13", "SGST 17.12", "IGST 0.00",
                              "Other Charges 20.00", "Net Amount 673.00", "Six Hundred and Seventy Three Rupees",
                              "Goods must carry batch and expiry.", "Ravi Menon", "Store Manager", "Authorized Signatory", "Medical Superintendent",
                              "Approved by : leela", "Purchase Manager"}
            Assert.Contains(expected, text)
        Next
        ' No "[" may remain; unknown-code prints keep bracketed template markers such as
        ' [SupName], so a "[" here would mean an unfilled field.
        Assert.DoesNotContain("[", text)
        Using doc = UglyToad.PdfPig.PdfDocument.Open(bytes)
            ' Two approvers' signatures and the preparer's.
            Assert.Equal(3, doc.GetPages().Sum(Function(p) p.GetImages().Count()))
            ' Approvers print in approval order, the heading over the last one's column (Leela, level 2).
            Dim words = doc.GetPage(1).GetWords().ToList()
            ' Gives the left edge of the first word on page 1 with exactly that text. First throws
            ' if the word is missing.
            Dim x = Function(w As String) words.First(Function(k) k.Text = w).BoundingBox.Left
            Assert.True(x("Ravi") < x("Leela"))
            ' The heading is nearer the level-2 approver's column than the level-1 one's, so it
            ' sits over the last approver.
            Assert.True(Math.Abs(x("Authorized") - x("Leela")) < Math.Abs(x("Authorized") - x("Ravi")))
        End Using
    End Sub

    <Fact>
    Public Sub UnapprovedIgstOrderPrintsAsDraftWithoutTermsSignaturesOrSupplierAddress()
        InsertOrder("H3-PO2", "H3/PO/0002", approved:=False, igst:=True)
        Dim text = New PrintClient().GetPdfText(Query("H3-PO2", "H3/PO/0002", supAdrs:="N"))

        ' The NULL CGST still prints as 0.00.
        For Each expected In {"PURCHASE ORDER (DRAFT)", "H3/PO/0002", SupplierName, "Absorbent Cotton Roll", "CGST 0.00", "IGST 34.25", "Net Amount 673.00"}
            Assert.Contains(expected, text)
        Next
        ' With SupAdrs=N, the supplier name still prints but its address lines do not.
        For Each absent In {"14 Dock Road", "Authorized Signatory", "Goods must carry", "Approved for purchase", "["}
            Assert.DoesNotContain(absent, text)
        Next
    End Sub

    <Fact>
    Public Sub SendEmailMailsTheOrderAsPdfAttachment()
        InsertOrder("H3-PO3", "H3/PO/0003", approved:=True, igst:=False)
        ' The mail server writes one file per message into the "new" folder under this directory.
        Dim maildir = Path.Combine(If(Environment.GetEnvironmentVariable("STOREPRINT_MAILDIR"), "/tmp/storeprint-mail"), "new")
        ' The two-second margin allows for timestamp coarseness. Filtering by write time skips
        ' messages left from earlier runs.
        Dim since = DateTime.UtcNow.AddSeconds(-2)
        Dim html = New PrintClient().GetHtml(Query("H3-PO3", "H3/PO/0003") & "&sendEmail=Y&emailAddress=h3-buyer%40localhost&Message=Please%20supply%20urgently")
        Assert.Contains("E-mail has been sent", html)

        Dim mail As String = Nothing
        ' Polls for up to 20 x 500 ms = 10 s, because the file may appear after the page has
        ' answered.
        For i = 1 To 20
            mail = Directory.GetFiles(maildir).Where(Function(f) File.GetLastWriteTimeUtc(f) >= since).
                Select(Function(f) File.ReadAllText(f)).FirstOrDefault(Function(m) m.Contains("PurchaseOrder_H3-PO3.pdf"))
            If mail IsNot Nothing Then Exit For
            Threading.Thread.Sleep(500)
        Next
        Assert.NotNull(mail)
        Assert.Contains("h3-buyer@localhost", mail)
        ' Joins folded header lines (a line break followed by whitespace), so a subject wrapped
        ' across lines still matches.
        Assert.Contains("Purchase Order No.H3/PO/0003", Regex.Replace(mail, "\r?\n\s+", " "))
        Assert.Contains("Please supply urgently", mail)
        ' The attachment: the base64 body of the part named PurchaseOrder_H3-PO3.pdf, up to its boundary.
        Dim part = mail.Substring(mail.IndexOf("PurchaseOrder_H3-PO3.pdf"))
        ' Takes the text after the first blank line following the file name. The character class
        ' stops at the boundary's leading "-", leaving just the base64 body.
        Dim body = Regex.Match(part, "\r?\n\r?\n([A-Za-z0-9+/=\r\n]+)").Groups(1).Value
        ' Line breaks inside the base64 are removed before decoding.
        Dim text = PrintClient.PdfText(Convert.FromBase64String(Regex.Replace(body, "\s", "")))
        For Each expected In {"H3/PO/0003", SupplierName, "Paracetamol Tablets", "Net Amount 673.00", "Six Hundred and Seventy Three Rupees"}
            Assert.Contains(expected, text)
        Next
    End Sub
End Class

''' <summary>Runs alone, after the others: its test changes the hospital's decimal settings that every print reads.</summary>
<CollectionDefinition("Hospital decimals", DisableParallelization:=True)>
Public Class HospitalDecimalsCollection
End Class

''' <summary>The Type8 order of a hospital whose quantity decimals (3) differ from its rate decimals (2).</summary>
<Collection("Hospital decimals")>
Public Class PurchaseOrderDecimalTests
    <Fact>
    Public Sub UnitPriceFollowsTheRateDecimals()
        PurchaseOrderTests.InsertOrder("H3-PO7", "H3/PO/0007", approved:=True, igst:=False)
        ' The update has no WHERE clause, but Seed leaves only the H1 row in the table.
        TestDb.Exec("UPDATE hospital SET HON_INVENTORYDECIMAL = 3")
        Try
            Dim text = New PrintClient().GetPdfText("Page=PurchaseOrderPrinting&POrderSno=H3-PO7&RateType=Y&SupAdrs=Y&pono=H3%2FPO%2F0007")
            ' Quantity 10 and free 2.00 sit beside a unit price of 12.50, which keeps two decimals
            ' rather than becoming 12.500.
            Assert.Contains("10 2.00 12.50 125.00", text)
        Finally
            ' Restores the seeded 2 even when the assertion fails, so later prints read the usual
            ' decimals again.
            TestDb.Exec("UPDATE hospital SET HON_INVENTORYDECIMAL = 2")
        End Try
    End Sub
End Class
