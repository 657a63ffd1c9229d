' Builds the printable HTML of one purchase order from a template file. PurchaseOrderPrint8 reads
' POPrintType8.html and takes the layouts of its [Item List] and [Item Tax] blocks through
' gf.GetPrintTable. It then loads the order's master row, its detail rows and the store-counter
' parameters through PharmacyStoreBLL. It writes the item table row by row while keeping gross,
' discount, tax and GST totals, and it builds a per-tax-code summary table from the same detail
' rows. Last, it replaces each bracketed placeholder in the template with order, approval, store
' and supplier values and returns the finished string.
Imports System.Data
Imports System.Data.SqlClient
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text
Imports Cylaza.Mediware.PdfGenerator
Imports System.Linq

Partial Class Store_StorePrint
    Inherits System.Web.UI.Page

#Region "purchase Order PrintFormat8"

    ''' <summary>
    ''' Returns the template with every handled placeholder filled for the order keyed by POrderSno.
    ''' When SupAddress is "Y", the supplier's stored address, contacts and tax ids are printed. Any
    ''' other value prints only the supplier name. The function result is assigned only at the end
    ''' of the Try block, so when any step throws, the error is logged and the caller receives
    ''' Nothing rather than a partial page.
    ''' </summary>
    Function PurchaseOrderPrint8(ByVal POrderSno As String, Optional ByVal RateType As String = "", Optional ByVal SupAddress As String = "") As String
        Dim dtPOMasterData As DataTable
        Dim dtPODetailData As DataTable
        Dim dtAddress As DataTable

        Dim gf As New GenFunction
        Dim PharmacyStoreBLL As New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL

        Dim sresult As New StringBuilder
        Dim sBillContent As New StringBuilder
        ' Running totals filled inside the detail loop. BillTotalVal sums pdn_value, TGrossVal
        ' sums quantity times rate, and Othamount holds the order-level other amount. Doubles
        ' start at 0, so an order with no detail rows prints zero totals.
        Dim BillTotalVal, Othamount, TGrossVal As Double
        Dim TDiscamt As Double
        ' Each GST total is added to only while its matching column, plain or combined, is being
        ' printed. If no CGST, SGST or IGST field is visible in the layout, that total stays 0 in
        ' the footer placeholders.
        Dim TCgstVal, TSgstVal, TIgstVal As Double
        Dim totalTaxAmount As Decimal = 0
        Dim SupplierPinCode, SupplierGstIn As String
        Dim DataVal_PONo, dataval_Quno, SupplierContPerson As String
        SupplierPinCode = ""
        ' SupplierContPerson starts as "", so [ContactPerson] prints blank unless the full-address
        ' supplier path sets it.
        SupplierContPerson = ""
        Dim printTableList As New PrintTableList
        Dim printTable As New PrintTable
        Dim printTable1 As New PrintTable

        Dim objHSettings As Cylaza.Mediware.CAS.Core.HospitalSettingsDto
        Dim objMHDalc As Cylaza.Mediware.CAS.Domain.MultiHospitalBLL
        Dim lstrCentralStore As Boolean
        Dim objCrit As Cylaza.Mediware.CAS.Core.Criteria
        Dim dtDeptTbl As DataTable
        Dim strfinalHTML As String
        Dim strStyleDescription As String


        Try
            Dim strReadHTML As String = ""
            Dim strFilepath As String
            ' The template is read from the PharmacyStore/html folder under the application root,
            ' so the file must be deployed with the site. If the file is absent, opening it throws
            ' and control goes to the Catch block.
            strFilepath = Server.MapPath("~") & "/PharmacyStore/html/"
            Dim fi As FileInfo = New FileInfo(strFilepath & "POPrintType8.html")

            Dim stream As StreamReader
            stream = fi.OpenText

            ' The whole template is HTML-decoded once, before any replacement. Entity-encoded
            ' markup in the file therefore becomes literal markup, and every placeholder below is
            ' matched against the decoded text.
            strReadHTML = Server.HtmlDecode(stream.ReadToEnd())
            stream.Close()
            ''--Get Hospital Information ----
            HospitalInformationIncReport(strReadHTML, "P")
            HospitalInformationIncReport(strReadHTML, "")

            Dim dtInvSettings As DataTable
            Dim iRateDecimal As Integer
            dtInvSettings = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetInventorySettingsForHospital()
            ' Only the first settings row is read. The rate decimal count drives every
            ' FormatNumber call below.
            iRateDecimal = dtInvSettings.Rows(0).Item("HON_DECIMAL") 'Desimal for Rate

            ' The master query returns the order header. Nearly every placeholder below reads its
            ' row 0, and the supplier, approval and tax-mode flags all come from that single row.
            dtPOMasterData = PharmacyStoreBLL.GetPurchaseOrderMasterData(POrderSno.Trim())
            Dim PrintCriteria As New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL
            Dim dtGrnBasedPara As DataTable
            ' Store-counter parameters are looked up by the trimmed StoreCounter session value.
            ' They later fill [DLNO1] to [DLNO4], [DEPARTMENT], the preparer, signature and indent
            ' placeholders.
            dtGrnBasedPara = PrintCriteria.GetGRNbasedParameters(Trim(HttpContext.Current.Session("StoreCounter")))
            If SupAddress = "Y" Then
                If (Not (IsDBNull(dtPOMasterData.Rows(0).Item("SUC_NAME")))) Then
                    dtAddress = PharmacyStoreBLL.GetSupplier(Session("StoreCounter"), dtPOMasterData.Rows(0).Item("SU_CODE"), "T")
                End If
            End If

            ' Othamount is read only when the header exists and the column is non-null. Val turns
            ' the stored value into a Double. The amount is later added to the tax-inclusive total
            ' and to the amount in words when the footer marker is present.
            If (dtPOMasterData.Rows.Count > 0) Then
                If Not (IsDBNull(dtPOMasterData.Rows(0).Item("PON_OTHRAMT"))) Then
                    Othamount = Val(dtPOMasterData.Rows(0).Item("PON_OTHRAMT"))
                End If
            End If


            ' An order prints as final once an approver's user name is stored on it. When
            ' Appr_Uscname is null, the heading reads (DRAFT).
            If (Not (IsDBNull(dtPOMasterData.Rows(0).Item("Appr_Uscname")))) Then
                strReadHTML = strReadHTML.Replace("[POHEAD]", "(FINAL)")
            Else
                strReadHTML = strReadHTML.Replace("[POHEAD]", "(DRAFT)")
            End If

            ' The detail rows drive both generated tables. The item loop, the running totals and
            ' the tax summary all read this same DataTable.
            dtPODetailData = PharmacyStoreBLL.GetPurchaseOrderDetailData(POrderSno, "E"c, True)


            '''''--------Get Print Field using Designation
            printTableList = gf.GetPrintTable(strReadHTML)
            ' The [Item List] layout supplies the table, row and cell styles and the ordered field
            ' list, with each field's visibility. The item table's header, rows and footer all
            ' walk these fields in the same order.
            printTable = printTableList.GetPrintTable("[Item List]")

            printTableList = gf.GetPrintTable(strReadHTML)
            ' The template is parsed again, this time for the [Item Tax] layout. When printTable1
            ' comes back Nothing, the tax summary table is not built and the [Item Tax] marker is
            ' left as it is.
            printTable1 = printTableList.GetPrintTable("[Item Tax]")


            ''Grid Header Load
            '''''''''''-----------Grid Start----------------------------------

            sresult.AppendLine("<table id='tblproList'  cellspacing='0' cellpadding='0' style='" & printTable.TableStyle & "'>")
            sresult.AppendLine("<thead>")

            sresult.AppendLine("      <tr style='" & printTable.HeaderRowStyle & "' >")

            ' IGstBillCount counts the master rows flagged POC_IGSTBILL='Y'. Header and footer use
            ' it to choose the tax columns: CGST and SGST columns appear only when it is 0, and
            ' IGST columns only when it is above 0. The item rows make the same choice from row
            ' 0's flag text, and the three must agree or the columns shift out of line.
            Dim IGstBillCount As Integer = dtPOMasterData.Select("POC_IGSTBILL='Y'").Count
            For Each printfield As PrintField In printTable.Fields

                If printfield.Visible Then
                    If printfield.Title.Contains("||") Then
                        Dim strHeader As String = ""
                        ' A title containing "||" is shown stacked. Splitting "Qty||Free" on '|'
                        ' gives "Qty", "" and "Free". Each piece, the empty middle one included,
                        ' is wrapped in its own span, which gives "<span>Qty</span> <span></span>
                        ' <span>Free</span> ".
                        Dim strHeaderSplit() As String = printfield.Title.Split("|"c)
                        For i As Integer = 0 To strHeaderSplit.Length - 1
                            If strHeader <> "" Then
                                strHeader = strHeader & "<span>" & strHeaderSplit(i).ToString & "</span> "
                            Else
                                strHeader = "<span>" & strHeaderSplit(i).ToString & "</span> "
                            End If
                        Next
                        ' Combined tax headers follow the same IGST rule as the single ones, so a
                        ' "CGST||CGST%" field gets no header cell at all on an IGST bill. Any
                        ' other combined title is always written.
                        Select Case printfield.Id
                            Case "CGST||CGST%"
                                If IGstBillCount = 0 Then
                                    sresult.AppendLine(" <th style='" & printfield.HeaderStyle & printTable.HeaderDefaultCellStyle & "'><p>" & strHeader & "</p></th>")
                                End If

                            Case "SGST||SGST%"
                                If IGstBillCount = 0 Then
                                    sresult.AppendLine(" <th style='" & printfield.HeaderStyle & printTable.HeaderDefaultCellStyle & "'><p>" & strHeader & "</p></th>")
                                End If

                            Case "IGST||IGST%"
                                If IGstBillCount > 0 Then
                                    sresult.AppendLine(" <th style='" & printfield.HeaderStyle & printTable.HeaderDefaultCellStyle & "'><p>" & strHeader & "</p></th>")
                                End If

                            Case "Qty||Free"
                                sresult.AppendLine("<td style='" & printfield.HeaderStyle & printTable.HeaderDefaultCellStyle & "' ><p>" & strHeader & "</p></td>")
                            Case Else
                                sresult.AppendLine(" <th style='" & printfield.HeaderStyle & printTable.HeaderDefaultCellStyle & "'><p>" & strHeader & "</p></th>")
                        End Select

                    Else
                        ' For single-title fields, the six GST ids are filtered by IGstBillCount
                        ' as described above. Every other visible field gets a header cell that
                        ' shows its Title unchanged.
                        Select Case printfield.Id
                            Case "CGST"
                                If IGstBillCount = 0 Then
                                    sresult.AppendLine("        <th style='" & printfield.HeaderStyle + printTable.HeaderDefaultCellStyle & "'>" & printfield.Title & "</th>")
                                End If
                            Case "CGST%"
                                If IGstBillCount = 0 Then
                                    sresult.AppendLine("        <th style='" & printfield.HeaderStyle + printTable.HeaderDefaultCellStyle & "'>" & printfield.Title & "</th>")
                                End If
                            Case "IGST"
                                If IGstBillCount > 0 Then
                                    sresult.AppendLine("        <th style='" & printfield.HeaderStyle + printTable.HeaderDefaultCellStyle & "'>" & printfield.Title & "</th>")
                                End If
                            Case "SGST%"
                                If IGstBillCount = 0 Then
                                    sresult.AppendLine("        <th style='" & printfield.HeaderStyle + printTable.HeaderDefaultCellStyle & "'>" & printfield.Title & "</th>")
                                End If
                            Case "SGST"
                                If IGstBillCount = 0 Then
                                    sresult.AppendLine("        <th style='" & printfield.HeaderStyle + printTable.HeaderDefaultCellStyle & "'>" & printfield.Title & "</th>")
                                End If
                            Case "IGST%"
                                If IGstBillCount > 0 Then
                                    sresult.AppendLine("        <th style='" & printfield.HeaderStyle + printTable.HeaderDefaultCellStyle & "'>" & printfield.Title & "</th>")
                                End If
                            Case Else
                                sresult.AppendLine("        <th style='" & printfield.HeaderStyle + printTable.HeaderDefaultCellStyle & "'>" & printfield.Title & "</th>")
                        End Select

                    End If

                End If
            Next


            sresult.AppendLine("      </tr>")
            sresult.AppendLine("     </thead>")

            sresult.AppendLine("     <tbody>")

            Dim iSerialNo As Integer = 0
            Dim iModalPrintCount As Integer
            iModalPrintCount = (From x In printTable.Fields Where x.Visible = True).Count
            Dim iCellCount As Integer = 0
            Dim sSupQuNo As String = ""
            Dim sSupQuDate As String = ""
            ' Supplier quotation numbers and dates are gathered across all detail rows and joined
            ' with commas after Distinct, so rows quoting "Q1", "Q1" and "Q2" print "Q1,Q2".
            ' Field(Of String) gives Nothing for a null cell, and String.Join writes Nothing as an
            ' empty piece.
            If dtPODetailData.Rows.Count > 0 Then
                sSupQuNo = String.Join(",", dtPODetailData.Rows.OfType(Of DataRow)().[Select](Function(k) k.Field(Of [String])("PD_SUPQUNO")).Distinct().ToArray())
                sSupQuDate = String.Join(",", dtPODetailData.Rows.OfType(Of DataRow)().[Select](Function(k) k.Field(Of [String])("PD_SUPQUDATE")).Distinct().ToArray())


            End If
            ' TaxCode keeps one entry per detail row, in row order, and stores a null Tx_Code as
            ' "". The tax summary later takes its distinct values, and its ISNULL(Tx_Code, '')
            ' filters match that "" to the null rows.
            Dim TaxCode As New List(Of String)
            ' One pass per detail row writes that row's cells and updates the running totals. With
            ' no detail rows, the tbody stays empty and every total remains 0.
            For index = 0 To dtPODetailData.Rows.Count - 1
                Dim TaxCd As String
                TaxCd = If(IsDBNull(dtPODetailData.Rows(index).Item("Tx_Code")), "", dtPODetailData.Rows(index).Item("Tx_Code"))

                TaxCode.Add(TaxCd)

                Dim pdnQty, price, pdnRate As Double
                pdnQty = 0
                price = 0
                pdnRate = 0

                ' A null quantity or rate becomes 0, so such a row adds nothing to TGrossVal and
                ' prints 0 under Amount.
                pdnQty = If(IsDBNull(dtPODetailData.Rows(index).Item("pdn_qty")), 0, dtPODetailData.Rows(index).Item("pdn_qty"))
                pdnRate = If(IsDBNull(dtPODetailData.Rows(index).Item("pdn_rate")), 0, dtPODetailData.Rows(index).Item("pdn_rate"))

                ' BillTotalVal sums the stored pdn_value, not quantity times rate. It feeds the
                ' TaxIncAmt footer cell, [Taxincamt] and the amount in words.
                If (Not (IsDBNull(dtPODetailData.Rows(index).Item("pdn_value")))) Then
                    BillTotalVal = BillTotalVal + Val(dtPODetailData.Rows(index).Item("pdn_value"))
                End If

                ' Gross is recomputed from quantity and rate. For example, rows of 10 at 5.50 and
                ' 2 at 100 give TGrossVal = 55 + 200 = 255.
                TGrossVal = TGrossVal + (pdnQty * pdnRate)

                ' The discount and tax totals skip null cells. Val reads each stored value as a
                ' number before it is added.
                If (Not (IsDBNull(dtPODetailData.Rows(index).Item("pdn_disamt")))) Then
                    TDiscamt = TDiscamt + Val(dtPODetailData.Rows(index).Item("pdn_disamt"))
                End If

                If (Not (IsDBNull(dtPODetailData.Rows(index).Item("taxAmount")))) Then
                    totalTaxAmount = totalTaxAmount + Val(dtPODetailData.Rows(index).Item("taxAmount"))
                End If

                ' Each data row takes the layout's ItemRowStyle. Its cells follow the layout's
                ' field order, so reordering the fields in the template reorders these columns.
                sresult.AppendLine("      <tr  style='" & printTable.ItemRowStyle & "'>")
                ' iCellCount counts the cells written for this row, except Sl#, which never adds to it.
                ' The Remarks row below uses it as a colspan beside one blank leading cell, so
                ' both rows stay the same width. For example, visible Sl#, Description, Qty and
                ' Amount give iCellCount = 3, and the Remarks row is 1 cell plus colspan 3, which makes 4.
                iCellCount = 0
                For Each printfield1 As PrintField In printTable.Fields
                    If printfield1.Visible Then
                        Select Case printfield1.Id
                            Case "Sl#"
                                ' The serial number is the row position plus 1. It does not add to
                                ' iCellCount, because the Remarks row writes its own blank cell in its
                                ' place.
                                sresult.AppendLine("<td style='" + printfield1.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & index + 1 & "</td>")
                            Case "Description"
                                strStyleDescription = printfield1.ItemStyle + printTable.ItemDefaultCellStyle
                                ' Spaces are put around '&' before proper-casing so the word after
                                ' it is capitalised as its own word ("A&b" becomes "A & B").
                                ' HtmlEncode then turns the '&' into "&amp;".
                                sresult.AppendLine("<td style='" + printfield1.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & HttpUtility.HtmlEncode(StrConv(dtPODetailData.Rows(index).Item("ITC_DESC").ToString.Replace("&", " & "), VbStrConv.ProperCase)) & "</td>")
                                iCellCount = iCellCount + 1
                            ' The HSN code is upper-cased and HTML-encoded. A null value prints an
                            ' empty cell that still counts toward iCellCount.
                            Case "HSN Code"
                                Dim HSNcode As String = ""
                                If (Not (IsDBNull(dtPODetailData.Rows(index).Item("HSNCode")))) Then
                                    HSNcode = UCase(dtPODetailData.Rows(index).Item("HSNCode").ToString())
                                End If
                                sresult.AppendLine("<td style='" + printfield1.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & HttpUtility.HtmlEncode(HSNcode) & "</td>")
                                iCellCount = iCellCount + 1
                            Case "Item Code"
                                ' Item code and UOM print their alias columns, HTML-encoded. A
                                ' null alias prints an empty cell, which still counts toward
                                ' iCellCount so the Remarks colspan stays right.
                                sresult.AppendLine("<td style='" + printfield1.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtPODetailData.Rows(index).Item("ITC_ALIAS")), "", HttpUtility.HtmlEncode(dtPODetailData.Rows(index).Item("ITC_ALIAS").ToString())) & "</td>")
                                iCellCount = iCellCount + 1
                            Case "UOM"
                                sresult.AppendLine("<td style='" + printfield1.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtPODetailData.Rows(index).Item("UNC_ALIAS")), "", HttpUtility.HtmlEncode(dtPODetailData.Rows(index).Item("UNC_ALIAS").ToString())) & "</td>")
                                iCellCount = iCellCount + 1
                            Case "Qty"
                                ' Quantity is written with Double's default string form, not
                                ' FormatNumber, so 10 prints "10" and 2.5 prints "2.5" whatever
                                ' iRateDecimal is.
                                sresult.AppendLine("<td style='" + printfield1.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & pdnQty & "</td>")
                                iCellCount = iCellCount + 1
                            Case "Free"
                                ' Numeric cells use FormatNumber with iRateDecimal places and
                                ' GroupDigits set to False. With 2 decimals, 1234.5 prints
                                ' "1234.50" with no thousands separator. A null value prints an
                                ' empty cell.
                                sresult.AppendLine("<td style='" + printfield1.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtPODetailData.Rows(index).Item("pdn_free")), "", FormatNumber(CDbl(dtPODetailData.Rows(index).Item("pdn_free")), iRateDecimal, , , False)) & "</td>")
                                iCellCount = iCellCount + 1
                            Case "Unit Price"
                                sresult.AppendLine("<td style='" + printfield1.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtPODetailData.Rows(index).Item("pdn_rate")), "", FormatNumber(CDbl(dtPODetailData.Rows(index).Item("pdn_rate")), iRateDecimal, , , False)) & "</td>")
                                iCellCount = iCellCount + 1
                            Case "MRP"
                                sresult.AppendLine("<td style='" + printfield1.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtPODetailData.Rows(index).Item("pdn_originalmrp")), "", FormatNumber(CDbl(dtPODetailData.Rows(index).Item("pdn_originalmrp")), iRateDecimal, , , False)) & "</td>")
                                iCellCount = iCellCount + 1
                            Case "Amount"
                                ' Amount is quantity times rate, the same figure that is summed
                                ' into TGrossVal. It can differ from the stored pdn_value shown
                                ' under TaxIncAmt. For 10 at 5.5 it prints 55 with iRateDecimal
                                ' places.
                                sresult.AppendLine("<td style='" + printfield1.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & FormatNumber(pdnQty * pdnRate, iRateDecimal, , , False) & "</td>")
                                iCellCount = iCellCount + 1
                            Case "Discount"
                                sresult.AppendLine("<td style='" + printfield1.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtPODetailData.Rows(index).Item("pdn_disamt")), "", FormatNumber(CDbl(dtPODetailData.Rows(index).Item("pdn_disamt")), iRateDecimal, , , False)) & "</td>")
                                iCellCount = iCellCount + 1

                            Case "CGST"
                                ' Per-row tax cells test row 0's POC_IGSTBILL text: "N" prints the
                                ' CGST and SGST cells, and "Y" prints the IGST cells. An amount is
                                ' added to its GST total only in the branch that prints it, and
                                ' only when it is non-null.
                                If dtPOMasterData.Rows(0).Item("POC_IGSTBILL").ToString = "N" Then
                                    sresult.AppendLine("<td style='" + printfield1.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtPODetailData.Rows(index).Item("CGSTamount")), "", FormatNumber(CDbl(dtPODetailData.Rows(index).Item("CGSTamount")), iRateDecimal, , , False)) & "</td>")
                                    iCellCount = iCellCount + 1
                                    If (Not (IsDBNull(dtPODetailData.Rows(index).Item("CGSTamount")))) Then
                                        TCgstVal = TCgstVal + Val(dtPODetailData.Rows(index).Item("CGSTamount"))
                                    End If
                                End If
                            Case "CGST%"
                                If dtPOMasterData.Rows(0).Item("POC_IGSTBILL").ToString = "N" Then
                                    sresult.AppendLine("<td style='" + printfield1.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtPODetailData.Rows(index).Item("CGSTper")), "", FormatNumber(CDbl(dtPODetailData.Rows(index).Item("CGSTper")), iRateDecimal, , , False)) & "</td>")
                                    iCellCount = iCellCount + 1
                                End If
                            Case "SGST"
                                If dtPOMasterData.Rows(0).Item("POC_IGSTBILL").ToString = "N" Then
                                    sresult.AppendLine("<td style='" + printfield1.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtPODetailData.Rows(index).Item("SGSTamount")), "", FormatNumber(CDbl(dtPODetailData.Rows(index).Item("SGSTamount")), iRateDecimal, , , False)) & "</td>")
                                    iCellCount = iCellCount + 1
                                    If (Not (IsDBNull(dtPODetailData.Rows(index).Item("SGSTamount")))) Then
                                        TSgstVal = TSgstVal + Val(dtPODetailData.Rows(index).Item("SGSTamount"))
                                    End If
                                End If
                            Case "SGST%"
                                If dtPOMasterData.Rows(0).Item("POC_IGSTBILL").ToString = "N" Then
                                    sresult.AppendLine("<td style='" + printfield1.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtPODetailData.Rows(index).Item("SGSTper")), "", FormatNumber(CDbl(dtPODetailData.Rows(index).Item("SGSTper")), iRateDecimal, , , False)) & "</td>")
                                    iCellCount = iCellCount + 1
                                End If
                            Case "IGST"
                                If dtPOMasterData.Rows(0).Item("POC_IGSTBILL").ToString = "Y" Then
                                    ' The IGST amount and percentage cells read the CGSTamount and
                                    ' CGSTper columns, and TIgstVal accumulates from CGSTamount.
                                    sresult.AppendLine("<td style='" + printfield1.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtPODetailData.Rows(index).Item("CGSTamount")), "", FormatNumber(CDbl(dtPODetailData.Rows(index).Item("CGSTamount")), iRateDecimal, , , False)) & "</td>")
                                    iCellCount = iCellCount + 1
                                    If (Not (IsDBNull(dtPODetailData.Rows(index).Item("CGSTamount")))) Then
                                        TIgstVal = TIgstVal + Val(dtPODetailData.Rows(index).Item("CGSTamount"))
                                    End If
                                End If
                            Case "IGST%"
                                If dtPOMasterData.Rows(0).Item("POC_IGSTBILL").ToString = "Y" Then
                                    sresult.AppendLine("<td style='" + printfield1.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtPODetailData.Rows(index).Item("CGSTper")), "", FormatNumber(CDbl(dtPODetailData.Rows(index).Item("CGSTper")), iRateDecimal, , , False)) & "</td>")
                                    iCellCount = iCellCount + 1
                                End If
                            Case "TaxIncAmt"
                                ' TaxIncAmt prints the stored pdn_value, the same figure that is
                                ' summed into BillTotalVal, so this column agrees with its footer
                                ' total.
                                sresult.AppendLine("<td style='" + printfield1.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & FormatNumber(CDbl(dtPODetailData.Rows(index).Item("pdn_value")), iRateDecimal, , , False) & "</td>")
                                iCellCount = iCellCount + 1
                            Case "Tax%"
                                sresult.AppendLine("<td style='" + printfield1.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & FormatNumber(CDbl(dtPODetailData.Rows(index).Item("taxper")), iRateDecimal, , , False) & "</td>")
                                iCellCount = iCellCount + 1
                            Case "Tax Amount"
                                sresult.AppendLine("<td style='" + printfield1.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & FormatNumber(CDbl(dtPODetailData.Rows(index).Item("taxAmount")), iRateDecimal, , , False) & "</td>")
                                iCellCount = iCellCount + 1
                            Case Else
                                ' Combined ids such as "HSN||UOM" print every non-empty part in
                                ' one cell, separated by <br/>. The empty piece between the two
                                ' bars leaves strCellPart as "" and is skipped. If every part of a tax
                                ' pair comes out empty, no cell is written at all. For example,
                                ' "CGST||CGST%" on an IGST bill writes nothing, which matches its
                                ' header, also left out when IGstBillCount > 0. Any other combined
                                ' field always gets its cell.
                                If printfield1.Id.Contains("||") Then
                                    Dim printTitle As String = ""
                                    Dim strCellPart As String = ""
                                    ' Here the Id is split, not the Title, so each piece must be
                                    ' one of the names handled below. A piece with any other name
                                    ' leaves strCellPart empty and is dropped from the cell.
                                    Dim strHeaderSplit() As String = printfield1.Id.Split("|"c)
                                    For i As Integer = 0 To strHeaderSplit.Length - 1
                                        strCellPart = ""
                                        Select Case strHeaderSplit(i).ToString
                                            Case "HSN"
                                                Dim HSNcode As String = ""
                                                If (Not (IsDBNull(dtPODetailData.Rows(index).Item("HSNCode")))) Then
                                                    HSNcode = UCase(dtPODetailData.Rows(index).Item("HSNCode").ToString())
                                                End If
                                                strCellPart = HttpUtility.HtmlEncode(HSNcode)

                                            Case "UOM"
                                                strCellPart = If(IsDBNull(dtPODetailData.Rows(index).Item("UNC_ALIAS")), "", HttpUtility.HtmlEncode(dtPODetailData.Rows(index).Item("UNC_ALIAS").ToString()))
                                            Case "Item Code"
                                                strCellPart = If(IsDBNull(dtPODetailData.Rows(index).Item("ITC_ALIAS")), "", HttpUtility.HtmlEncode(dtPODetailData.Rows(index).Item("ITC_ALIAS").ToString()))
                                            Case "Qty"
                                                ' pdnQty converts to text implicitly, and 0 becomes
                                                ' "0", not "". The quantity piece is therefore never
                                                ' dropped from a combined cell.
                                                strCellPart = pdnQty
                                            Case "Free"
                                                strCellPart = If(IsDBNull(dtPODetailData.Rows(index).Item("pdn_free")), "", FormatNumber(CDbl(dtPODetailData.Rows(index).Item("pdn_free")), iRateDecimal, , , False))
                                            Case "MRP"
                                                strCellPart = If(IsDBNull(dtPODetailData.Rows(index).Item("pdn_originalmrp")), "", FormatNumber(CDbl(dtPODetailData.Rows(index).Item("pdn_originalmrp")), iRateDecimal, , , False))
                                            Case "CGST"
                                                ' Tax pieces inside combined cells use the same
                                                ' row-0 flag as the single tax cells and add to the
                                                ' same GST totals.
                                                If dtPOMasterData.Rows(0).Item("POC_IGSTBILL").ToString = "N" Then
                                                    strCellPart = If(IsDBNull(dtPODetailData.Rows(index).Item("CGSTamount")), "", FormatNumber(CDbl(dtPODetailData.Rows(index).Item("CGSTamount")), iRateDecimal, , , False))
                                                    If (Not (IsDBNull(dtPODetailData.Rows(index).Item("CGSTamount")))) Then
                                                        TCgstVal = TCgstVal + Val(dtPODetailData.Rows(index).Item("CGSTamount"))
                                                    End If
                                                End If
                                            Case "CGST%"
                                                If dtPOMasterData.Rows(0).Item("POC_IGSTBILL").ToString = "N" Then
                                                    strCellPart = If(IsDBNull(dtPODetailData.Rows(index).Item("CGSTper")), "", FormatNumber(CDbl(dtPODetailData.Rows(index).Item("CGSTper")), iRateDecimal, , , False))
                                                End If
                                            Case "SGST"
                                                If dtPOMasterData.Rows(0).Item("POC_IGSTBILL").ToString = "N" Then
                                                    strCellPart = If(IsDBNull(dtPODetailData.Rows(index).Item("SGSTamount")), "", FormatNumber(CDbl(dtPODetailData.Rows(index).Item("SGSTamount")), iRateDecimal, , , False))
                                                    If (Not (IsDBNull(dtPODetailData.Rows(index).Item("SGSTamount")))) Then
                                                        TSgstVal = TSgstVal + Val(dtPODetailData.Rows(index).Item("SGSTamount"))
                                                    End If
                                                End If
                                            Case "SGST%"
                                                If dtPOMasterData.Rows(0).Item("POC_IGSTBILL").ToString = "N" Then
                                                    strCellPart = If(IsDBNull(dtPODetailData.Rows(index).Item("SGSTper")), "", FormatNumber(CDbl(dtPODetailData.Rows(index).Item("SGSTper")), iRateDecimal, , , False))
                                                End If
                                            Case "IGST"
                                                If dtPOMasterData.Rows(0).Item("POC_IGSTBILL").ToString = "Y" Then
                                                    strCellPart = If(IsDBNull(dtPODetailData.Rows(index).Item("CGSTamount")), "", FormatNumber(CDbl(dtPODetailData.Rows(index).Item("CGSTamount")), iRateDecimal, , , False))
                                                    If (Not (IsDBNull(dtPODetailData.Rows(index).Item("CGSTamount")))) Then
                                                        TIgstVal = TIgstVal + Val(dtPODetailData.Rows(index).Item("CGSTamount"))
                                                    End If
                                                End If
                                            Case "IGST%"
                                                If dtPOMasterData.Rows(0).Item("POC_IGSTBILL").ToString = "Y" Then
                                                    strCellPart = If(IsDBNull(dtPODetailData.Rows(index).Item("CGSTper")), "", FormatNumber(CDbl(dtPODetailData.Rows(index).Item("CGSTper")), iRateDecimal, , , False))
                                                End If
                                        End Select
                                        If strCellPart <> "" Then
                                            If printTitle <> "" Then
                                                ' The pieces are joined with line breaks. For
                                                ' example, HSN "3004" and UOM "BOX" give
                                                ' "<span>3004</span> <br/><span>BOX</span> ".
                                                printTitle = printTitle & " <br/><span>" & strCellPart & "</span> "
                                            Else
                                                printTitle = "<span>" & strCellPart & "</span>"
                                            End If
                                        End If
                                    Next
                                    If printTitle <> "" OrElse (printfield1.Id <> "IGST||IGST%" AndAlso printfield1.Id <> "CGST||CGST%" AndAlso printfield1.Id <> "SGST||SGST%") Then
                                        sresult.AppendLine("<td style='" + printfield1.ItemStyle & printTable.ItemDefaultCellStyle & "'><p>" & printTitle & "</p></td>")
                                        iCellCount = iCellCount + 1
                                    End If

                                End If

                        End Select

                    End If
                Next


                sresult.AppendLine("      </tr>")

                ' ToString of a DBNull value gives "", so a null specification also skips the
                ' Remarks row. iCellCount is reset once it has been used as the colspan.
                If Not dtPODetailData.Rows(index).Item("PDN_SPECIFICATION").ToString = "" Then
                    sresult.AppendLine("      <tr>")
                    ' The blank leading cell sits under the Sl# column. strStyleDescription is set
                    ' only when a Description field is visible; otherwise it is Nothing, and both
                    ' Remarks cells get an empty style.
                    sresult.AppendLine("<td style='" & strStyleDescription & "'></td>")
                    ' The specification is proper-cased and encoded the same way as the
                    ' description. It is printed after a fixed "Remarks :- " label.
                    sresult.AppendLine("<td colspan='" & iCellCount & "' style='" & strStyleDescription & "'>" & "Remarks :- " & HttpUtility.HtmlEncode(StrConv(dtPODetailData.Rows(index).Item("PDN_SPECIFICATION").ToString.Replace("&", " & "), VbStrConv.ProperCase)) & "</td>")
                    sresult.AppendLine("      </tr>")
                    iCellCount = 0
                End If
            Next

            sresult.AppendLine("     </tbody >")
            ' The template chooses the footer mode with the comment marker <!--[HideFooter=Y]-->.
            ' With the marker, the totals go into the template's own placeholders and no footer
            ' row is added to the item table. Without it, those placeholders are filled with 0 and
            ' a footer row carrying the bill total is added.
            If strReadHTML.Contains("<!--[HideFooter=Y]-->") Then
                ' Totals use TriState.UseDefault for digit grouping, so they follow the server
                ' culture's separators, unlike the row cells. Under an en-US culture, 12345.5 with
                ' 2 decimals prints "12,345.50".
                strReadHTML = strReadHTML.Replace("[GrossTotal]", FormatNumber(TGrossVal, iRateDecimal, , , TriState.UseDefault))
                strReadHTML = strReadHTML.Replace("[DiscountTotal]", FormatNumber(TDiscamt, iRateDecimal, , , TriState.UseDefault))
                strReadHTML = strReadHTML.Replace("[Othamount]", FormatNumber(Othamount, iRateDecimal, , , TriState.UseDefault))
                strReadHTML = strReadHTML.Replace("[Taxamount]", FormatNumber(totalTaxAmount, iRateDecimal, , , TriState.UseDefault))
                strReadHTML = strReadHTML.Replace("[Cgstamt]", FormatNumber(TCgstVal, iRateDecimal, , , TriState.UseDefault))
                strReadHTML = strReadHTML.Replace("[Sgstamt]", FormatNumber(TSgstVal, iRateDecimal, , , TriState.UseDefault))
                strReadHTML = strReadHTML.Replace("[Igstamt]", FormatNumber(TIgstVal, iRateDecimal, , , TriState.UseDefault))
                ' The tax-inclusive total adds the order's other amount to the summed line values.
                ' BillTotalVal 1180 and Othamount 20 give 1200, and the same 1200 is passed to
                ' NumberToWords.
                strReadHTML = strReadHTML.Replace("[Taxincamt]", FormatNumber(BillTotalVal + Othamount, iRateDecimal, , , TriState.UseDefault))
                strReadHTML = strReadHTML.Replace("[words]", NumberToWords(BillTotalVal + Othamount))
            Else
                ' In this mode the template placeholders get 0, formatted without grouping. The
                ' real bill total appears only in the footer row built below.
                strReadHTML = strReadHTML.Replace("[GrossTotal]", FormatNumber(0, iRateDecimal, , , TriState.False))
                strReadHTML = strReadHTML.Replace("[DiscountTotal]", FormatNumber(0, iRateDecimal, , , TriState.False))
                strReadHTML = strReadHTML.Replace("[Othamount]", FormatNumber(0, iRateDecimal, , , TriState.False))
                strReadHTML = strReadHTML.Replace("[Taxamount]", FormatNumber(0, iRateDecimal, , , TriState.False))
                strReadHTML = strReadHTML.Replace("[Cgstamt]", FormatNumber(0, iRateDecimal, , , TriState.False))
                strReadHTML = strReadHTML.Replace("[Sgstamt]", FormatNumber(0, iRateDecimal, , , TriState.False))
                strReadHTML = strReadHTML.Replace("[Igstamt]", FormatNumber(0, iRateDecimal, , , TriState.False))
                strReadHTML = strReadHTML.Replace("[Taxincamt]", FormatNumber(0, iRateDecimal, , , TriState.False))

                ''--------Bill footer Row-------------------
                sresult.AppendLine("<tr style='" & printTable.FooterRowStyle & "'>")
                ' The footer row walks the same visible fields as the header so its cells line up.
                ' "Total" sits in the Amount column and the summed pdn_value sits under TaxIncAmt.
                ' Every other column, including the GST ones filtered by IGstBillCount, gets an
                ' empty cell.
                For Each printfield As PrintField In printTable.Fields

                    If printfield.Visible Then
                        Select Case printfield.Id
                            Case "Amount"
                                sresult.AppendLine("<td style='" & printfield.FooterStyle & printTable.FooterDefaultCellStyle & "'> Total</td>")
                            Case "TaxIncAmt"
                                sresult.AppendLine("<td style='" & printfield.FooterStyle & printTable.FooterDefaultCellStyle & "'>" & FormatNumber(BillTotalVal, iRateDecimal, , , TriState.UseDefault) & "</td>")

                            Case "CGST", "CGST%"
                                If IGstBillCount = 0 Then
                                    sresult.AppendLine("<td style='" & printfield.FooterStyle & printTable.FooterDefaultCellStyle & "' ></td>")
                                End If
                            Case "CGST||CGST%"
                                If IGstBillCount = 0 Then
                                    sresult.AppendLine("<td style='" & printfield.FooterStyle & printTable.FooterDefaultCellStyle & "' ></td>")
                                End If
                            Case "Qty||Free"
                                sresult.AppendLine("<td style='" & printfield.FooterStyle & printTable.FooterDefaultCellStyle & "' ></td>")

                            Case "SGST", "SGST%"
                                If IGstBillCount = 0 Then
                                    sresult.AppendLine("<td style='" & printfield.FooterStyle & printTable.FooterDefaultCellStyle & "' ></td>")
                                End If
                            Case "SGST||SGST%"
                                If IGstBillCount = 0 Then
                                    sresult.AppendLine("<td style='" & printfield.FooterStyle & printTable.FooterDefaultCellStyle & "' ></td>")
                                End If
                            Case "IGST", "IGST%"
                                If IGstBillCount > 0 Then
                                    sresult.AppendLine("<td style='" & printfield.FooterStyle & printTable.FooterDefaultCellStyle & "' ></td>")
                                End If
                            Case "IGST||IGST%"
                                If IGstBillCount > 0 Then
                                    sresult.AppendLine("<td style='" & printfield.FooterStyle & printTable.FooterDefaultCellStyle & "' ></td>")
                                End If

                            Case Else
                                sresult.AppendLine("<td style='" & printfield.FooterStyle & printTable.FooterDefaultCellStyle & "' ></td>")
                        End Select


                    End If
                Next

                sresult.AppendLine("</tr>")
                ' In this mode the words are built from BillTotalVal alone, without Othamount,
                ' which matches the footer figure.
                strReadHTML = strReadHTML.Replace("[words]", NumberToWords(BillTotalVal))
            End If

            sresult.Append("</table>")
            ' The finished item table replaces the [Item List] marker. sresult is not cleared,
            ' because the same HTML is placed again for [DrawInformation] at the end.
            strReadHTML = strReadHTML.Replace("[Item List]", sresult.ToString)

            If Not IsNothing(printTable1) Then

                sBillContent.AppendLine("<table id='tblTaxList'  cellspacing='0' cellpadding='0' style='" & printTable1.TableStyle & "'>")
                sBillContent.AppendLine("<thead>")

                sBillContent.AppendLine("      <tr style='" & printTable1.HeaderRowStyle & "' >")

                For Each printfield As PrintField In printTable1.Fields

                    If printfield.Visible Then
                        ' Only these six ids produce a column. A visible field with any other id
                        ' gets no header cell, no data cell and no footer cell. TotalValue's
                        ' header is left empty.
                        Select Case printfield.Id
                            Case "TotalValue"
                                sBillContent.AppendLine("<th style='" & printfield.HeaderStyle & printTable1.HeaderDefaultCellStyle & "'></th>")
                            Case "Taxable"
                                sBillContent.AppendLine("<th style='" & printfield.HeaderStyle & printTable1.HeaderDefaultCellStyle & "'>" & printfield.Title & "</th>")
                            Case "Tax%"
                                sBillContent.AppendLine("<th style='" & printfield.HeaderStyle & printTable1.HeaderDefaultCellStyle & "'>" & printfield.Title & "</th>")
                            Case "Cgst"
                                sBillContent.AppendLine("<th style='" & printfield.HeaderStyle & printTable1.HeaderDefaultCellStyle & "'>" & printfield.Title & "</th>")
                            Case "Sgst"
                                sBillContent.AppendLine("<th style='" & printfield.HeaderStyle & printTable1.HeaderDefaultCellStyle & "'>" & printfield.Title & "</th>")
                            Case "Total"
                                sBillContent.AppendLine("<th style='" & printfield.HeaderStyle & printTable1.HeaderDefaultCellStyle & "'>" & printfield.Title & "</th>")

                        End Select

                    End If
                Next


                sBillContent.AppendLine("      </tr>")
                sBillContent.AppendLine("     </thead>")

                sBillContent.AppendLine("     <tbody>")
                ' One summary row is written per distinct tax code, including "" for rows with no
                ' code. Each summary row groups every detail line that shares that code.
                Dim lstString As List(Of String) = TaxCode.Distinct().ToList()

                For Each lstItem As String In lstString
                    sBillContent.AppendLine("      <tr  style='" & printTable1.ItemRowStyle & "'>")
                    ' dr holds the detail rows for this code. It always has at least one row,
                    ' because the code was taken from those same rows, so dr(0) always exists.
                    Dim dr() As DataRow = dtPODetailData.[Select]("ISNULL(Tx_Code, '')='" + lstItem + "'")
                    For Each printfield As PrintField In printTable1.Fields
                        If printfield.Visible Then
                            Select Case printfield.Id
                                Case "TotalValue"
                                    ' The TotalValue column holds no per-code value. It carries
                                    ' only the "Total" label in the footer row.
                                    sBillContent.AppendLine("<td style='" & printfield.ItemStyle & printTable1.ItemDefaultCellStyle & "'></td>")
                                Case "Taxable"
                                    ' DataTable.Compute sums the column over the rows that match
                                    ' the code. A sum over no non-null values comes back as
                                    ' DBNull, and that case prints 0.
                                    Dim SumTaxAmount As Object = dtPODetailData.Compute("sum(taxAmount)", "ISNULL(Tx_Code, '') = '" + lstItem + "'")
                                    sBillContent.AppendLine("<td style='" & printfield.ItemStyle & printTable1.ItemDefaultCellStyle & "'>" & IIf(IsDBNull(SumTaxAmount), 0, FormatNumber(Val(SumTaxAmount), iRateDecimal, , , TriState.UseDefault)) & "</td>")
                                Case "Tax%"
                                    ' The rate shown is txn_purper from the first row with this
                                    ' code, followed by a literal "%". It is not formatted with
                                    ' iRateDecimal.
                                    sBillContent.AppendLine("<td style='" & printfield.ItemStyle & printTable1.ItemDefaultCellStyle & "'>" & (dr(0).Item("txn_purper").ToString) + "%" & "</td>")
                                Case "Cgst"
                                    Dim SumCgst As Object = dtPODetailData.Compute("sum(CGSTamount)", "ISNULL(Tx_Code, '') = '" + lstItem + "'")
                                    sBillContent.AppendLine("<td style='" & printfield.ItemStyle & printTable1.ItemDefaultCellStyle & "'>" & IIf(IsDBNull(SumCgst), 0, FormatNumber(Val(SumCgst), iRateDecimal, , , TriState.UseDefault)) & "</td>")
                                Case "Sgst"
                                    Dim SumSgst As Object = dtPODetailData.Compute("sum(SGSTamount)", "ISNULL(Tx_Code, '') = '" + lstItem + "'")
                                    sBillContent.AppendLine("<td style='" & printfield.ItemStyle & printTable1.ItemDefaultCellStyle & "'>" & IIf(IsDBNull(SumSgst), 0, FormatNumber(Val(SumSgst), iRateDecimal, , , TriState.UseDefault)) & "</td>")
                                Case "Total"
                                    ' The Total column is the code's CGST sum plus its SGST sum,
                                    ' computed in a single expression. For sums of 45 and 45 it
                                    ' prints 90.
                                    Dim SumTotal As Object = dtPODetailData.Compute("sum(CGSTamount)+sum(SGSTamount)", "ISNULL(Tx_Code, '') = '" + lstItem + "'")
                                    sBillContent.AppendLine("<td style='" & printfield.ItemStyle & printTable1.ItemDefaultCellStyle & "'>" & IIf(IsDBNull(SumTotal), 0, FormatNumber(Val(SumTotal), iRateDecimal, , , TriState.UseDefault)) & "</td>")

                            End Select
                        End If

                    Next

                    sBillContent.AppendLine("</tr>")
                Next

                sBillContent.Append("</tbody>")

                ' The footer repeats the same sums with an empty filter, which covers every detail
                ' row. Each footer figure therefore equals the column total of the code rows
                ' above, and the Tax% footer cell is left empty.
                sBillContent.AppendLine("<tr style='" & printTable1.FooterRowStyle & "'>")
                For Each printfield As PrintField In printTable1.Fields

                    If printfield.Visible Then
                        Select Case printfield.Id
                            Case "TotalValue"
                                sBillContent.AppendLine("<td style='" & printfield.ItemStyle & printTable1.FooterDefaultCellStyle & "'>" & "Total" & "</td>")
                            Case "Taxable"
                                Dim SumTaxAmount As Object = dtPODetailData.Compute("sum(taxAmount)", "")
                                sBillContent.AppendLine("<td style='" & printfield.ItemStyle & printTable1.FooterDefaultCellStyle & "'>" & IIf(IsDBNull(SumTaxAmount), 0, FormatNumber(Val(SumTaxAmount), iRateDecimal, , , TriState.UseDefault)) & "</td>")
                            Case "Tax%"
                                sBillContent.AppendLine("<td style='" & printfield.ItemStyle & printTable1.FooterDefaultCellStyle & "'>" & "" & "</td>")
                            Case "Cgst"
                                Dim SumCgst As Object = dtPODetailData.Compute("sum(CGSTamount)", "")
                                sBillContent.AppendLine("<td style='" & printfield.ItemStyle & printTable1.FooterDefaultCellStyle & "'>" & IIf(IsDBNull(SumCgst), 0, FormatNumber(Val(SumCgst), iRateDecimal, , , TriState.UseDefault)) & "</td>")
                            Case "Sgst"
                                Dim SumSgst As Object = dtPODetailData.Compute("sum(SGSTamount)", "")
                                sBillContent.AppendLine("<td style='" & printfield.ItemStyle & printTable1.FooterDefaultCellStyle & "'>" & IIf(IsDBNull(SumSgst), 0, FormatNumber(Val(SumSgst), iRateDecimal, , , TriState.UseDefault)) & "</td>")
                            Case "Total"
                                Dim SumTotal As Object = dtPODetailData.Compute("sum(CGSTamount)+sum(SGSTamount)", "")
                                sBillContent.AppendLine("<td style='" & printfield.ItemStyle & printTable1.FooterDefaultCellStyle & "'>" & IIf(IsDBNull(SumTotal), 0, FormatNumber(Val(SumTotal), iRateDecimal, , , TriState.UseDefault)) & "</td>")

                        End Select

                    End If
                Next
                sBillContent.AppendLine("</tr>")

                sBillContent.Append("</table>")
                strReadHTML = strReadHTML.Replace("[Item Tax]", sBillContent.ToString)
            End If

            ' strfinalHTML holds the finished item table. It is placed a second time wherever the
            ' template has [DrawInformation].
            strfinalHTML = sresult.ToString

            '' '' REPLACING ITEM ROWS HEADER.
            If (Not (IsDBNull(dtPOMasterData.Rows(0).Item("po_no")))) Then
                ' The order number is inserted as stored, without HTML encoding.
                strReadHTML = strReadHTML.Replace("[PONO]", dtPOMasterData.Rows(0).Item("po_no"))
            Else
                strReadHTML = strReadHTML.Replace("[PONO]", "")
            End If

            ' The joined quotation numbers and dates from the detail rows are HTML-encoded before
            ' insertion.
            strReadHTML = strReadHTML.Replace("[QUNO]", HttpUtility.HtmlEncode(sSupQuNo))
            strReadHTML = strReadHTML.Replace("[QUDATE]", HttpUtility.HtmlEncode(sSupQuDate))
            Dim PODate, QuDate, ValdiDate, edDate As String
            ' Dates are rendered through gf.GetDateString with the dd/MM/yyyy pattern. The same
            ' pattern is used for the validity and expected-delivery dates below, and a null date
            ' empties its placeholder.
            If (Not (IsDBNull(dtPOMasterData.Rows(0).Item("pod_date")))) Then
                PODate = gf.GetDateString(dtPOMasterData.Rows(0).Item("pod_date"), "dd/MM/yyyy")
                strReadHTML = strReadHTML.Replace("[Date]", PODate)
            Else
                strReadHTML = strReadHTML.Replace("[Date]", "")
            End If

            ' Free-text remarks and terms are HTML-encoded before insertion, and null values empty
            ' the placeholder.
            If (Not (IsDBNull(dtPOMasterData.Rows(0).Item("POC_REMARK")))) Then
                strReadHTML = strReadHTML.Replace("[REMARKS]", HttpUtility.HtmlEncode(dtPOMasterData.Rows(0).Item("POC_REMARK").ToString()))
            Else
                strReadHTML = strReadHTML.Replace("[REMARKS]", String.Empty)
            End If


            If (Not (IsDBNull(dtPOMasterData.Rows(0).Item("POC_DELIVERY")))) Then
                strReadHTML = strReadHTML.Replace("[DELIVERYTERMS]", HttpUtility.HtmlEncode(dtPOMasterData.Rows(0).Item("POC_DELIVERY").ToString()))
            Else
                strReadHTML = strReadHTML.Replace("[DELIVERYTERMS]", String.Empty)
            End If


            If (Not (IsDBNull(dtPOMasterData.Rows(0).Item("POC_PAYMENT")))) Then
                strReadHTML = strReadHTML.Replace("[PAYMENTTERMS]", HttpUtility.HtmlEncode(dtPOMasterData.Rows(0).Item("POC_PAYMENT").ToString()))
            Else
                strReadHTML = strReadHTML.Replace("[PAYMENTTERMS]", String.Empty)
            End If

            ' The CIN comes from the page's hidCIN field, trimmed and upper-cased. A blank field
            ' empties [CINNO].
            If Len(Trim(hidCIN.Value)) > 0 Then
                strReadHTML = strReadHTML.Replace("[CINNO]", UCase(Trim(hidCIN.Value)))
            Else
                strReadHTML = strReadHTML.Replace("[CINNO]", "")
            End If

            If (Not (IsDBNull(dtPOMasterData.Rows(0).Item("POD_VALIDUPTO")))) Then
                ValdiDate = gf.GetDateString(dtPOMasterData.Rows(0).Item("POD_VALIDUPTO"), "dd/MM/yyyy")
                strReadHTML = strReadHTML.Replace("[ValidityDate]", ValdiDate)
            Else
                strReadHTML = strReadHTML.Replace("[ValidityDate]", String.Empty)
            End If
            If (Not (IsDBNull(dtPOMasterData.Rows(0).Item("POD_EDD")))) Then
                edDate = gf.GetDateString(dtPOMasterData.Rows(0).Item("POD_EDD"), "dd/MM/yyyy")
                strReadHTML = strReadHTML.Replace("[DeliveryDate]", edDate)
            Else
                strReadHTML = strReadHTML.Replace("[DeliveryDate]", String.Empty)
            End If


            If (Not (IsDBNull(dtPOMasterData.Rows(0).Item("Poc_Repname")))) Then
                strReadHTML = strReadHTML.Replace("[REPNAME]", HttpUtility.HtmlEncode(dtPOMasterData.Rows(0).Item("Poc_Repname").ToString()))
            Else
                strReadHTML = strReadHTML.Replace("[REPNAME]", "")
            End If

            '' '''''---------------------Dispatch Location Starts------------------------------

            lstrCentralStore = False
            ' The dispatch location depends on the hospital's CentralStore setting. With no
            ' settings object, CentralStore is treated as false.
            objHSettings = New Cylaza.Mediware.CAS.Domain.SettingsBLL().GetHospitalSettings()
            If Not IsNothing(objHSettings) Then
                lstrCentralStore = objHSettings.CentralStore
            End If
            objMHDalc = New Cylaza.Mediware.CAS.Domain.MultiHospitalBLL
            objCrit = New Cylaza.Mediware.CAS.Core.Criteria
            If lstrCentralStore = True Then
                If (Not (IsDBNull(dtPOMasterData.Rows(0).Item("poc_dispatch")))) Then
                    ' With a central store, a non-null poc_dispatch only switches the lookup on.
                    ' The printed text is the MultiHospitalName of the unit whose MH_Code equals
                    ' POC_MHCODE, taken from the first returned row.
                    objCrit.Add("MH_Code", "=", dtPOMasterData.Rows(0).Item("POC_MHCODE").ToString(), "")
                    dtDeptTbl = objMHDalc.RetrieveAsDt(objCrit)
                    strReadHTML = strReadHTML.Replace("[DISPATCHLOCATION]", dtDeptTbl.Rows(0).Item("MultiHospitalName"))
                Else
                    strReadHTML = strReadHTML.Replace("[DISPATCHLOCATION]", "")
                End If
            Else
                If (Not (IsDBNull(dtPOMasterData.Rows(0).Item("poc_dispatch")))) Then
                    ' Without a central store, the stored poc_dispatch text itself is printed,
                    ' HTML-encoded.
                    strReadHTML = strReadHTML.Replace("[DISPATCHLOCATION]", HttpUtility.HtmlEncode(dtPOMasterData.Rows(0).Item("poc_dispatch").ToString()))
                Else
                    strReadHTML = strReadHTML.Replace("[DISPATCHLOCATION]", "")
                End If

            End If
            '' '''''---------------------Dispatch Location End------------------------------

            If (Not (IsDBNull(dtPOMasterData.Rows(0).Item("Appr_Realname")))) Then
                ' The approver is shown by real name when one is stored, then by user name, and
                ' otherwise left empty.
                strReadHTML = strReadHTML.Replace("[APPRUSER]", dtPOMasterData.Rows(0).Item("Appr_Realname"))
            ElseIf (Not (IsDBNull(dtPOMasterData.Rows(0).Item("Appr_Uscname")))) Then
                strReadHTML = strReadHTML.Replace("[APPRUSER]", dtPOMasterData.Rows(0).Item("Appr_Uscname"))
            Else
                strReadHTML = strReadHTML.Replace("[APPRUSER]", String.Empty)
            End If

            If (Not (IsDBNull(dtPOMasterData.Rows(0).Item("Poc_Appremark")))) Then
                strReadHTML = strReadHTML.Replace("[APPRREMARK]", HttpUtility.HtmlEncode(dtPOMasterData.Rows(0).Item("Poc_Appremark").ToString()))
            Else
                strReadHTML = strReadHTML.Replace("[APPRREMARK]", "")
            End If

            ' The store-counter block runs only when the parameter table exists. Every placeholder
            ' from [DLNO1] through [INDENTNO] is filled inside this block, so when dtGrnBasedPara
            ' is Nothing they stay in the output as written.
            If Not (dtGrnBasedPara Is Nothing) Then

                If (Not (IsDBNull(dtGrnBasedPara.Rows(0).Item("PSC_DLNO1")))) Then
                    ' The licence numbers and department come from row 0 of the store-counter
                    ' parameters and are inserted without HTML encoding.
                    strReadHTML = strReadHTML.Replace("[DLNO1]", dtGrnBasedPara.Rows(0).Item("PSC_DLNO1"))
                Else
                    strReadHTML = strReadHTML.Replace("[DLNO1]", String.Empty)
                End If

                If (Not (IsDBNull(dtGrnBasedPara.Rows(0).Item("PSC_DLNO2")))) Then
                    strReadHTML = strReadHTML.Replace("[DLNO2]", dtGrnBasedPara.Rows(0).Item("PSC_DLNO2"))
                Else
                    strReadHTML = strReadHTML.Replace("[DLNO2]", String.Empty)
                End If

                If (Not (IsDBNull(dtGrnBasedPara.Rows(0).Item("PSC_DLNO3")))) Then
                    strReadHTML = strReadHTML.Replace("[DLNO3]", dtGrnBasedPara.Rows(0).Item("PSC_DLNO3"))
                Else
                    strReadHTML = strReadHTML.Replace("[DLNO3]", String.Empty)
                End If

                If (Not (IsDBNull(dtGrnBasedPara.Rows(0).Item("PSC_DLNO4")))) Then
                    strReadHTML = strReadHTML.Replace("[DLNO4]", dtGrnBasedPara.Rows(0).Item("PSC_DLNO4"))
                Else
                    strReadHTML = strReadHTML.Replace("[DLNO4]", String.Empty)
                End If

                If (Not (IsDBNull(dtGrnBasedPara.Rows(0).Item("PSC_DESC")))) Then
                    strReadHTML = strReadHTML.Replace("[DEPARTMENT]", dtGrnBasedPara.Rows(0).Item("PSC_DESC"))
                Else
                    strReadHTML = strReadHTML.Replace("[DEPARTMENT]", String.Empty)
                End If
                If (Not (IsDBNull(dtPOMasterData.Rows(0).Item("USC_REALNAME")))) Then
                    ' The preparer is shown by USC_REALNAME, then by USC_NAME, and otherwise left
                    ' empty.
                    strReadHTML = strReadHTML.Replace("[PREPAREDBY]", dtPOMasterData.Rows(0).Item("USC_REALNAME"))
                ElseIf (Not (IsDBNull(dtPOMasterData.Rows(0).Item("USC_NAME")))) Then
                    strReadHTML = strReadHTML.Replace("[PREPAREDBY]", dtPOMasterData.Rows(0).Item("USC_NAME"))
                Else
                    strReadHTML = strReadHTML.Replace("[PREPAREDBY]", String.Empty)
                End If

                Dim stSep As New StringBuilder

                ' The preparer's signature is stored as bytes in SIG. A non-empty array that
                ' passes IsValidImage is embedded inline as a base64 data URI in an img tag 90
                ' pixels wide, so no separate image file is served. Any other case writes an empty
                ' string.
                If (Not (IsDBNull(dtPOMasterData.Rows(0).Item("SIG")))) Then
                    If Not (IsDBNull(dtPOMasterData.Rows(0).Item("SIG"))) AndAlso CType(dtPOMasterData.Rows(0).Item("SIG"), Byte()).Length > 0 Then
                        Dim imagData As Byte() = dtPOMasterData.Rows(0).Item("SIG")
                        If IsValidImage(imagData) Then
                            Dim ms As New MemoryStream(imagData)
                            Dim img As New System.Web.UI.HtmlControls.HtmlImage
                            ''----Change data URi----
                            Dim ImgString As String = "data:image//png;base64," + Convert.ToBase64String(ms.ToArray(), 0, ms.ToArray().Length)
                            stSep.AppendLine("<img src='" & ImgString & "' width='90' /> <br/>")
                        End If

                    End If
                    strReadHTML = strReadHTML.Replace("[PREPSIGNATURE]", stSep.ToString)
                Else
                    strReadHTML = strReadHTML.Replace("[PREPSIGNATURE]", String.Empty)
                End If


                ' The indent number comes from a separate lookup by the trimmed order key. In VB,
                ' a String compared with Nothing equals "", so either test alone already covers an
                ' empty result.
                Dim IndentNo As String = PharmacyStoreBLL.GetIndentNo(POrderSno.Trim())
                If IndentNo <> Nothing AndAlso IndentNo <> "" Then
                    strReadHTML = strReadHTML.Replace("[INDENTNO]", IndentNo)
                Else
                    strReadHTML = strReadHTML.Replace("[INDENTNO]", String.Empty)
                End If
            End If

            '' '' REPLACING BILL ITEMS HEADER.
            If SupAddress = "Y" Then
                If (Not (IsDBNull(dtPOMasterData.Rows(0).Item("SUC_NAME")))) Then
                    ' For the full supplier details, the supplier is fetched by SU_CODE with "T".
                    ' Its name is proper-cased like item text, and the four address lines are
                    ' encoded with spaced ampersands. A null address line prints a single space.
                    dtAddress = PharmacyStoreBLL.GetSupplier(Session("StoreCounter"), dtPOMasterData.Rows(0).Item("SU_CODE"), "T")
                    strReadHTML = strReadHTML.Replace("[displaySupAdd]", "")
                    strReadHTML = strReadHTML.Replace("[CLIENTNAME]", HttpUtility.HtmlEncode(StrConv(dtPOMasterData.Rows(0).Item("SUC_NAME").ToString.Replace("&", " & "), VbStrConv.ProperCase)))
                    strReadHTML = strReadHTML.Replace("[CLIENTADDRESS1]", If(IsDBNull(dtAddress.Rows(0).Item("SUC_ADD1")), " ", HttpUtility.HtmlEncode(dtAddress.Rows(0).Item("SUC_ADD1").ToString.Replace("&", " & "))))
                    strReadHTML = strReadHTML.Replace("[CLIENTADDRESS2]", If(IsDBNull(dtAddress.Rows(0).Item("SUC_ADD2")), " ", HttpUtility.HtmlEncode(dtAddress.Rows(0).Item("SUC_ADD2").ToString.Replace("&", " & "))))
                    strReadHTML = strReadHTML.Replace("[CLIENTADDRESS3]", If(IsDBNull(dtAddress.Rows(0).Item("SUC_ADD3")), " ", HttpUtility.HtmlEncode(dtAddress.Rows(0).Item("SUC_ADD3").ToString.Replace("&", " & "))))
                    strReadHTML = strReadHTML.Replace("[CLIENTADDRESS4]", If(IsDBNull(dtAddress.Rows(0).Item("SUC_ADD4")), " ", HttpUtility.HtmlEncode(dtAddress.Rows(0).Item("SUC_ADD4").ToString.Replace("&", " & "))))


                    Dim Telephone As String
                    Telephone = If(IsDBNull(dtAddress.Rows(0).Item("SUC_PHONE")), "", dtAddress.Rows(0).Item("SUC_PHONE"))
                    ' Telephone joins phone and mobile with ", ", then strips leading commas and
                    ' trims. A null phone with mobile "98" gives ", 98" and ends as "98". Both
                    ' null give ", ", which ends as "" and drops the whole [Telephone] label.
                    Telephone = Telephone + (", " + If(IsDBNull(dtAddress.Rows(0).Item("SUC_MOBILE")), "", dtAddress.Rows(0).Item("SUC_MOBILE")))
                    Telephone = Trim(Telephone.TrimStart(","c))

                    If Len(Telephone) > 0 Then
                        strReadHTML = strReadHTML.Replace("[Telephone]", "<b>Telephone&nbsp;:&nbsp;</b>" & HttpUtility.HtmlEncode(Telephone))
                    Else
                        strReadHTML = strReadHTML.Replace("[Telephone]", "")
                    End If

                    ' Fax and GSTIN carry bold labels only when a value is stored. A null value
                    ' prints a single space, so the label disappears.
                    strReadHTML = strReadHTML.Replace("[Fax]", If(IsDBNull(dtAddress.Rows(0).Item("SUC_FAX")), " ", "<b>Fax&nbsp;:&nbsp;</b>" & HttpUtility.HtmlEncode(dtAddress.Rows(0).Item("SUC_FAX").ToString)))

                    strReadHTML = strReadHTML.Replace("[SUPPLIERGSTIN]", If(IsDBNull(dtAddress.Rows(0).Item("SUC_GSTIN")), " ", "<b>GSTIN&nbsp;:&nbsp;</b>" & HttpUtility.HtmlEncode(dtAddress.Rows(0).Item("SUC_GSTIN").ToString)))

                    ' [SUPGSTIN], [SUPEMAIL] and [SUPPAN] take the plain encoded values without
                    ' labels. ToString turns a null cell into an empty string.
                    strReadHTML = strReadHTML.Replace("[SUPGSTIN]", HttpUtility.HtmlEncode(dtAddress.Rows(0).Item("SUC_GSTIN").ToString))
                    strReadHTML = strReadHTML.Replace("[SUPEMAIL]", HttpUtility.HtmlEncode(dtAddress.Rows(0).Item("SUC_EMAIL").ToString))
                    strReadHTML = strReadHTML.Replace("[SUPPAN]", HttpUtility.HtmlEncode(dtAddress.Rows(0).Item("SUC_PANNO").ToString))

                    ' The contact person is set only on this path. On every other path,
                    ' [ContactPerson] gets the initial empty string.
                    SupplierContPerson = If(IsDBNull(dtAddress.Rows(0).Item("SUC_PERSON")), " ", dtAddress.Rows(0).Item("SUC_PERSON"))
                Else
                    ' With no supplier name, every supplier placeholder is blanked so no marker
                    ' text reaches the print.
                    strReadHTML = strReadHTML.Replace("[CLIENTNAME]", " ")
                    strReadHTML = strReadHTML.Replace("[CLIENTADDRESS1]", " ")
                    strReadHTML = strReadHTML.Replace("[CLIENTADDRESS2]", " ")
                    strReadHTML = strReadHTML.Replace("[CLIENTADDRESS3]", " ")
                    strReadHTML = strReadHTML.Replace("[CLIENTADDRESS4]", " ")
                    strReadHTML = strReadHTML.Replace("[Telephone]", "")
                    strReadHTML = strReadHTML.Replace("[Fax]", "")
                    strReadHTML = strReadHTML.Replace("[SUPPLIERGSTIN]", "")
                    strReadHTML = strReadHTML.Replace("[SUPGSTIN]", "")
                    strReadHTML = strReadHTML.Replace("[SUPEMAIL]", "")
                    strReadHTML = strReadHTML.Replace("[SUPPAN]", "")
                End If

            Else
                If (Not (IsDBNull(dtPOMasterData.Rows(0).Item("SUC_NAME")))) Then
                    ' Without the full-address option, only the supplier name is printed, encoded
                    ' but not proper-cased. The address, contact and tax-id placeholders after
                    ' this If are blanked on both branches.
                    dtAddress = PharmacyStoreBLL.GetSupplier(Session("StoreCounter"), dtPOMasterData.Rows(0).Item("SUC_NAME"), "")

                    strReadHTML = strReadHTML.Replace("[CLIENTNAME]", HttpUtility.HtmlEncode(dtPOMasterData.Rows(0).Item("SUC_NAME").ToString.Replace("&", " & ")))


                Else
                    ' When there is no supplier name, the supplier section's style placeholder
                    ' becomes display:none, which hides it.
                    strReadHTML = strReadHTML.Replace("[displaySupAdd]", "display:none;")

                    strReadHTML = strReadHTML.Replace("[CLIENTNAME]", " ")

                End If

                strReadHTML = strReadHTML.Replace("[CLIENTADDRESS1]", " ")
                strReadHTML = strReadHTML.Replace("[CLIENTADDRESS2]", " ")
                strReadHTML = strReadHTML.Replace("[CLIENTADDRESS3]", " ")
                strReadHTML = strReadHTML.Replace("[CLIENTADDRESS4]", " ")
                strReadHTML = strReadHTML.Replace("[Telephone]", "")
                strReadHTML = strReadHTML.Replace("[Fax]", "")
                strReadHTML = strReadHTML.Replace("[SUPPLIERGSTIN]", "")
                strReadHTML = strReadHTML.Replace("[SUPGSTIN]", "")
                strReadHTML = strReadHTML.Replace("[SUPEMAIL]", "")
                strReadHTML = strReadHTML.Replace("[SUPPAN]", "")
            End If
            '''''''BILL ITEMS DATA ENDS
            strReadHTML = strReadHTML.Replace("[Store]", Session("CounterName"))
            ' [DrawInformation] receives the same item-table HTML as [Item List]. [ContactPerson]
            ' is filled last with the encoded contact, or "" when the full-address path did not
            ' set it.
            strReadHTML = strReadHTML.Replace("[DrawInformation]", strfinalHTML)
            strReadHTML = strReadHTML.Replace("[ContactPerson]", HttpUtility.HtmlEncode(SupplierContPerson))

            ' The result is assigned only here, after every replacement, so a caller gets either
            ' the complete page or Nothing.
            PurchaseOrderPrint8 = strReadHTML
        Catch ex As Exception
            ' Exceptions are written to the log with the method name, the message and the request
            ' URL, and they are not rethrown. Because the function result is never assigned on
            ' this path, it returns Nothing.
            gf.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")


        End Try
    End Function
#End Region



End Class
