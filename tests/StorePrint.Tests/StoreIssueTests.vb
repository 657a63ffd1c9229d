''' <summary>
''' Store issue slips (StoreIssue, DirectStoreIssue, StoreToStoreIssue), the delivery challan and the
''' pending requisition print, on rows of their own (keys H5-...) in store ST1 of the common seed.
''' </summary>
Public Class StoreIssueTests

    ''' <summary>
    ''' Outlet "Ward One" with a licence; categories Tablets (batch kept) and Surgicals (no batch); items
    ''' Paracetamol (H5PCM), Amoxicillin (H5AMX), Cotton Roll (H5COT, no batch, no expiry).
    ''' Requisition H5-R1 (REQ-H5-1, by Dr Rao): 20 Paracetamol, 2 packs (20) Amoxicillin, 5 Cotton.
    ''' Issue H5-S1 against it: Paracetamol in batches B100 (12) and B101 (8), Amoxicillin 1 pack (10) of
    ''' batch A55 at 10% discount, Cotton 5; 12% GST on the tablets. Amoxicillin keeps a balance of 10.
    ''' Direct issue H5-D1 to Ward One: 10 Paracetamol (of 15 asked), 4 Cotton, 1 box (100) Amoxicillin.
    ''' Store-to-store issue H5-SS1 from ST1 to ST2: 3 packs (30) Amoxicillin, 2 Cotton.
    ''' </summary>
    Private Shared Sub SeedIssues()
        Seed.Common()
        For Each t In {"storeissuedetail", "storeissue", "storerequisitiondetail", "storerequisition"}
            TestDb.Exec("DELETE FROM " & t & " WHERE " & If(t.StartsWith("storeissue"), "SIC_SLNO", "SRC_SLNO") & " LIKE 'H5-%'")
        Next
        TestDb.Exec("DELETE FROM item WHERE IT_CODE LIKE 'H5-%'")
        TestDb.Exec("DELETE FROM outlet WHERE OU_CODE LIKE 'H5-%'")
        TestDb.Exec("DELETE FROM medcategory WHERE MC_CODE LIKE 'H5-%'")
        TestDb.Exec("DELETE FROM rack WHERE RK_CODE LIKE 'H5-%'")
        TestDb.Exec("DELETE FROM manufacturer WHERE MF_CODE LIKE 'H5-%'")
        TestDb.Exec("DELETE FROM tax WHERE TX_CODE LIKE 'H5-%'")

        TestDb.Exec("INSERT INTO outlet (OU_CODE, OUC_DESC, PHC_DLNO1, PHC_DLNO2, PHD_DLDATE) VALUES ('H5-OU1', 'Ward One', 'WD-11', 'WD-12', '2025-01-10')")
        TestDb.Exec("INSERT INTO medcategory (MC_CODE, MCC_DESC, MCC_BATCHRQD) VALUES ('H5-TAB', 'Tablets', 'Y'), ('H5-SUR', 'Surgicals', 'N')")
        TestDb.Exec("INSERT INTO rack (RK_CODE, RKC_DESC) VALUES ('H5-RK1', 'Shelf Q7')")
        TestDb.Exec("INSERT INTO manufacturer (MF_CODE, MFC_NAME) VALUES ('H5-MF1', 'Zenlab')")
        TestDb.Exec("INSERT INTO tax (TX_CODE, TXC_DESC, TXN_PURPER) VALUES ('H5-G12', 'GST 12%', 12)")
        TestDb.Exec("INSERT INTO item (IT_CODE, ITC_DESC, ITC_ALIAS, ITC_HSNCODE, MF_CODE, MC_CODE, RK_CODE) VALUES " &
                    "('H5-IT1', 'Paracetamol 500', 'H5PCM', '300490', 'H5-MF1', 'H5-TAB', 'H5-RK1'), " &
                    "('H5-IT2', 'Amoxicillin 250', 'H5AMX', '300410', 'H5-MF1', 'H5-TAB', 'H5-RK1'), " &
                    "('H5-IT3', 'Cotton Roll', 'H5COT', '560122', 'H5-MF1', 'H5-SUR', 'H5-RK1')")

        TestDb.Exec("INSERT INTO storerequisition (SRC_SLNO, SR_NO, SRD_DATE, PSC_CODE, OU_CODE, SRC_REQUEST) VALUES ('H5-R1', 'REQ-H5-1', '2026-12-10 10:30:00', 'ST1', 'H5-OU1', 'Dr Rao')")
        TestDb.Exec("INSERT INTO storerequisitiondetail (SRC_SLNO, SRN_LINENO, IT_CODE, SRC_UOMTYPE, SRN_UOMQTY, SRN_QTY) VALUES " &
                    "('H5-R1', 1, 'H5-IT1', 'N', 20, 20), ('H5-R1', 2, 'H5-IT2', 'S', 2, 20), ('H5-R1', 3, 'H5-IT3', 'N', 5, 5)")

        AddIssue("H5-S1", "ISS-H5-1", "S", "H5-R1", Nothing)
        AddLine("H5-S1", 1, 1, "H5-IT1", "B100", "2027-06-30", "N", 12, 12, Nothing, 2, 2.5, 0)
        AddLine("H5-S1", 2, 1, "H5-IT1", "B101", "2027-08-31", "N", 8, 8, Nothing, 2, 2.5, 0)
        AddLine("H5-S1", 3, 2, "H5-IT2", "A55", "2027-03-31", "S", 1, 10, Nothing, 5, 6, 10)
        AddLine("H5-S1", 4, 3, "H5-IT3", Nothing, Nothing, "N", 5, 5, Nothing, 10, 12, 0)

        AddIssue("H5-D1", "DIS-H5-1", "D", Nothing, Nothing)
        AddLine("H5-D1", 1, Nothing, "H5-IT1", "B100", "2027-06-30", "N", 10, 10, 15, 2, 2.5, 0)
        AddLine("H5-D1", 2, Nothing, "H5-IT3", Nothing, Nothing, "N", 4, 4, 4, 10, 12, 0)
        AddLine("H5-D1", 3, Nothing, "H5-IT2", "A55", "2027-03-31", "B", 1, 100, 100, 5, 6, 0)

        AddIssue("H5-SS1", "SSI-H5-1", "SS", Nothing, "ST2")
        AddLine("H5-SS1", 1, Nothing, "H5-IT2", "A55", "2027-03-31", "S", 3, 30, 30, 5, 6, 0)
        AddLine("H5-SS1", 2, Nothing, "H5-IT3", Nothing, Nothing, "N", 2, 2, 2, 10, 12, 0)
    End Sub

    Private Shared Sub AddIssue(slno As String, no As String, type As String, requisition As String, toStore As String)
        TestDb.Exec("INSERT INTO storeissue (SIC_SLNO, SI_NO, SIC_TYPE, SID_DATE, PSC_CODE, OU_CODE, TO_PSC_CODE, SRC_SLNO, SIC_INDENTNO, SIC_ISSUEDBY, SIC_RECVDBY) " &
                    "VALUES (@p0, @p1, @p2, '2026-12-11 14:05:00', 'ST1', @p3, @p4, @p5, @p6, 'Ravi', 'Mala')",
                    slno, no, type, If(toStore Is Nothing, "H5-OU1", Nothing), toStore, requisition, If(requisition Is Nothing, "IND-7", Nothing))
    End Sub

    Private Shared Sub AddLine(slno As String, line As Integer, reqLine As Object, item As String, batch As String, expiry As String, uom As String,
                               uomQty As Decimal, qty As Decimal, reqQty As Object, rate As Decimal, mrp As Decimal, discount As Decimal)
        TestDb.Exec("INSERT INTO storeissuedetail (SIC_SLNO, SIN_LINENO, SRN_LINENO, IT_CODE, ITD_BATCHNO, ITD_EXPDATE, SIC_UOMTYPE, SIN_UOMQTY, SIN_QTY, SIN_REQQTY, " &
                    "ITN_PRATE, ITN_MRP, ITN_ORIGINALMRP, SIN_DISPER, TX_CODE) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p11, @p12, @p13)",
                    slno, line, reqLine, item, batch, expiry, uom, uomQty, qty, reqQty, rate, mrp, discount, If(item = "H5-IT3", Nothing, "H5-G12"))
    End Sub

    Private Shared ReadOnly Lock As New Object

    Private Shared Function Pdf(query As String) As String
        SyncLock Lock
            SeedIssues()
            Return New PrintClient().GetPdfText(query)
        End SyncLock
    End Function

    ' ---- one test per job ----

    <Fact>
    Public Sub StoreIssuePrintsTheIssuedBatchesOfTheRequisition()
        Dim text As String = Pdf("Page=StoreIssue&SicSlNo=H5-S1")
        Assert.Contains("MAIN STORE", text)
        Assert.Contains("Iss-H5-1", text)
        Assert.Contains("WARD ONE", text)
        Assert.Contains("Req-H5-1", text)
        Assert.Contains("10/12/2026 10:30 AM", text)
        Assert.Contains("DR RAO", text)
        For Each word In {"PARACETAMOL", "AMOXICILLIN", "COTTON", "B100", "B101", "A55", "30/06/2027"}
            Assert.Contains(word, text)
        Next
        ' Quantities in numbers 12 + 8 + 10 + 5; amounts at MRP 30 + 20 + 60 + 60.
        Assert.Matches("Total 35 170\.00", text)
        Assert.DoesNotContain("[", text)
    End Sub

    <Fact>
    Public Sub StoreIssueWithBalancePrintsOnlyTheItemStillOwed()
        Dim text As String = Pdf("Page=StoreIssue&SicSlNo=H5-S1&Balance=Y")
        Assert.Contains("AMOXICILLIN", text)
        Assert.DoesNotContain("PARACETAMOL", text)
        Assert.DoesNotContain("COTTON", text)
        Assert.Matches("Pack 2 .*10\.00", text)
    End Sub

    <Fact>
    Public Sub DirectStoreIssuePrintsItsLinesAndTotals()
        Dim text As String = Pdf("Page=DirectStoreIssue&SicSlNo=H5-D1")
        For Each word In {"MAIN STORE", "Dis-H5-1", "WARD ONE", "Ind-7", "11/12/2026 02:05 PM", "RAVI", "MALA", "PARACETAMOL", "COTTON", "AMOXICILLIN"}
            Assert.Contains(word, text)
        Next
        ' Numbers 10 + 4 + 100; amounts at the purchase rate 20 + 40 + 500 (PSC_SIAMT of ST1 is not "M").
        Assert.Matches("Total 114 560\.00", text)
        Assert.DoesNotContain("[", text)
    End Sub

    <Fact>
    Public Sub StoreToStoreIssuePrintsBothStores()
        Dim text As String = Pdf("Page=StoreToStoreIssue&SicSlNo=H5-SS1")
        Assert.Contains("Ssi-H5-1", text)
        Assert.Contains("AMOXICILLIN", text)
        Assert.Contains("COTTON", text)
        Assert.Matches("Total 32 170\.00", text)
        Assert.DoesNotContain("[", text)
    End Sub

    <Fact>
    Public Sub DeliveryChallanPrintsGstTotalsAndAmountInWords()
        Dim text As String = Pdf("Page=StoreIssueDeliveryChellan&SicSlNo=H5-S1")
        For Each word In {"DELIVERY", "Iss-H5-1", "WARD ONE", "2026-2027", "300490", "B101"}
            Assert.Contains(word, text)
        Next
        ' Amoxicillin 10 x 5.00 less 10% = 45.00 + 12% = 50.40; Paracetamol 24.00 + 2.88, 16.00 + 1.92; Cotton 50.00 untaxed.
        Assert.Contains("45.00 2.70 @6% 2.70 @6% 5.40 @12% 50.40", text)
        Assert.Contains("135.00", text)
        Assert.Contains("10.20", text)
        Assert.Contains("145.20", text)
        Assert.Contains("One Hundred Forty Five Rupees and Twenty Paise Only", text)
        Assert.DoesNotContain("[", text)
    End Sub

    <Fact>
    Public Sub PendingRequisitionListsTheRequisitionLines()
        Dim html As String
        SyncLock Lock
            SeedIssues()
            html = New PrintClient().GetHtml("Page=PendingReqPrint&slno=H5-R1&Fdate=01/12/2026&tdate=10/12/2026")
        End SyncLock
        For Each word In {"REQ-H5-1", "Dr Rao", "Ward One", "10/12/2026", "Main Store", "H5-IT2", "Amoxicillin 250", "Pack", "Cotton Roll"}
            Assert.Contains(word, html)
        Next
        Assert.DoesNotContain("[TbodyDEtails]", html)
    End Sub

    ' ---- the rules the prints rest on ----

    ''' <summary>A print table shows the fields marked visible and leaves out the hidden ones, per template.</summary>
    <Theory>
    <InlineData("DirectStoreIssue", "H5-D1", "Zenlab", "SHELF")>
    <InlineData("StoreToStoreIssue", "H5-SS1", "SHELF", "Zenlab")>
    Public Sub PrintTableShowsOnlyTheVisibleFields(page As String, slno As String, shown As String, hidden As String)
        Dim text As String = Pdf("Page=" & page & "&SicSlNo=" & slno)
        Assert.Contains(shown, text)
        Assert.DoesNotContain(hidden, text)
    End Sub

    ''' <summary>The unit code of an issue line: N numbers, S packs, B boxes; the request print spells them its own way.</summary>
    <Theory>
    <InlineData("DirectStoreIssue", "N", "No.")>
    <InlineData("DirectStoreIssue", "S", "Pack:")>
    <InlineData("DirectStoreIssue", "B", "Box")>
    <InlineData("StoreIssue", "S", "Pack")>
    <InlineData("StoreIssue", "X", "Box")>
    Public Sub UnitCodeIsPrintedAsItsName(page As String, code As String, expected As String)
        Dim text As String
        SyncLock Lock
            SeedIssues()
            TestDb.Exec("UPDATE storeissuedetail SET SIC_UOMTYPE = @p0 WHERE SIC_SLNO IN ('H5-S1', 'H5-D1') AND IT_CODE = 'H5-IT3'", code)
            text = New PrintClient().GetPdfText("Page=" & page & "&SicSlNo=" & If(page = "StoreIssue", "H5-S1", "H5-D1"))
        End SyncLock
        Assert.Matches("COTTON ROLL .*" & Text.RegularExpressions.Regex.Escape(expected) & " [0-9]", text)
    End Sub

    ''' <summary>
    ''' The batch and expiry print only for an item whose category keeps batches; on the requisition
    ''' issue a category without the flag counts as not kept by batch.
    ''' </summary>
    <Theory>
    <InlineData("Y", True)>
    <InlineData("N", False)>
    <InlineData(Nothing, False)>
    Public Sub BatchIsShownOnlyWhenTheCategoryKeepsBatches(flag As String, shown As Boolean)
        Dim text As String
        SyncLock Lock
            SeedIssues()
            TestDb.Exec("UPDATE medcategory SET MCC_BATCHRQD = @p0 WHERE MC_CODE = 'H5-TAB'", flag)
            text = New PrintClient().GetPdfText("Page=StoreIssue&SicSlNo=H5-S1")
        End SyncLock
        Assert.Equal(shown, text.Contains("B100"))
        Assert.Equal(shown, text.Contains("30/06/2027"))
    End Sub
End Class
