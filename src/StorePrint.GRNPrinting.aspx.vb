' Builds the printable goods-received note for one purchase serial number as HTML and places it in
' PrintAreaDiv. It reads an HTML template from disk and fills its bracketed placeholders in a
' fixed order: hospital details, store name, header fields from the saved master row, and supplier
' details. One table row is built per saved detail row, and the totals, the amount in words, the
' user and the GST header and summary come last. Every value is rounded to the hospital's
' configured number of decimals. If any step throws, the error is logged and the user sees a
' print-failure message.
#Region "References"

Imports System.Data
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.EntityObjects
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Drawing.Image
Imports System.Drawing.Imaging

#End Region

Partial Class Store_StorePrint
    Inherits System.Web.UI.Page

#Region "GrnPrint"

    ''' <summary>
    ''' PucSlno keys both the master and the detail queries, and the batch-wise other-charges lookup
    ''' for each line. Nothing is returned; the only output is PrintAreaDiv.InnerHtml.
    ''' </summary>
    Public Sub GRNPrinting(ByVal PucSlno As String)
        Dim OtherCharges, TaxAmount As Double
        Dim dtSupp, dtStore As DataTable
        Dim objGenFunc As New GenFunction()
        Dim StoreCounter As Double
        Dim objStore As New PharmacyStoreBLL
        dtSupp = New DataTable
        Dim Html1 As New System.Text.StringBuilder

        OtherCharges = 0
        StoreCounter = 0
        TaxAmount = 0
        Dim netamt As Double = 0
        Dim i As Integer = 0
        Dim totalnetamount As Double

        Dim lblnSuccess As Boolean
        Dim dtGrndetail As DataTable
        Dim lstrFilepath As String
        Dim strAppPath As String
        Dim lblnFlag As Boolean

        Dim dtInventorSetting As DataTable
        Try
            Dim lstrPrintingContents As String = ""
            Dim lstrDrugClass As String = ""
            Dim lblnIGSTBill As String = "" 'N will be having BillTypeWise CGST mean IGSTBILL = N
            Dim lblnGSTFlageDataBase As Boolean = False
            ' Default number of decimal places for every FormatNumber call below. It is replaced
            ' only when the inventory setting holds a positive value.
            Dim lintPoint As Integer = 2
            Dim dtGetGRNBasedParameters As New DataTable
            Dim lstrGSTTRHEad As String = ""
            Dim lstrGSTTAX As String = ""
            Dim ldblIGSTAmount As Double = 0
            Dim ldblCgstamount As Double = 0
            Dim ldblSgstAmount As Double = 0

            Dim lstrGrnNo As String
            Dim dtGrnMaster As DataTable
            Dim dtGrnDetail1 As DataTable
            ' The GST columns and summary are printed only when the store counter's MHC_GST column
            ' holds "Y" after trimming. Any other value, or a null, leaves the flag False and
            ' drops both GST placeholders.
            dtGetGRNBasedParameters = New PharmacyStoreBLL().GetGRNbasedParameters(Trim(HttpContext.Current.Session("StoreCounter")))
            If Not IsDBNull(dtGetGRNBasedParameters.Rows(0)("MHC_GST")) Then
                If Trim(dtGetGRNBasedParameters.Rows(0)("MHC_GST")) = "Y" Then
                    lblnGSTFlageDataBase = True
                End If
            End If

            ' With HON_DECIMAL = 3, a quantity of 12.5 prints as "12.500". With 0 or null the
            ' default of 2 gives "12.50".
            dtInventorSetting = New PharmacyStoreBLL().GetInventorySettingsForHospital()
            If Not IsDBNull(dtInventorSetting.Rows(0)("HON_DECIMAL")) Then
                If Val(dtInventorSetting.Rows(0)("HON_DECIMAL")) > 0 Then
                    lintPoint = dtInventorSetting.Rows(0)("HON_DECIMAL")
                End If
            End If

            ' The template lives at PharmacyStore/html/GRNPrint.html under the application root. A
            ' missing file throws here and ends in the catch block.
            lstrFilepath = Server.MapPath("~") + "/PharmacyStore/html/"

            Dim ReadGrn As New System.IO.FileInfo(lstrFilepath + "GRNPrint.html")
            Dim objReadGrn As System.IO.StreamReader = ReadGrn.OpenText()
            ' The template is HTML-decoded once on load. Values inserted later are encoded one at
            ' a time, so user data is not decoded again.
            lstrPrintingContents = Server.HtmlDecode(objReadGrn.ReadToEnd())

            objReadGrn.Close()

            ' Hospital details are added before any other placeholder is replaced. The call
            ' receives the same contents string that every later Replace works on.
            lblnSuccess = HospitalInformationIncReport(lstrPrintingContents, "P")

            dtStore = New DataTable
            Dim lstrstore As String = ""
            ' The store is looked up by the session's hospital code and store counter, and its
            ' description is printed in proper case.
            dtStore = New PharmacyStoreBLL().GetStore(Session("HoCode"), Session("StoreCounter"), "", "")
            If Not IsDBNull(dtStore.Rows(0)("PSC_DESC")) Then
                lstrstore = StrConv((dtStore.Rows(0)("PSC_DESC")), VbStrConv.ProperCase)
            End If
            lstrPrintingContents = lstrPrintingContents.Replace("[StoreName]", Server.HtmlEncode(lstrstore))

            dtGrnMaster = New DataTable
            ' A single master row supplies the header fields, the tax type and the GST totals.
            ' Every column is null-checked, and a null one leaves its placeholder unreplaced in
            ' the output.
            dtGrnMaster = New PharmacyStoreBLL().GetSavedGRNmasterInfo(PucSlno)
            If Not IsNothing(dtGrnMaster) And dtGrnMaster.Rows.Count > 0 Then
                If Not IsDBNull(dtGrnMaster.Rows(0)("PDC_IGSTBILL")) Then
                    ' PDC_IGSTBILL decides the GST columns for the whole note: "N" adds CGST and
                    ' SGST header cells, and any other non-null value adds one IGST cell. When it
                    ' is null, lblnIGSTBill stays empty, so no GST header or line cells are
                    ' written.
                    If Trim(dtGrnMaster.Rows(0)("PDC_IGSTBILL")) = "N" Then
                        lblnIGSTBill = "CGST"
                        lstrGSTTRHEad = lstrGSTTRHEad + "<th style='line-height: 18px;'>CGST</th><th style='line-height: 18px;'>SGST</th>"
                    Else
                        lblnIGSTBill = "IGST"
                        lstrGSTTRHEad = lstrGSTTRHEad + "<th style='line-height: 18px;'>IGST</th>"
                    End If
                End If
                ' These three master totals are used only for the GST summary row near the end. A
                ' null counts as 0.
                If Not IsDBNull(dtGrnMaster.Rows(0)("PUN_SGSTAMT")) Then
                    ldblSgstAmount = Val(dtGrnMaster.Rows(0)("PUN_SGSTAMT"))
                End If

                If Not IsDBNull(dtGrnMaster.Rows(0)("PUN_CGSTAMT")) Then
                    ldblCgstamount = Val(dtGrnMaster.Rows(0)("PUN_CGSTAMT"))
                End If

                If Not IsDBNull(dtGrnMaster.Rows(0)("PUN_IGSTAMT")) Then
                    ldblIGSTAmount = Val(dtGrnMaster.Rows(0)("PUN_IGSTAMT"))
                End If
                If Not IsDBNull(dtGrnMaster.Rows(0)("SU_CODE")) Then
                    ' Supplier details are fetched only when the master row has SU_CODE. Without
                    ' it, the client placeholders stay in the template.
                    dtSupp = objStore.GetSupplier(Session("StoreCounter"), dtGrnMaster.Rows(0)("SU_CODE"), "T")
                    If Not IsDBNull(dtSupp.Rows(0)("SUC_NAME")) Then
                        ' The ampersand is padded before encoding, so "A&B" prints as "A & B".
                        ' Each value is HTML-encoded before it goes into the template.
                        lstrPrintingContents = lstrPrintingContents.Replace("[CLIENTNAME]", If(IsDBNull(dtSupp.Rows(0)("SUC_NAME")), " ", Server.HtmlEncode(dtSupp.Rows(0)("SUC_NAME").ToString().Replace("&", " & "))))
                        lstrPrintingContents = lstrPrintingContents.Replace("[CLIENTADDRESS1]", If(IsDBNull(dtSupp.Rows(0)("SUC_ADD1")), " ", Server.HtmlEncode(dtSupp.Rows(0)("SUC_ADD1").ToString().Replace("&", " & "))))
                        lstrPrintingContents = lstrPrintingContents.Replace("[CLIENTADDRESS2]", If(IsDBNull(dtSupp.Rows(0)("SUC_ADD2")), " ", ", " + Server.HtmlEncode(dtSupp.Rows(0)("SUC_ADD2").ToString().Replace("&", " & "))))
                        lstrPrintingContents = lstrPrintingContents.Replace("[CLIENTADDRESS3]", If(IsDBNull(dtSupp.Rows(0)("SUC_ADD3")), " ", ", " + Server.HtmlEncode(dtSupp.Rows(0)("SUC_ADD3").ToString().Replace("&", " & "))))
                        lstrPrintingContents = lstrPrintingContents.Replace("[CLIENTADDRESS4]", If(IsDBNull(dtSupp.Rows(0)("SUC_ADD4")), " ", ", " + Server.HtmlEncode(dtSupp.Rows(0)("SUC_ADD4").ToString().Replace("&", " & "))))

                    Else
                        ' A null supplier name blanks all five client placeholders, even if the
                        ' address columns hold values.
                        lstrPrintingContents = lstrPrintingContents.Replace("[CLIENTNAME]", " ")
                        lstrPrintingContents = lstrPrintingContents.Replace("[CLIENTADDRESS1]", " ")
                        lstrPrintingContents = lstrPrintingContents.Replace("[CLIENTADDRESS2]", " ")
                        lstrPrintingContents = lstrPrintingContents.Replace("[CLIENTADDRESS3]", " ")
                        lstrPrintingContents = lstrPrintingContents.Replace("[CLIENTADDRESS4]", " ")

                    End If

                End If

                ' Dates are formatted with the "dd/MM/yyyy" pattern through
                ' GenFunction.GetDateString before they are inserted.
                If Not IsDBNull(dtGrnMaster.Rows(0)("PUD_RECDATE")) Then
                    lstrPrintingContents = lstrPrintingContents.Replace("[RecDate]", StrConv(New GenFunction().GetDateString(dtGrnMaster.Rows(0)("PUD_RECDATE"), "dd/MM/yyyy"), VbStrConv.ProperCase))
                End If
                If Not IsDBNull(dtGrnMaster.Rows(0)("PUC_BILLNO")) Then
                    lstrPrintingContents = lstrPrintingContents.Replace("[BillNo]", Server.HtmlEncode(StrConv(dtGrnMaster.Rows(0)("PUC_BILLNO"), VbStrConv.ProperCase)))
                End If
                If Not IsDBNull(dtGrnMaster.Rows(0)("PUD_BILLDATE")) Then
                    lstrPrintingContents = lstrPrintingContents.Replace("[BillDate]", StrConv(New GenFunction().GetDateString(dtGrnMaster.Rows(0)("PUD_BILLDATE"), "dd/MM/yyyy"), VbStrConv.ProperCase))
                End If
                If Not IsDBNull(dtGrnMaster.Rows(0)("PU_NO")) Then
                    lstrPrintingContents = lstrPrintingContents.Replace("[GrnNo]", Server.HtmlEncode(StrConv(dtGrnMaster.Rows(0)("PU_NO"), VbStrConv.ProperCase)))
                End If
                If Not IsDBNull(dtGrnMaster.Rows(0)("PUD_DATE")) Then
                    lstrPrintingContents = lstrPrintingContents.Replace("[Date]", StrConv(New GenFunction().GetDateString(dtGrnMaster.Rows(0)("PUD_DATE"), "dd/MM/yyyy"), VbStrConv.ProperCase))

                End If
                ' PUC_TYPE "C" prints Cash. Any other non-null value prints Credit.
                If Not IsDBNull(dtGrnMaster.Rows(0)("PUC_TYPE")) Then
                    If dtGrnMaster.Rows(0)("PUC_TYPE") = "C" Then
                        lstrPrintingContents = lstrPrintingContents.Replace("[Type]", StrConv("Cash", VbStrConv.ProperCase))
                    Else
                        lstrPrintingContents = lstrPrintingContents.Replace("[Type]", StrConv("Credit", VbStrConv.ProperCase))
                    End If
                End If
            End If

            dtGrnDetail1 = New DataTable
            ' The detail rows drive the item table. If the result is empty, [tbodyDetails] is
            ' replaced with an empty string.
            dtGrnDetail1 = New PharmacyStoreBLL().GetSavedGRNdetailInfo(Trim(PucSlno))
            lstrGrnNo = ""
            If Not IsNothing(dtGrnDetail1) And dtGrnDetail1.Rows.Count > 0 Then
                ' i numbers the rows from 1, and all row cells are added to Html1, which replaces
                ' [tbodyDetails] after the loop.
                For intGrnDetailRowCount As Integer = 0 To dtGrnDetail1.Rows.Count - 1
                    ' The document-reference header is read from the first detail row on every
                    ' pass. Once its placeholders are replaced, later passes find nothing left to
                    ' replace.
                    If Not IsDBNull(dtGrnDetail1.Rows(0)("PDC_TYPE")) Then
                        Select Case Trim(dtGrnDetail1.Rows(0)("PDC_TYPE"))
                            ' Type "G" prints the GR number and document date, such as
                            ' "GR12-05/03/2023", in [TempGrnNo] and blanks [PONo].
                            Case "G"
                                If Not IsDBNull(dtGrnDetail1.Rows(0)("GR_NO")) Then
                                    lstrGrnNo = Trim(dtGrnDetail1.Rows(0)("GR_NO"))
                                End If
                                If Not IsDBNull(dtGrnDetail1.Rows(0)("PDD_DOCDT")) Then
                                    lstrGrnNo = lstrGrnNo & "-" & objGenFunc.GetDateString(dtGrnDetail1.Rows(0)("PDD_DOCDT"), "dd/MM/yyyy")
                                End If
                                lstrPrintingContents = lstrPrintingContents.Replace("[TempGrnNo]", Server.HtmlEncode(lstrGrnNo))
                                lstrPrintingContents = lstrPrintingContents.Replace("[PONo]", "")
                            ' Type "P" does the reverse: the PO number and date go into [PONo],
                            ' and [TempGrnNo] is blanked.
                            Case "P"
                                If Not IsDBNull(dtGrnDetail1.Rows(0)("PO_NO")) Then
                                    lstrGrnNo = Trim(dtGrnDetail1.Rows(0)("PO_NO"))
                                End If
                                If Not IsDBNull(dtGrnDetail1.Rows(0)("PDD_DOCDT")) Then
                                    lstrGrnNo = lstrGrnNo & "-" & objGenFunc.GetDateString(dtGrnDetail1.Rows(0)("PDD_DOCDT"), "dd/MM/yyyy")
                                End If
                                lstrPrintingContents = lstrPrintingContents.Replace("[PONo]", Server.HtmlEncode(lstrGrnNo))
                                lstrPrintingContents = lstrPrintingContents.Replace("[TempGrnNo]", "")

                            ' Type "D" blanks both reference placeholders. Any other type, or a
                            ' null one, leaves both in place.
                            Case "D"
                                lstrPrintingContents = lstrPrintingContents.Replace("[PONo]", "")
                                lstrPrintingContents = lstrPrintingContents.Replace("[TempGrnNo]", "")

                        End Select


                    End If
                    ' Each row opens with its serial number. The columns follow in order: item,
                    ' quantity, free quantity, batch, expiry, discount percent, optional GST
                    ' cells, tax, cess, rate, MRP and line amount.
                    i = i + 1
                    Html1.AppendLine("<tr>")
                    Html1.AppendLine("<td>" & i & "</td>")
                    Html1.AppendLine("<td style='text-align:left !important'>")
                    If Not IsDBNull(dtGrnDetail1.Rows(intGrnDetailRowCount)("ITC_DESC")) Then
                        Html1.AppendLine(Server.HtmlEncode(StrConv(dtGrnDetail1.Rows(intGrnDetailRowCount)("ITC_DESC").ToString().Replace("&", " & "), VbStrConv.ProperCase)))
                    End If
                    Html1.AppendLine("</td><td>")
                    If Not IsDBNull(dtGrnDetail1.Rows(intGrnDetailRowCount)("PDN_QTY")) Then
                        ' FormatNumber is given lintPoint decimals, a leading zero, a minus sign
                        ' for negatives and no digit grouping. With 2 decimals, 1234.5 prints
                        ' "1234.50".
                        Html1.AppendLine(StrConv(FormatNumber(dtGrnDetail1.Rows(intGrnDetailRowCount)("PDN_QTY"), lintPoint, TriState.True, TriState.False, TriState.False), VbStrConv.ProperCase))

                    End If
                    Html1.AppendLine("</td><td>")
                    If Not IsDBNull(dtGrnDetail1.Rows(intGrnDetailRowCount)("PDN_FREE")) Then
                        Html1.AppendLine(StrConv(FormatNumber(dtGrnDetail1.Rows(intGrnDetailRowCount)("PDN_FREE"), lintPoint, TriState.True, TriState.False, TriState.False), VbStrConv.ProperCase))

                    End If
                    Html1.AppendLine("</td><td style='text-align:left;padding-left:15px;'>")
                    If Not IsDBNull(dtGrnDetail1.Rows(intGrnDetailRowCount)("ITC_BATCHNO")) Then
                        Html1.AppendLine(Server.HtmlEncode(StrConv(dtGrnDetail1.Rows(intGrnDetailRowCount)("ITC_BATCHNO"), VbStrConv.ProperCase)))
                    End If
                    Html1.AppendLine("</td><td style='text-align:left;padding-left:15px;'>")
                    If Not IsDBNull(dtGrnDetail1.Rows(intGrnDetailRowCount)("ITD_EXPDATE")) Then
                        Html1.AppendLine(objGenFunc.GetDateString(dtGrnDetail1.Rows(intGrnDetailRowCount)("ITD_EXPDATE"), "dd/MM/yyyy"))
                    End If
                    Html1.AppendLine("</td><td>")
                    If Not IsDBNull(dtGrnDetail1.Rows(intGrnDetailRowCount)("pdn_disper")) Then
                        Html1.AppendLine(StrConv(FormatNumber(dtGrnDetail1.Rows(intGrnDetailRowCount)("pdn_disper"), lintPoint, TriState.True, TriState.False, TriState.False), VbStrConv.ProperCase))

                    End If
                    Html1.AppendLine("</td><td>")


                    'IGSTBILL : N then CustomsBill means   CGST and SGST Of IndividualPurchaseBills
                    If lblnGSTFlageDataBase = True Then
                        ' Both amounts are reset for every row, so a null column prints 0 instead
                        ' of the previous row's value.
                        Dim dcgstamt As Double = 0
                        Dim dsgstamt As Double = 0
                        ' The cells written here must match the header cells built from the master
                        ' row: one for IGST and two for CGST. When the bill type is empty, no cell
                        ' is written here.
                        If lblnIGSTBill = "IGST" Then
                            If Not IsDBNull(dtGrnDetail1.Rows(intGrnDetailRowCount)("PDN_IGSTAMT")) Then
                                ' For an IGST bill the single tax column reuses dcgstamt.
                                dcgstamt = Val(dtGrnDetail1.Rows(intGrnDetailRowCount)("PDN_IGSTAMT"))
                            End If
                            Html1.AppendLine(FormatNumber(dcgstamt, lintPoint, TriState.True, TriState.False, TriState.False))
                            Html1.AppendLine("</td><td>")
                        ElseIf (lblnIGSTBill = "CGST") Then
                            If Not IsDBNull(dtGrnDetail1.Rows(intGrnDetailRowCount)("PDN_CGSTAMT")) Then
                                ' CGST goes into dcgstamt and SGST into dsgstamt, so CGST prints
                                ' first. This matches the CGST-then-SGST header order.
                                dcgstamt = Val(dtGrnDetail1.Rows(intGrnDetailRowCount)("PDN_CGSTAMT"))
                            End If
                            If Not IsDBNull(dtGrnDetail1.Rows(intGrnDetailRowCount)("PDN_SGSTAMT")) Then
                                dsgstamt = Val(dtGrnDetail1.Rows(intGrnDetailRowCount)("PDN_SGSTAMT"))
                            End If
                            Html1.AppendLine(FormatNumber(dcgstamt, lintPoint, TriState.True, TriState.False, TriState.False))
                            Html1.AppendLine("</td><td>")
                            Html1.AppendLine(FormatNumber(dsgstamt, lintPoint, TriState.True, TriState.False, TriState.False))
                            Html1.AppendLine("</td><td>")
                        End If
                    End If



                    ' The tax cell is always opened by the previous cell's closing, so a null tax
                    ' still prints an empty cell. The same holds for the cess, rate and MRP cells.
                    If Not IsDBNull(dtGrnDetail1.Rows(intGrnDetailRowCount)("PDN_TAXAMT")) Then
                        Html1.AppendLine(StrConv(FormatNumber(dtGrnDetail1.Rows(intGrnDetailRowCount)("PDN_TAXAMT"), lintPoint, TriState.True, TriState.False, TriState.False), VbStrConv.ProperCase))

                    End If
                    Html1.AppendLine("</td><td>")
                    If Not IsDBNull(dtGrnDetail1.Rows(intGrnDetailRowCount)("pun_cess")) Then
                        Html1.AppendLine(StrConv(FormatNumber(dtGrnDetail1.Rows(intGrnDetailRowCount)("pun_cess"), lintPoint, TriState.True, TriState.False, TriState.False), VbStrConv.ProperCase))

                    End If
                    Html1.AppendLine("</td><td>")
                    If Not IsDBNull(dtGrnDetail1.Rows(intGrnDetailRowCount)("PDN_RATE")) Then
                        Html1.AppendLine(StrConv(FormatNumber(dtGrnDetail1.Rows(intGrnDetailRowCount)("PDN_RATE"), lintPoint, TriState.True, TriState.False, TriState.False), VbStrConv.ProperCase))

                    End If
                    Html1.AppendLine("</td><td>")
                    If Not IsDBNull(dtGrnDetail1.Rows(intGrnDetailRowCount)("ITN_MRP")) Then
                        Html1.AppendLine(StrConv(FormatNumber(dtGrnDetail1.Rows(intGrnDetailRowCount)("ITN_MRP"), lintPoint, TriState.True, TriState.False, TriState.False), VbStrConv.ProperCase))

                    End If
                    Html1.AppendLine("</td><td>")
                    ' The line amount is computed only when MRP is present. Otherwise the last
                    ' cell is left empty.
                    If Not IsDBNull(dtGrnDetail1.Rows(intGrnDetailRowCount)("ITN_MRP")) Then
                        Dim drTotalAmount As Double = 0
                        Dim dblAmount As Double = 0
                        Dim dtOCharge As New DataTable
                        ' Other charges are fetched for each line by purchase serial, item serial,
                        ' item code and detail type, and their PUN_AMOUNT values are summed. No
                        ' rows gives 0.
                        dtOCharge = New PharmacyStoreBLL().GetBatchWiseOtherCharges(PucSlno, dtGrnDetail1.Rows(intGrnDetailRowCount)("ITC_SLNO"), _
                                                                      dtGrnDetail1.Rows(intGrnDetailRowCount)("IT_CODE"), dtGrnDetail1.Rows(intGrnDetailRowCount)("PDC_TYPE"))
                        If dtOCharge.Rows.Count > 0 Then
                            Dim intChargeRowCount As Integer = 0
                            For Each dr As DataRow In dtOCharge.Rows
                                drTotalAmount += Val(dr("PUN_AMOUNT"))
                            Next
                        End If
                        Dim dblDiscountAmount As Double = 0
                        If Not IsDBNull(dtGrnDetail1.Rows(intGrnDetailRowCount)("pdn_disamt")) Then
                            dblDiscountAmount = Val(dtGrnDetail1.Rows(intGrnDetailRowCount)("pdn_disamt"))
                        End If
                        ' Line amount = quantity × rate − discount amount + tax amount + other
                        ' charges. For example, 10 × 25 − 12.5 + 29.25 + 5 = 271.75. Quantity,
                        ' rate and tax are not null-checked here.
                        dblAmount = ((dtGrnDetail1.Rows(intGrnDetailRowCount)("PDN_QTY") * (dtGrnDetail1.Rows(intGrnDetailRowCount)("PDN_RATE"))) - dblDiscountAmount + dtGrnDetail1.Rows(intGrnDetailRowCount)("PDN_TAXAMT") + _
                                    drTotalAmount)
                        Html1.AppendLine(StrConv(FormatNumber(dblAmount, lintPoint, TriState.True, TriState.False, TriState.False), VbStrConv.ProperCase))
                    End If
                    Html1.AppendLine("</td>")

                    Html1.AppendLine("</tr>")
                Next
            End If

            ' The footer totals come straight from the master row, each formatted to lintPoint
            ' decimals.
            If Not IsDBNull(dtGrnMaster.Rows(0)("PUN_AMOUNT")) Then
                lstrPrintingContents = lstrPrintingContents.Replace("[GrossValue]", FormatNumber((dtGrnMaster.Rows(0)("PUN_AMOUNT")), lintPoint, TriState.True, TriState.False, TriState.False))
            Else
                ' A null gross value leaves its place blank. The same applies to each total below.
                lstrPrintingContents = lstrPrintingContents.Replace("[GrossValue]", "")
            End If


            If Not IsDBNull(dtGrnMaster.Rows(0)("PUN_TAX")) Then
                lstrPrintingContents = lstrPrintingContents.Replace("[TaxAmount]", FormatNumber((dtGrnMaster.Rows(0)("PUN_TAX")), lintPoint, TriState.True, TriState.False, TriState.False))

            Else
                lstrPrintingContents = lstrPrintingContents.Replace("[TaxAmount]", "")
            End If
            ' The Other Charges figure shown uses PUN_OTHRAMTEXCTCS, while the net amount below
            ' adds PUN_OTHRAMT. TCS is printed on its own line.
            If Not IsDBNull(dtGrnMaster.Rows(0)("PUN_OTHRAMTEXCTCS")) Then
                lstrPrintingContents = lstrPrintingContents.Replace("[OtherCharges]", FormatNumber((dtGrnMaster.Rows(0)("PUN_OTHRAMTEXCTCS")), lintPoint, TriState.True, TriState.False, TriState.False))
            Else
                lstrPrintingContents = lstrPrintingContents.Replace("[OtherCharges]", "")
            End If
            If Not IsDBNull(dtGrnMaster.Rows(0)("PUN_TCSCHARGE")) Then
                lstrPrintingContents = lstrPrintingContents.Replace("[TcsCharges]", FormatNumber((dtGrnMaster.Rows(0)("PUN_TCSCHARGE")), lintPoint, TriState.True, TriState.False, TriState.False))
            Else
                lstrPrintingContents = lstrPrintingContents.Replace("[TcsCharges]", "")
            End If
            If Not IsDBNull(dtGrnMaster.Rows(0)("PUN_CESS")) Then
                lstrPrintingContents = lstrPrintingContents.Replace("[CessAmount]", FormatNumber((dtGrnMaster.Rows(0)("PUN_CESS")), lintPoint, TriState.True, TriState.False, TriState.False))
            Else
                lstrPrintingContents = lstrPrintingContents.Replace("[CessAmount]", "")
            End If
            If Not IsDBNull(dtGrnMaster.Rows(0)("pun_cashdiscount")) Then
                lstrPrintingContents = lstrPrintingContents.Replace("[CashDiscount]", FormatNumber((dtGrnMaster.Rows(0)("pun_cashdiscount")), lintPoint, TriState.True, TriState.False, TriState.False))
            Else
                lstrPrintingContents = lstrPrintingContents.Replace("[CashDiscount]", "")
            End If
            Dim dblNetamount As Double = 0
            If Not IsDBNull(dtGrnMaster.Rows(0)("PUN_AMOUNT")) Then
                ' Net = gross + tax + cess + other amount, added as Decimal with a null counted as
                ' 0, rounded to 3 places and then stored as Double. For example, 1000 + 120 + 10 +
                ' 5.5 gives 1135.5. It is computed only when the gross value is present.
                dblNetamount = FormatNumber((Decimal.Add(Decimal.Add(Decimal.Add(If(IsDBNull(dtGrnMaster.Rows(0)("PUN_AMOUNT")), [Decimal].Zero, [Decimal].Parse(Trim(dtGrnMaster.Rows(0)("PUN_AMOUNT")))), If(IsDBNull(dtGrnMaster.Rows(0)("PUN_TAX")), [Decimal].Zero, [Decimal].Parse(Trim(dtGrnMaster.Rows(0)("PUN_TAX"))))), If(IsDBNull(dtGrnMaster.Rows(0)("PUN_CESS")), [Decimal].Zero, [Decimal].Parse(Trim(dtGrnMaster.Rows(0)("PUN_CESS"))))), If(IsDBNull(dtGrnMaster.Rows(0)("PUN_OTHRAMT")), [Decimal].Zero, [Decimal].Parse(Trim(dtGrnMaster.Rows(0)("PUN_OTHRAMT")))))), 3, TriState.True, TriState.False, TriState.False)
                lstrPrintingContents = lstrPrintingContents.Replace("[NetAmount]", FormatNumber((dblNetamount), lintPoint, TriState.True, TriState.False, TriState.False))
            Else
                lstrPrintingContents = lstrPrintingContents.Replace("[NetAmount]", "")

            End If
            ' The item rows are inserted only after the loop has finished, so the table body
            ' appears in the template in one piece.
            lstrPrintingContents = lstrPrintingContents.Replace("[tbodyDetails]", Html1.ToString)
            Dim RegType As String = New PharmacyStoreBLL().GetRegType()
            ' For registration type "U", the net amount is split at the decimal point and the
            ' whole and fractional parts are converted to words separately.
            If RegType = "U" Then
                ' 1135.5 gives "1135" and "5". A whole number such as 1135 has no fractional part,
                ' so "0" is passed instead.
                Dim lstrRupees() As String = dblNetamount.ToString().Split(".")

                lstrPrintingContents = lstrPrintingContents.Replace("[RupeeWords]", New PharmacyStoreBLL().NumberToWords(lstrRupees(0), If(lstrRupees.Length > 1, lstrRupees(1), "0"), RegType))
            Else
                ' Any other registration type uses the page's own NumberToWords on the whole
                ' Double. If the gross value was null, the net amount is 0.
                lstrPrintingContents = lstrPrintingContents.Replace("[RupeeWords]", NumberToWords(dblNetamount))
            End If
            ' The session user name is HTML-encoded, and a missing session value prints as an
            ' empty string.
            lstrPrintingContents = lstrPrintingContents.Replace("[User]", Server.HtmlEncode(Convert.ToString(Session("Username"))))

            If lblnGSTFlageDataBase = True Then
                ' The header cells built from PDC_IGSTBILL are inserted as they are. An empty
                ' string leaves the table header without GST columns.
                lstrPrintingContents = lstrPrintingContents.Replace("[GSTTRHEAD]", lstrGSTTRHEad)

                ' The summary row depends only on the master totals. IGST 50 with CGST 0 gives an
                ' IGST row. IGST 0 with CGST 45 gives a CGST/SGST row showing both totals. Any
                ' other mix, such as both zero, gives no row.
                If ldblIGSTAmount > 0 And ldblCgstamount = 0 Then
                    lstrGSTTAX = lstrGSTTAX + "<tr><td style='width:10%'></td><td style='width:56%'></td><td style='width:10%'>IGST :</td>"
                    lstrGSTTAX = lstrGSTTAX + "<td style='width:10%'><strong>" + FormatNumber(ldblIGSTAmount, lintPoint, TriState.True, TriState.False, TriState.False).ToString() + "</strong></td>"
                    lstrGSTTAX = lstrGSTTAX + "<td style='width:10%'></td>"
                    lstrGSTTAX = lstrGSTTAX + "<td style='width:10%'></td>"
                    lstrGSTTAX = lstrGSTTAX + "</tr>"
                ElseIf ldblIGSTAmount = 0 And ldblCgstamount > 0 Then
                    lstrGSTTAX = lstrGSTTAX + " <tr><td style='width:10%'></td><td style='width:56%'></td><td style='width:10%'>CGST :</td>"
                    lstrGSTTAX = lstrGSTTAX + "<td style='width:10%'><strong>" + FormatNumber(ldblCgstamount, lintPoint, TriState.True, TriState.False, TriState.False).ToString() + "</strong></td>"
                    lstrGSTTAX = lstrGSTTAX + "<td style='width:10%'>SGST :</td>"
                    lstrGSTTAX = lstrGSTTAX + "<td style='width:10%'><strong>" + FormatNumber(ldblSgstAmount, lintPoint, TriState.True, TriState.False, TriState.False).ToString() + "</strong></td>"
                    lstrGSTTAX = lstrGSTTAX + "</tr>"
                Else
                    lstrGSTTAX = ""
                End If
                lstrPrintingContents = lstrPrintingContents.Replace("[GSTTAX]", lstrGSTTAX)
            Else
                ' With GST printing off, both GST placeholders are removed, so no GST header or
                ' summary appears.
                lstrPrintingContents = lstrPrintingContents.Replace("[GSTTRHEAD]", "")
                lstrPrintingContents = lstrPrintingContents.Replace("[GSTTAX]", "")
            End If
            ' The output is assigned only after every step succeeds. Any exception leaves
            ' PrintAreaDiv unchanged, logs the error and shows it.
            PrintAreaDiv.InnerHtml = lstrPrintingContents
        Catch ex As Exception
            ' The log entry records the method name, the exception message and the request's raw
            ' URL, along with the exception itself. Then a client script shows a generic
            ' print-failure message.
            objGenFunc.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , " + "Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try

    End Sub

#End Region
End Class
