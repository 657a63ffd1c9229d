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

        ' Issue H5-S2 against requisition H5-R2: Arnica Drops, which has no item code, and Dettol Soap, whose
        ' code holds an apostrophe and whose issued quantity was not recorded.
        TestDb.Exec("INSERT INTO item (IT_CODE, ITC_DESC, ITC_ALIAS, ITC_HSNCODE, MF_CODE, MC_CODE, RK_CODE) VALUES " &
                    "('H5-IT4', 'Arnica Drops', NULL, '300490', 'H5-MF1', 'H5-SUR', 'H5-RK1'), ('H5-IT5', 'Dettol Soap', 'H5D''S', '340111', 'H5-MF1', 'H5-SUR', 'H5-RK1')")
        TestDb.Exec("INSERT INTO storerequisition (SRC_SLNO, SR_NO, SRD_DATE, PSC_CODE, OU_CODE, SRC_REQUEST) VALUES ('H5-R2', 'REQ-H5-2', '2026-12-10 11:00:00', 'ST1', 'H5-OU1', 'Dr Rao')")
        TestDb.Exec("INSERT INTO storerequisitiondetail (SRC_SLNO, SRN_LINENO, IT_CODE, SRC_UOMTYPE, SRN_UOMQTY, SRN_QTY) VALUES ('H5-R2', 1, 'H5-IT4', 'N', 5, 5), ('H5-R2', 2, 'H5-IT5', 'N', 2, 2)")
        AddIssue("H5-S2", "ISS-H5-2", "S", "H5-R2", Nothing)
        AddLine("H5-S2", 1, 1, "H5-IT4", Nothing, Nothing, "N", 3, 3, Nothing, 4, 5, 0)
        AddLine("H5-S2", 2, 2, "H5-IT5", Nothing, Nothing, "N", 2, 2, Nothing, 20, 25, 0)
        TestDb.Exec("UPDATE storeissuedetail SET SIN_QTY = NULL WHERE SIC_SLNO = 'H5-S2' AND SIN_LINENO = 2")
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

    Private Shared Function Pdf(query As String) As String
        SeedIssues()
        Return New PrintClient().GetPdfText(query)
    End Function

    ' ---- one test per print ----

    <Fact>
    Public Sub StoreIssuePrintsTheIssuedBatchesOfTheRequisition()
        Dim text As String = Pdf("Page=StoreIssue&SicSlNo=H5-S1")
        For Each part In {"STORE ISSUE", "Store : MAIN STORE", "Issue No. : Iss-H5-1", "Outlet : WARD ONE", "WD-11,WD-12", "Issue Date : 11/12/2026 02:05 PM",
                          "Indent No. : Req-H5-1", "Indent Date : 10/12/2026 10:30 AM", "Requested By : DR RAO", "RAVI", "MALA"}
            Assert.Contains(part, text)
        Next
        ' Sorted by item; the second batch of Paracetamol carries no number or name; Cotton has no batch or expiry.
        Assert.Contains("1 H5AMX AMOXICILLIN 250 A55 31/03/2027 Pack 2 Pack 1.00 10.00 10.00 6.00 60.00", text)
        Assert.Contains("2 H5COT COTTON ROLL No. 5 No. 5.00 5.00 0.00 12.00 60.00", text)
        Assert.Contains("3 H5PCM PARACETAMOL 500 B100 30/06/2027 No. 20 No. 12.00 12.00 0.00 2.50 30.00 B101 31/08/2027 8.00 8.00 0.00 2.50 20.00", text)
        Assert.Contains("Total 35 170.00", text)
        Assert.DoesNotContain("[", text)
    End Sub

    <Fact>
    Public Sub DirectStoreIssuePrintsItsLinesAndTotals()
        Dim text As String = Pdf("Page=DirectStoreIssue&SicSlNo=H5-D1")
        For Each part In {"DIRECT STORE ISSUE", "Store : MAIN STORE", "Issue No. : Dis-H5-1", "Outlet : WARD ONE", "Indent No. : Ind-7"}
            Assert.Contains(part, text)
        Next
        ' Amounts at the purchase rate, since ST1's PSC_SIAMT is not "M".
        Assert.Contains("1 H5pcm PARACETAMOL 500 Zenlab B100 30/06/2027 15 No. 10.00 10.00 5.00 2.00 20.00", text)
        Assert.Contains("2 H5cot COTTON ROLL Zenlab 4 No. 4.00 4.00 0.00 10.00 40.00", text)
        Assert.Contains("3 H5amx AMOXICILLIN 250 Zenlab A55 31/03/2027 100 Box 1.00 100.00 0.00 5.00 500.00", text)
        Assert.Contains("Total 114 560.00", text)
        Assert.DoesNotContain("[", text)
    End Sub

    <Fact>
    Public Sub StoreToStoreIssuePrintsBothStores()
        Dim text As String = Pdf("Page=StoreToStoreIssue&SicSlNo=H5-SS1")
        For Each part In {"Issue No. : Ssi-H5-1", "From Store : MAIN STORE", "To Store : SUB STORE", "Hospital : TEST GENERAL HOSPITAL UNIT ONE",
                          "1 H5amx AMOXICILLIN 250 TABLETS SHELF Q7 A55 31/03/2027 Pack: 3.00 30.00 5.00 150.00",
                          "2 H5cot COTTON ROLL SURGICALS SHELF Q7 No. 2.00 2.00 10.00 20.00", "Total 32 170.00"}
            Assert.Contains(part, text)
        Next
        Assert.DoesNotContain("[", text)
    End Sub

    <Fact>
    Public Sub DeliveryChallanPrintsGstTotalsAndAmountInWords()
        Dim text As String = Pdf("Page=StoreIssueDeliveryChellan&SicSlNo=H5-S1")
        For Each part In {"DELIVERY CHALLAN", "Challan No. : Iss-H5-1", "To : WARD ONE", "Financial Year : 2026-2027",
                          "1 AMOXICILLIN 250 300410 A55 31/03/2027 10.00 5.00 5.00 45.00 2.70 2.70 5.40 50.40 @6% @6% @12%",
                          "2 COTTON ROLL 560122 5.00 10.00 0.00 50.00 0.00 0.00 0.00 50.00",
                          "3 PARACETAMOL 500 300490 B100 30/06/2027 12.00 2.00 0.00 24.00 1.44 1.44 2.88 26.88",
                          "35 Total 135.00 10.20 145.20", "Taxable Amount 135.00 GST 10.20 Total Amount 145.20",
                          "One Hundred Forty Five Rupees and Twenty Paise Only"}
            Assert.Contains(part, text)
        Next
        Assert.DoesNotContain("[", text)
    End Sub

    <Fact>
    Public Sub PendingRequisitionListsTheRequisitionLines()
        SeedIssues()
        Dim html As String = New PrintClient().GetHtml("Page=PendingReqPrint&slno=H5-R1&Fdate=01/12/2026&tdate=10/12/2026")
        For Each part In {": REQ-H5-1", ": Dr Rao", ": Ward One", ": 10/12/2026", ": Main Store", "Cotton Roll",
                          "<td style='text-align:left'>H5-IT2</td><td style='text-align:left'>Amoxicillin 250</td><td style='text-align:left'>Pack</td><td style='text-align:right'>2</td>"}
            Assert.Contains(part, html.Replace(vbCr, "").Replace(vbLf, ""))
        Next
        Assert.DoesNotContain("[TbodyDEtails]", html)
    End Sub

    ' ---- the rules the prints rest on ----

    ''' <summary>An item without a code, a code with an apostrophe and a line without its issued quantity still print.</summary>
    <Theory>
    <InlineData("StoreIssue")>
    <InlineData("StoreIssueDeliveryChellan")>
    Public Sub IssueOfItemsWithoutCodeOrQuantityPrints(page As String)
        Dim text As String = Pdf("Page=" & page & "&SicSlNo=H5-S2")
        Assert.Contains("ARNICA DROPS", text)
        Assert.Contains("DETTOL SOAP", text)
    End Sub

    ''' <summary>With Balance=Y the requisition issue prints the lines still owed (Issued 'N') and their balance only.</summary>
    <Fact>
    Public Sub StoreIssueWithBalancePrintsOnlyTheItemStillOwed()
        Dim text As String = Pdf("Page=StoreIssue&SicSlNo=H5-S1&Balance=Y")
        Assert.Contains("1 H5AMX AMOXICILLIN 250 Pack 2 0.00 10.00 Total 0 0.00", text)
        Assert.DoesNotContain("PARACETAMOL", text)
        Assert.DoesNotContain("COTTON", text)
    End Sub

    ''' <summary>
    ''' The unit code of an issue line: N numbers, S packs, B boxes. The direct slip leaves another code
    ''' blank, the requisition slip prints it as Box.
    ''' </summary>
    <Theory>
    <InlineData("DirectStoreIssue", "S", "COTTON ROLL Zenlab 4 Pack: 4.00")>
    <InlineData("DirectStoreIssue", "B", "COTTON ROLL Zenlab 4 Box 4.00")>
    <InlineData("DirectStoreIssue", "X", "COTTON ROLL Zenlab 4 4.00")>
    <InlineData("StoreIssue", "S", "COTTON ROLL No. 5 Pack 5.00")>
    <InlineData("StoreIssue", "X", "COTTON ROLL No. 5 Box 5.00")>
    Public Sub UnitCodeIsPrintedAsItsName(page As String, code As String, expected As String)
        SeedIssues()
        TestDb.Exec("UPDATE storeissuedetail SET SIC_UOMTYPE = @p0 WHERE SIC_SLNO IN ('H5-S1', 'H5-D1') AND IT_CODE = 'H5-IT3'", code)
        Dim text As String = New PrintClient().GetPdfText("Page=" & page & "&SicSlNo=" & If(page = "StoreIssue", "H5-S1", "H5-D1"))
        Assert.Contains(expected, text)
    End Sub

    ''' <summary>The batch (and on the requisition slip the expiry) print only when the item's category keeps batches.</summary>
    <Theory>
    <InlineData("StoreIssue", "N", False)>
    <InlineData("StoreIssue", Nothing, False)>
    <InlineData("DirectStoreIssue", Nothing, False)>
    Public Sub BatchIsShownOnlyWhenTheCategoryKeepsBatches(page As String, flag As String, shown As Boolean)
        SeedIssues()
        TestDb.Exec("UPDATE medcategory SET MCC_BATCHRQD = @p0 WHERE MC_CODE = 'H5-TAB'", flag)
        Dim text As String = New PrintClient().GetPdfText("Page=" & page & "&SicSlNo=" & If(page = "StoreIssue", "H5-S1", "H5-D1"))
        Assert.Contains("PARACETAMOL 500", text)
        Assert.Equal(shown, text.Contains("B100"))
        If page = "StoreIssue" Then Assert.Equal(shown, text.Contains("30/06/2027"))
    End Sub
End Class
