' Builds a printable goods-receipt PDF with GST details for one receipt key and writes it straight
' into the HTTP response. It reads an HTML template from disk and parses its "[Item List]"
' print-table definition, which gives the column order, visibility, titles and styles. It then
' fills header placeholders from the receipt master row, the store and the supplier. Next it
' builds the item table row by row while adding up gross, discount, CGST, SGST, IGST and cess
' totals. Those totals fill the footer row and the summary placeholders. The finished HTML goes to
' PDFGenerator, and scripts are then run on the parent page to hide its loader.
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.PdfGenerator
Partial Class Store_StorePrint
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' PucSlno is the one key used for the master, detail and purchase-order lookups. The settings
    ''' table, the store table and the master table must each return at least one row, because row 0
    ''' is read directly. An empty result raises an exception, which ends in the Catch block with no
    ''' PDF. Session values "HoCode" and "StoreCounter" must already be set.
    ''' </summary>
    Public Sub GRNPrintingWithGSTformat(PucSlno As String)
        ' objGR parses the template and writes log entries; objPhyStr is reused for the detail,
        ' purchase-order and supplier lookups.
        Dim objGR As New GenFunction()
        Dim objPhyStr As New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL
        Dim dtSupp As New DataTable
        Dim strBuildString As New System.Text.StringBuilder

        ' Amount precision. It keeps the Integer default of 0 unless the settings give a positive
        ' HON_DECIMAL, so amounts then print with no decimal places.
        Dim intDecimal As Integer

        Dim objPrintTable As PrintTable
        Dim objPrintTableList As PrintTableList
        ' Running serial number shown in the "Sl#" column, so the first item row prints 1.
        Dim itemCount As Int32 = 0
        objPrintTableList = New PrintTableList()
        objPrintTable = New PrintTable()
        Dim dtPODet As New DataTable
        Try
            Dim strHTMLString As String = ""
            Dim bMain As Boolean
            ' Rates and MRP use this precision. It stays at 2 when HON_INVENTORYDECIMAL is null,
            ' zero or negative; for example, a setting of 3 prints a rate of 12.5 as 12.500.
            Dim intInventoryDecimal = 2
            Dim dtGenInfo As DataTable = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetInventorySettingsForHospital()
            ' Val turns a non-numeric setting into 0, so such a value leaves the default in place
            ' instead of raising.
            If IsDBNull(dtGenInfo.Rows(0)("HON_INVENTORYDECIMAL")) = False Then
                If Val(dtGenInfo.Rows(0)("HON_INVENTORYDECIMAL")) > 0 Then
                    intInventoryDecimal = dtGenInfo.Rows(0)("HON_INVENTORYDECIMAL")
                End If
            End If
            If IsDBNull(dtGenInfo.Rows(0)("HON_DECIMAL")) = False Then
                If Val(dtGenInfo.Rows(0)("HON_DECIMAL")) > 0 Then
                    intDecimal = dtGenInfo.Rows(0)("HON_DECIMAL")
                End If
            End If
            Dim strHTMLPath As String
            Dim objInfo As IO.StreamReader
            ' The template is read from the site root's PharmacyStore/html folder, so the file
            ' must be deployed with the site.
            strHTMLPath = Server.MapPath("~") & "/PharmacyStore/html/"

            Dim oFileInfo As New IO.FileInfo(strHTMLPath & "GRNPrintGSTformat.html")
            objInfo = oFileInfo.OpenText()
            ' The template text is HTML-decoded before parsing, so entity-encoded markers in the
            ' file become the literal bracketed placeholders that the Replace calls below look
            ' for.
            strHTMLString = Server.HtmlDecode(objInfo.ReadToEnd())
            objInfo.Close()
            ' The print-table list is parsed from the template string. The "[Item List]" entry
            ' supplies the Fields collection and the row and cell styles used for every header,
            ' item and footer cell below.
            objPrintTableList = objGR.GetPrintTable(strHTMLString)
            objPrintTable = objPrintTableList.GetPrintTable("[Item List]")

            bMain = HospitalInformationIncReport(strHTMLString, "P")

            Dim storeDetailinfo As New DataTable
            Dim strStore As String = ""
            Dim dtGRNMasterInfo As New DataTable
            Dim dtGRNdetailInfo As New DataTable
            ' The store description fills [StoreName] in proper case. When PSC_DESC is null, the
            ' placeholder is replaced with an empty string.
            storeDetailinfo = New PharmacyStoreBLL().GetStore(Session("HoCode"), Session("StoreCounter"), "", "")
            If IsDBNull(storeDetailinfo.Rows(0)("PSC_DESC")) = False Then
                strStore = StrConv(storeDetailinfo.Rows(0)("PSC_DESC"), VbStrConv.ProperCase)
            End If

            strHTMLString = strHTMLString.Replace("[StoreName]", strStore)
            dtGRNMasterInfo = New PharmacyStoreBLL().GetSavedGRNmasterInfo(PucSlno)
            dtGRNdetailInfo = objPhyStr.GetSavedGRNdetailInfo(PucSlno)
            dtPODet = objPhyStr.GetPODetailsfromPOPrint(PucSlno)
            ' Every header placeholder below is filled only when the master table has rows. A null
            ' column replaces its placeholder with an empty string or a space, so no raw bracket
            ' text is left for those fields.
            If Not IsNothing(dtGRNMasterInfo) And dtGRNMasterInfo.Rows.Count > 0 Then
                If Not (IsDBNull(dtGRNMasterInfo.Rows(0)("PUD_RECDATE"))) Then
                    ' GetDateString with "dd/MM/yyyy" keeps the printed date layout fixed whatever
                    ' the server culture is.
                    strHTMLString = strHTMLString.Replace("[RecDate]", StrConv(New GenFunction().GetDateString(CDate(dtGRNMasterInfo.Rows(0)("PUD_RECDATE")), "dd/MM/yyyy"), VbStrConv.ProperCase))
                End If
                If Not (IsDBNull(dtGRNMasterInfo.Rows(0)("PUC_BILLNO"))) Then
                    strHTMLString = strHTMLString.Replace("[BillNo]", dtGRNMasterInfo.Rows(0)("PUC_BILLNO"))
                Else
                    strHTMLString = strHTMLString.Replace("[BillNo]", "")
                End If
                If Not IsDBNull(dtGRNMasterInfo.Rows(0)("PUD_BILLDATE")) Then
                    strHTMLString = strHTMLString.Replace("[BillDate]", StrConv(New GenFunction().GetDateString(CDate(dtGRNMasterInfo.Rows(0)("PUD_BILLDATE")), "dd/MM/yyyy"), VbStrConv.ProperCase))
                Else
                    strHTMLString = strHTMLString.Replace("[BillDate]", "")
                End If
                If Not IsDBNull(dtGRNMasterInfo.Rows(0)("PU_NO")) Then
                    strHTMLString = strHTMLString.Replace("[DocNo]", StrConv(dtGRNMasterInfo.Rows(0)("PU_NO"), VbStrConv.ProperCase))
                Else
                    strHTMLString = strHTMLString.Replace("[DocNo]", "")
                End If
                If Not IsDBNull(dtGRNMasterInfo.Rows(0)("PUD_DATE")) Then
                    strHTMLString = strHTMLString.Replace("[Date]", StrConv(New GenFunction().GetDateString(CDate(dtGRNMasterInfo.Rows(0)("PUD_DATE")), "dd/MM/yyyy"), VbStrConv.ProperCase))
                Else
                    strHTMLString = strHTMLString.Replace("[Date]", "")
                End If
                If Not IsDBNull(dtGRNMasterInfo.Rows(0)("PUC_DESC")) Then
                    strHTMLString = strHTMLString.Replace("[Description]", dtGRNMasterInfo.Rows(0)("PUC_DESC"))
                Else
                    strHTMLString = strHTMLString.Replace("[Description]", "")
                End If
                If Not IsDBNull(dtGRNMasterInfo.Rows(0)("PUC_TYPE")) Then
                    ' Any non-null PUC_TYPE other than "C" prints as Credit.
                    If dtGRNMasterInfo.Rows(0)("PUC_TYPE") = "C" Then
                        strHTMLString = strHTMLString.Replace("[Type]", StrConv("Cash", VbStrConv.ProperCase))
                    Else
                        strHTMLString = strHTMLString.Replace("[Type]", StrConv("Credit", VbStrConv.ProperCase))
                    End If
                Else
                    strHTMLString = strHTMLString.Replace("[Type]", "")
                End If
                If Not IsDBNull(dtGRNMasterInfo.Rows(0)("SU_CODE")) Then
                    ' The supplier is looked up by the master's SU_CODE within the current store
                    ' counter.
                    dtSupp = objPhyStr.GetSupplier(Session("StoreCounter"), dtGRNMasterInfo.Rows(0)("SU_CODE"), "T")
                    If Not IsDBNull(dtSupp.Rows(0)("SUC_NAME")) Then
                        ' Each "&" is padded with spaces before proper-casing. A null part becomes
                        ' a single space, so the placeholder is still replaced.
                        strHTMLString = strHTMLString.Replace("[CLIENTNAME]", StrConv((If(IsDBNull(dtSupp.Rows(0)("SUC_NAME")), " ", dtSupp.Rows(0)("SUC_NAME").ToString().Replace("&", " & "))), VbStrConv.ProperCase))
                        strHTMLString = strHTMLString.Replace("[CLIENTADDRESS1]", StrConv((If(IsDBNull(dtSupp.Rows(0)("SUC_ADD1")), " ", dtSupp.Rows(0)("SUC_ADD1").ToString().Replace("&", " & "))), VbStrConv.ProperCase))
                        strHTMLString = strHTMLString.Replace("[CLIENTADDRESS2]", StrConv((If(IsDBNull(dtSupp.Rows(0)("SUC_ADD2")), " ", ", " & dtSupp.Rows(0)("SUC_ADD2").ToString().Replace("&", " & "))), VbStrConv.ProperCase))
                        strHTMLString = strHTMLString.Replace("[CLIENTADDRESS3]", StrConv(If(IsDBNull(dtSupp.Rows(0)("SUC_ADD3")), " ", ", " & dtSupp.Rows(0)("SUC_ADD3").ToString().Replace("&", " & ")), VbStrConv.ProperCase))
                        strHTMLString = strHTMLString.Replace("[CLIENTADDRESS4]", StrConv(If(IsDBNull(dtSupp.Rows(0)("SUC_ADD4")), " ", ", " & dtSupp.Rows(0)("SUC_ADD4").ToString().Replace("&", " & ")), VbStrConv.ProperCase))
                        strHTMLString = strHTMLString.Replace("[SUPPLIERGSTIN]", If(IsDBNull(dtSupp.Rows(0)("SUC_GSTIN")), " ", dtSupp.Rows(0)("SUC_GSTIN")))
                    Else
                        strHTMLString = strHTMLString.Replace("[CLIENTNAME]", " ")
                        strHTMLString = strHTMLString.Replace("[CLIENTADDRESS1]", " ")
                        strHTMLString = strHTMLString.Replace("[CLIENTADDRESS2]", " ")
                        strHTMLString = strHTMLString.Replace("[CLIENTADDRESS3]", " ")
                        strHTMLString = strHTMLString.Replace("[CLIENTADDRESS4]", " ")
                        strHTMLString = strHTMLString.Replace("[SUPPLIERGSTIN]", "")
                    End If
                End If
            End If
            ' Counts master rows flagged PDC_IGSTBILL='Y'. Any such row switches the whole table
            ' to IGST columns and hides the CGST and SGST columns; a count of zero does the
            ' reverse. The header, item and footer loops all test this same count, so their cells
            ' stay aligned.
            Dim iCountIGSTVal As Integer = dtGRNMasterInfo.Select("PDC_IGSTBILL='Y'").Count
            strBuildString.AppendLine("<table id='tblproList'  cellspacing='0' cellpadding='0' style='" & objPrintTable.TableStyle & "'>")
            strBuildString.AppendLine("<thead>")
            strBuildString.AppendLine("      <tr style='" & objPrintTable.HeaderRowStyle & "' >")

            For Each fld As PrintField In objPrintTable.Fields
                If fld.Visible = True Then
                    ' A title containing "||" is a stacked column. The title is split and each
                    ' piece is wrapped in its own span so that the pieces stack inside one header
                    ' cell.
                    If fld.Title.Contains("||") Then
                        Dim fldtitle1 = ""
                        ' Splitting on the single '|' character turns "Batch||Expiry" into three
                        ' pieces, with an empty one in the middle. The header therefore reads
                        ' "<span>Batch</span> <span></span> <span>Expiry</span> ".
                        Dim ary1() As String = fld.Title.Split(New Char() {"|"c})
                        For icount As Integer = 0 To ary1.Length - 1
                            If fldtitle1 <> "" Then
                                fldtitle1 = fldtitle1 & "<span>" & ary1(icount).ToString & "</span> "
                            Else
                                fldtitle1 = "<span>" & ary1(icount).ToString & "</span> "
                            End If
                        Next
                        ' For stacked tax columns, the Id is matched rather than the title, so a
                        ' template can rename the title without changing which bill type shows the
                        ' column.
                        Select Case fld.Id
                            Case "IGST||IGST%"
                                If iCountIGSTVal > 0 Then
                                    strBuildString.AppendLine("        <th style='" + fld.HeaderStyle + objPrintTable.HeaderDefaultCellStyle & "'><p>" + fldtitle1 + "</p></th>")
                                End If
                            Case "CGST||CGST%"
                                If iCountIGSTVal = 0 Then
                                    strBuildString.AppendLine("        <th style='" + fld.HeaderStyle + objPrintTable.HeaderDefaultCellStyle & "'>" + fldtitle1 + "</th>")
                                End If
                            Case "SGST||SGST%"
                                If iCountIGSTVal = 0 Then
                                    strBuildString.AppendLine("        <th style='" + fld.HeaderStyle + objPrintTable.HeaderDefaultCellStyle & "'>" + fldtitle1 + "</th>")
                                End If
                            Case Else
                                strBuildString.AppendLine("        <th style='" + fld.HeaderStyle + objPrintTable.HeaderDefaultCellStyle & "'>" + fldtitle1 + "</th>")
                        End Select

                    Else
                        ' Single-value tax columns follow the same rule: IGST and IGST% appear
                        ' only on IGST bills, and the four CGST/SGST columns only otherwise. Every
                        ' other visible field always gets a header cell.
                        Select Case fld.Id
                            Case "IGST", "IGST%"
                                If iCountIGSTVal > 0 Then
                                    strBuildString.AppendLine("        <th style='" + fld.HeaderStyle + objPrintTable.HeaderDefaultCellStyle & "'>" & fld.Title & "</th>")
                                End If
                            Case "CGST"
                                If iCountIGSTVal = 0 Then
                                    strBuildString.AppendLine("        <th style='" + fld.HeaderStyle + objPrintTable.HeaderDefaultCellStyle & "'>" & fld.Title & "</th>")
                                End If
                            Case "CGST%"
                                If iCountIGSTVal = 0 Then
                                    strBuildString.AppendLine("        <th style='" + fld.HeaderStyle + objPrintTable.HeaderDefaultCellStyle & "'>" & fld.Title & "</th>")
                                End If
                            Case "SGST"
                                If iCountIGSTVal = 0 Then
                                    strBuildString.AppendLine("        <th style='" + fld.HeaderStyle + objPrintTable.HeaderDefaultCellStyle & "'>" & fld.Title & "</th>")
                                End If
                            Case "SGST%"
                                If iCountIGSTVal = 0 Then
                                    strBuildString.AppendLine("        <th style='" + fld.HeaderStyle + objPrintTable.HeaderDefaultCellStyle & "'>" & fld.Title & "</th>")
                                End If

                            Case Else
                                strBuildString.AppendLine("        <th style='" + fld.HeaderStyle + objPrintTable.HeaderDefaultCellStyle & "'>" & fld.Title & "</th>")
                        End Select

                    End If
                End If
            Next
            strBuildString.AppendLine("      </tr>")
            strBuildString.AppendLine("     </thead>")
            strBuildString.AppendLine("     <tbody>")
            ' Bill-wide accumulators. dGross is the sum of qty × rate − discount; dGST is the sum
            ' of whichever tax amounts apply to the bill type. Both feed the footer, the summary
            ' placeholders and the net amount.
            Dim dGross As Double = 0
            Dim dGST As Double = 0
            ' Comma-joined lists of purchase-order and receipt numbers and their dates, gathered
            ' across all item rows without duplicates.
            Dim strPONo As String = ""
            Dim strGRNNo As String = ""
            Dim dQtyTot As Double = 0
            Dim dFreeTot As Double = 0
            Dim strPODate As String = ""
            Dim strGRNDate As String = ""
            Dim dTotalCGST As Double = 0
            Dim dTotalSGST As Double = 0
            Dim dTotalIGST As Double = 0
            Dim dTotalDiscount As Double = 0
            Dim dTotalCESSAmount As Double = 0
            Dim dNetAmount As Double = 0
            ' One table row per detail record. With no detail rows the table has only its header
            ' and footer, and every total stays 0.
            For iCount = 0 To dtGRNdetailInfo.Rows.Count - 1
                Dim dQty As Double = 0
                Dim dFree As Double = 0
                Dim dMrp As Double = 0
                Dim dDiscount As Double = 0
                Dim dRate As Double = 0
                Dim dCessAmount As Double = 0
                Dim dOtherchargeAmount As Double = 0
                ' Tax on this row only. It is reset for each item and shown in the row's "GST" and
                ' "Amount" cells.
                Dim dTotalGSTAmount As Double = 0
                itemCount = itemCount + 1
                Dim strFreeType As String = If(IsDBNull(dtGRNdetailInfo.Rows(iCount)("ITC_FRETYPE")), "N", dtGRNdetailInfo.Rows(iCount)("ITC_FRETYPE").ToString())
                Dim strQtyType As String
                ' Null quantity, free quantity, discount and rate count as 0, so they add nothing
                ' to the totals.
                dQty = If(IsDBNull(dtGRNdetailInfo.Rows(iCount)("pdn_qty")), 0, dtGRNdetailInfo.Rows(iCount)("pdn_qty"))
                dFree = If(IsDBNull(dtGRNdetailInfo.Rows(iCount)("pdn_free")), 0, dtGRNdetailInfo.Rows(iCount)("pdn_free"))
                strQtyType = If(IsDBNull(dtGRNdetailInfo.Rows(iCount)("PURTYPE")), "N", dtGRNdetailInfo.Rows(iCount)("PURTYPE").ToString())
                dDiscount = If(IsDBNull(dtGRNdetailInfo.Rows(iCount)("pdn_disamt")), 0, dtGRNdetailInfo.Rows(iCount)("pdn_disamt"))
                Dim dtLast3purchase As New DataTable
                dtLast3purchase = New PharmacyStoreBLL().GetlastThreePurchaseDetailsGRN(dtGRNdetailInfo.Rows(iCount)("IT_CODE"), True)

                dRate = If(IsDBNull(dtGRNdetailInfo.Rows(iCount)("pdn_rate")), 0, dtGRNdetailInfo.Rows(iCount)("pdn_rate"))
                ' Taxable value of the row. For example, 10 × 5.50 − 5.00 adds 50.00 to the gross.
                dGross = dGross + ((dQty * dRate) - dDiscount)
                dQtyTot = dQtyTot + dQty
                dFreeTot = dFreeTot + dFree
                dTotalDiscount = dTotalDiscount + dDiscount

                ' The bill type is read from master row 0 for every item. "N" adds CGST and SGST,
                ' "Y" adds IGST, and any other value adds no tax to the totals.
                If dtGRNMasterInfo.Rows(0)("PDC_IGSTBILL").ToString() = "N" Then
                    If Not IsDBNull(dtGRNdetailInfo.Rows(iCount)("PDN_CGSTAMT")) Then
                        dGST = dGST + Val(dtGRNdetailInfo.Rows(iCount)("PDN_CGSTAMT"))
                        dTotalGSTAmount = dTotalGSTAmount + Val(dtGRNdetailInfo.Rows(iCount)("PDN_CGSTAMT"))
                        dTotalCGST = dTotalCGST + Val(dtGRNdetailInfo.Rows(iCount)("PDN_CGSTAMT"))
                    End If
                    If Not IsDBNull(dtGRNdetailInfo.Rows(iCount)("PDN_SGSTAMT")) Then
                        dGST = dGST + Val(dtGRNdetailInfo.Rows(iCount)("PDN_SGSTAMT"))
                        dTotalGSTAmount = dTotalGSTAmount + Val(dtGRNdetailInfo.Rows(iCount)("PDN_SGSTAMT"))
                        dTotalSGST = dTotalSGST + Val(dtGRNdetailInfo.Rows(iCount)("PDN_SGSTAMT"))
                    End If

                End If
                ' Cess is read through ToString and Val, so a null PUN_CESS counts as 0. Cess is
                ' added whatever the bill type.
                dTotalCESSAmount = dTotalCESSAmount + Val(dtGRNdetailInfo.Rows(iCount)("PUN_CESS").ToString())
                If dtGRNMasterInfo.Rows(0)("PDC_IGSTBILL").ToString() = "Y" Then
                    If Not IsDBNull(dtGRNdetailInfo.Rows(iCount)("PDN_IGSTAMT")) Then
                        dGST = dGST + Val(dtGRNdetailInfo.Rows(iCount)("PDN_IGSTAMT"))
                        dTotalGSTAmount = dTotalGSTAmount + Val(dtGRNdetailInfo.Rows(iCount)("PDN_IGSTAMT"))
                        dTotalIGST = dTotalIGST + Val(dtGRNdetailInfo.Rows(iCount)("PDN_IGSTAMT"))
                    End If
                End If

                ' Cells are written in the order of objPrintTable.Fields, and invisible fields are
                ' skipped, so the template alone decides the column layout.
                strBuildString.AppendLine("      <tr  style='" + objPrintTable.ItemRowStyle + "'>")

                For Each fld As PrintField In objPrintTable.Fields
                    If fld.Visible = True Then
                        'Display column values
                        Select Case fld.Id
                            Case "Sl#"
                                strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & itemCount & "</td>")
                            Case "Description"
                                ' Item text gets the same ampersand spacing and proper-casing as
                                ' the supplier name.
                                strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & StrConv(dtGRNdetailInfo.Rows(iCount)("ITC_DESC").ToString().Replace("&", " & "), VbStrConv.ProperCase) & "</td>")
                            Case "ItemCode"
                                strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & StrConv((dtGRNdetailInfo.Rows(iCount)("ITC_ALIAS").ToString().Replace("&", " & ")), VbStrConv.ProperCase) & "</td>")
                            Case "HSNCode"
                                strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & StrConv(dtGRNdetailInfo.Rows(iCount)("HSNCode").ToString(), VbStrConv.ProperCase) & "</td>")
                            Case "Batch"
                                strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & IIf(IsDBNull(dtGRNdetailInfo.Rows(iCount)("itc_batchno")), "", dtGRNdetailInfo.Rows(iCount)("itc_batchno").ToString()) & "</td>")
                            Case "ExpiryDate"
                                strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtGRNdetailInfo.Rows(iCount)("ITD_EXPDATE")), "", New GenFunction().GetDateString(CDate(dtGRNdetailInfo.Rows(iCount)("ITD_EXPDATE")), "dd/MM/yyyy")) & "</td>")
                            Case "Qty"
                                Select Case strQtyType
                                    Case "B"
                                        strQtyType = " Box"
                                    Case "P"
                                        strQtyType = " Pack"
                                    Case Else
                                        strQtyType = " No"
                                End Select
                                ' The cell shows the raw stored quantity with no unit suffix and
                                ' no decimal formatting.
                                strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtGRNdetailInfo.Rows(iCount)("pdn_qty")), "0", dtGRNdetailInfo.Rows(iCount)("pdn_qty")) & "</td>")
                            Case "Free"
                                Select Case strFreeType
                                    Case "B"
                                        strFreeType = " Box"
                                    Case "P"
                                        strFreeType = " Pack"
                                    Case Else
                                        strFreeType = " No"
                                End Select
                                ' Free quantity prints as stored when it is positive. A null, zero
                                ' or non-numeric value prints "0".
                                If Not IsDBNull(dtGRNdetailInfo.Rows(iCount)("pdn_free")) Then
                                    If Val(dtGRNdetailInfo.Rows(iCount)("pdn_free")) > 0 Then
                                        strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtGRNdetailInfo.Rows(iCount)("pdn_free")), "0", dtGRNdetailInfo.Rows(iCount)("pdn_free")) & "</td>")
                                    Else
                                        strBuildString.AppendLine("<td style='" + fld.ItemStyle & objPrintTable.ItemDefaultCellStyle & "'>0</td>")
                                    End If
                                Else
                                    strBuildString.AppendLine("<td style='" + fld.ItemStyle & objPrintTable.ItemDefaultCellStyle & "'>0</td>")
                                End If
                            Case "Discount"
                                ' The discount amount uses the amount precision, and the discount
                                ' percent below uses it too.
                                strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dDiscount, intDecimal, , , False) & "</td>")
                            Case "Discount%"
                                strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtGRNdetailInfo.Rows(iCount)("pdn_disper")), "", FormatNumber(CDbl(dtGRNdetailInfo.Rows(iCount)("pdn_disper")), intDecimal, , , False)) & "</td>")
                            Case "PurchaseRate"
                                ' Rate, MRP and original MRP use the inventory precision instead
                                ' of the amount precision.
                                strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtGRNdetailInfo.Rows(iCount)("pdn_rate")), "", FormatNumber(CDbl(dtGRNdetailInfo.Rows(iCount)("pdn_rate")), intInventoryDecimal, , , False)) & "</td>")
                            Case "MRP"
                                strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtGRNdetailInfo.Rows(iCount)("itn_mrp")), "", FormatNumber(CDbl(dtGRNdetailInfo.Rows(iCount)("itn_mrp")), intInventoryDecimal, , , False)) & "</td>")
                            Case "OriginalMRP"
                                strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtGRNdetailInfo.Rows(iCount)("ITN_ORIGINALMRP")), "", FormatNumber(CDbl(dtGRNdetailInfo.Rows(iCount)("ITN_ORIGINALMRP")), intInventoryDecimal, , , False)) & "</td>")
                            Case "Taxable Amount"
                                'Taxable Amount = ((Pur . Rate * Qty) - Discount)
                                strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & FormatNumber((dQty * dRate - dDiscount), intDecimal, , , False) & "</td>")
                            Case "CGST"
                                If iCountIGSTVal = 0 Then
                                    ' The amount is passed through CDbl without a null check. It
                                    ' is reached only when the IGST count is zero, matching the
                                    ' header.
                                    strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(CDbl(dtGRNdetailInfo.Rows(iCount)("PDN_CGSTAMT")), intDecimal, , , False) & "</td>")
                                End If
                            Case "CGST%"
                                If iCountIGSTVal = 0 Then
                                    strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(CDbl(dtGRNdetailInfo.Rows(iCount)("PDN_CGSTPER")), intDecimal, , , False) & "</td>")
                                End If
                            Case "SGST"
                                If iCountIGSTVal = 0 Then
                                    strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(CDbl(dtGRNdetailInfo.Rows(iCount)("PDN_SGSTAMT")), intDecimal, , , False) & "</td>")
                                End If
                            Case "SGST%"
                                If iCountIGSTVal = 0 Then
                                    strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(CDbl(dtGRNdetailInfo.Rows(iCount)("PDN_SGSTPER")), intDecimal, , , False) & "</td>")
                                End If
                            Case "IGST"
                                If iCountIGSTVal > 0 Then
                                    strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(CDbl(dtGRNdetailInfo.Rows(iCount)("PDN_IGSTAMT")), intDecimal, , , False) & "</td>")
                                End If
                            Case "IGST%"
                                If iCountIGSTVal > 0 Then
                                    strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(CDbl(dtGRNdetailInfo.Rows(iCount)("PDN_IGSTPER")), intDecimal, , , False) & "</td>")
                                End If
                            Case "CESS"
                                strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(Val(dtGRNdetailInfo.Rows(iCount)("PUN_CESS").ToString()), intDecimal, , , False) & "</td>")
                            Case "Amount"
                                ' Row total = taxable value + row tax + cess. For example, 50.00
                                ' taxable, 3.00 CGST, 3.00 SGST and 0.50 cess print 56.50.
                                strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dQty * dRate - dDiscount + dTotalGSTAmount + Val(dtGRNdetailInfo.Rows(iCount)("PUN_CESS").ToString()), intDecimal, , , False) & "</td>")
                            Case "GST"
                                strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(dTotalGSTAmount, intDecimal, , , False) & "</td>")

                            Case Else
                                ' A stacked Id such as "Batch||ExpiryDate" fills one cell with
                                ' several values. Each recognised part is formatted as in its own
                                ' column and wrapped in a span. Empty parts, unknown parts and
                                ' "Taxable Amount" produce nothing.
                                If fld.Id.Contains("||") Then
                                    Dim featureText1 = ""
                                    Dim featureText = ""
                                    Dim ary As String() = fld.Id.Split(New Char() {"|"c})
                                    For iPart As Integer = 0 To ary.Length - 1
                                        featureText = ""
                                        Select Case (ary(iPart).ToString)
                                            Case "HSNCode"
                                                featureText = StrConv(dtGRNdetailInfo.Rows(iCount)("HSNCode").ToString(), VbStrConv.ProperCase)
                                            Case "ItemCode"
                                                featureText = StrConv((dtGRNdetailInfo.Rows(iCount)("ITC_ALIAS").ToString()), VbStrConv.ProperCase)
                                            Case "Batch"
                                                featureText = IIf(IsDBNull(dtGRNdetailInfo.Rows(iCount)("itc_batchno")), "", dtGRNdetailInfo.Rows(iCount)("itc_batchno").ToString())
                                            Case "ExpiryDate"
                                                featureText = If(IsDBNull(dtGRNdetailInfo.Rows(iCount)("ITD_EXPDATE")), "", New GenFunction().GetDateString(CDate(dtGRNdetailInfo.Rows(iCount)("ITD_EXPDATE")), "dd/MM/yyyy"))
                                            Case "Qty"
                                                featureText = If(IsDBNull(dtGRNdetailInfo.Rows(iCount)("pdn_qty")), "", dtGRNdetailInfo.Rows(iCount)("pdn_qty"))
                                            Case "Free"
                                                featureText = If(IsDBNull(dtGRNdetailInfo.Rows(iCount)("pdn_free")), "", dtGRNdetailInfo.Rows(iCount)("pdn_free"))
                                            Case "Discount"
                                                ' Inside stacked cells the discount amount uses the
                                                ' inventory precision, unlike the amount precision
                                                ' of the single "Discount" column.
                                                featureText = FormatNumber(dDiscount, intInventoryDecimal, , , False)
                                            Case "Discount%"
                                                featureText = If(IsDBNull(dtGRNdetailInfo.Rows(iCount)("pdn_disper")), "", FormatNumber(CDbl(dtGRNdetailInfo.Rows(iCount)("pdn_disper")), intDecimal, , , False))
                                            Case "PurchaseRate"
                                                featureText = If(IsDBNull(dtGRNdetailInfo.Rows(iCount)("pdn_rate")), "", FormatNumber(CDbl(dtGRNdetailInfo.Rows(iCount)("pdn_rate")), intInventoryDecimal, , , False))
                                            Case "MRP"
                                                featureText = If(IsDBNull(dtGRNdetailInfo.Rows(iCount)("itn_mrp")), "", FormatNumber(CDbl(dtGRNdetailInfo.Rows(iCount)("itn_mrp")), intInventoryDecimal, , , False))
                                            Case "OriginalMRP"
                                                ' Original MRP inside a stacked cell is fixed at two
                                                ' decimal places.
                                                featureText = If(IsDBNull(dtGRNdetailInfo.Rows(iCount)("ITN_ORIGINALMRP")), "", FormatNumber(CDbl(dtGRNdetailInfo.Rows(iCount)("ITN_ORIGINALMRP")), 2, , , False))
                                            Case "Taxable Amount"
                                                Exit Select
                                            Case "CGST"
                                                ' Tax parts obey the same bill-type rule, so a
                                                ' stacked tax cell on the wrong bill type ends up
                                                ' empty.
                                                If iCountIGSTVal = 0 Then
                                                    featureText = FormatNumber(CDbl(dtGRNdetailInfo.Rows(iCount)("PDN_CGSTAMT")), intDecimal, , , False)
                                                End If
                                            Case "CGST%"
                                                If iCountIGSTVal = 0 Then
                                                    featureText = FormatNumber(CDbl(dtGRNdetailInfo.Rows(iCount)("PDN_CGSTPER")), intDecimal, , , False)
                                                End If
                                            Case "SGST"
                                                If iCountIGSTVal = 0 Then
                                                    featureText = FormatNumber(CDbl(dtGRNdetailInfo.Rows(iCount)("PDN_SGSTAMT")), intDecimal, , , False)
                                                End If
                                            Case "SGST%"
                                                If iCountIGSTVal = 0 Then
                                                    featureText = FormatNumber(CDbl(dtGRNdetailInfo.Rows(iCount)("PDN_SGSTPER")), intDecimal, , , False)
                                                End If
                                            Case "IGST"
                                                If iCountIGSTVal > 0 Then
                                                    featureText = FormatNumber(CDbl(dtGRNdetailInfo.Rows(iCount)("PDN_IGSTAMT")), intDecimal, , , False)
                                                End If
                                            Case "IGST%"
                                                If iCountIGSTVal > 0 Then
                                                    featureText = FormatNumber(CDbl(dtGRNdetailInfo.Rows(iCount)("PDN_IGSTPER")), intDecimal, , , False)
                                                End If
                                        End Select
                                        ' Empty parts are skipped, so the cell holds only the
                                        ' values that exist, with no blank spans.
                                        If featureText <> "" Then
                                            If featureText1 <> "" Then
                                                featureText1 = featureText1 & "<span>" & featureText & "</span> "
                                            Else
                                                featureText1 = "<span>" & featureText & "</span> "
                                            End If
                                        End If
                                    Next
                                    ' If every part of a combined tax field that the header left out
                                    ' is empty, no cell is written; any other field gets its cell.
                                    If featureText1 <> "" OrElse (fld.Id <> "IGST||IGST%" AndAlso fld.Id <> "CGST||CGST%" AndAlso fld.Id <> "SGST||SGST%") Then
                                        strBuildString.AppendLine("<td style='" + fld.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'><p>" + featureText1 + "</p></td>")
                                    End If
                                End If
                        End Select

                    End If
                Next

                strBuildString.AppendLine("      </tr>")

                If (Not IsDBNull(dtGRNdetailInfo.Rows(iCount)("GR_NO"))) Then
                    ' A GRN number already in the joined list is not added again.
                    If (Not strGRNNo.Split(","c).Contains(dtGRNdetailInfo.Rows(iCount)("GR_NO").ToString())) Then
                        ' IIf adds the comma only after the first number, so the list reads like
                        ' "12,15".
                        strGRNNo = strGRNNo + IIf(strGRNNo = "", "", ",") + dtGRNdetailInfo.Rows(iCount)("GR_NO").ToString()
                    End If
                End If
                If (Not IsDBNull(dtGRNdetailInfo.Rows(iCount)("GR_NO"))) Then
                    ' The date list holds "GRNo-GRDate" entries joined by commas, each entry
                    ' once. GR_DATE is turned to text with the current culture's default format.
                    If (Not strGRNDate.Split(","c).Contains(dtGRNdetailInfo.Rows(iCount)("GR_NO").ToString() + "-" + dtGRNdetailInfo.Rows(iCount)("GR_DATE").ToString())) Then
                        If strGRNDate <> "" Then
                            strGRNDate = strGRNDate + ","
                        End If
                        strGRNDate = strGRNDate + dtGRNdetailInfo.Rows(iCount)("GR_NO").ToString() + "-" + dtGRNdetailInfo.Rows(iCount)("GR_DATE").ToString()
                    End If
                End If

                ' Purchase orders are matched to this item by IT_CODE and PDC_TYPE in the
                ' DataTable filter. Every matching row adds its number, and its "PO_No-Poddate"
                ' entry, once.
                If dtPODet IsNot Nothing Then
                    If dtPODet.Rows.Count > 0 Then
                        Dim drExp As DataRow() = dtPODet.[Select]("IT_CODE='" & dtGRNdetailInfo.Rows(iCount)("IT_CODE") & "' AND PDC_TYPE='" & dtGRNdetailInfo.Rows(iCount)("PDC_TYPE") & "'")
                        For Each drw As DataRow In drExp
                            If Not IsDBNull(drw("PO_No")) Then

                                If (Not strPONo.Split(","c).Contains(drw("PO_No").ToString())) Then
                                    ' This uses the same duplicate check as the receipt list: the
                                    ' joined string is split on commas and searched before
                                    ' appending.
                                    strPONo = strPONo + IIf(strPONo = "", "", ",") + drw("PO_No").ToString()
                                End If
                                If (Not strPODate.Split(","c).Contains(drw("PO_No").ToString() + "-" + drw("Poddate").ToString())) Then
                                    If strPODate <> "" Then
                                        strPODate = strPODate + ","
                                    End If
                                    ' Poddate is turned to text with the current culture's default
                                    ' format, as GR_DATE is above.
                                    strPODate = strPODate + drw("PO_No").ToString() + "-" + drw("Poddate").ToString()
                                End If

                            End If
                        Next
                    End If
                End If
            Next

            ' The footer row is written after the tbody closes, and its cells follow the same
            ' field order and visibility rules as the header.
            strBuildString.AppendLine("     </tbody>")
            'Display column footer price properties
            strBuildString.AppendLine("      <tr  style='" + objPrintTable.FooterRowStyle + "'>")
            For Each fld As PrintField In objPrintTable.Fields
                If fld.Visible = True Then
                    Select Case fld.Id
                        ' The "Total" label goes under the expiry-date column, either alone or
                        ' stacked with Batch. A template without either column shows no label.
                        Case "ExpiryDate"
                            strBuildString.AppendLine("<td style='" + fld.FooterStyle + objPrintTable.FooterDefaultCellStyle & "'  >Total</td>")
                        Case "Batch||ExpiryDate"
                            strBuildString.AppendLine("<td style='" + fld.FooterStyle + objPrintTable.FooterDefaultCellStyle & "'  >Total</td>")
                        Case "Amount"
                            ' This footer total equals the sum of the row "Amount" cells. It omits
                            ' the no-grouping argument, so it uses the default digit grouping,
                            ' unlike most other footer cells.
                            strBuildString.AppendLine("<td style='" + fld.FooterStyle + objPrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(dGross + dGST + dTotalCESSAmount, intDecimal) & "</td>")
                        Case "Qty"
                            ' Quantity totals print as plain Double text with no decimal
                            ' formatting.
                            strBuildString.AppendLine("<td style='" + fld.FooterStyle + objPrintTable.FooterDefaultCellStyle & "'>" & dQtyTot & "</td>")
                        Case "Free"
                            strBuildString.AppendLine("<td style='" + fld.FooterStyle + objPrintTable.FooterDefaultCellStyle & "'>" & dFreeTot & "</td>")
                        Case "GST"
                            strBuildString.AppendLine("<td style='" + fld.FooterStyle + objPrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(dGST, intDecimal, , , False) & "</td>")
                        Case "Discount"
                            strBuildString.AppendLine("<td style='" + fld.FooterStyle + objPrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(dTotalDiscount, intDecimal, , , False) & "</td>")
                        ' Stacked tax columns carry the bill-wide tax totals. The single
                        ' tax-amount and tax-percent columns get empty footer cells instead.
                        Case "CGST||CGST%"
                            If iCountIGSTVal = 0 Then
                                strBuildString.AppendLine("<td style='" + fld.FooterStyle + objPrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(dTotalCGST, intDecimal, , , False) & "</td>")
                            End If
                        Case "SGST||SGST%"
                            If iCountIGSTVal = 0 Then
                                strBuildString.AppendLine("<td style='" + fld.FooterStyle + objPrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(dTotalSGST, intDecimal, , , False) & "</td>")
                            End If
                        Case "IGST||IGST%"
                            If iCountIGSTVal > 0 Then
                                strBuildString.AppendLine("<td style='" + fld.FooterStyle + objPrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(dTotalIGST, intDecimal, , , False) & "</td>")
                            End If

                        Case "CESS"
                            strBuildString.AppendLine("<td style='" + fld.FooterStyle + objPrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(dTotalCESSAmount, intDecimal, , , False) & "</td>")
                        Case "CGST", "CGST%", "SGST", "SGST%"
                            If iCountIGSTVal = 0 Then
                                strBuildString.AppendLine("<td style='" + fld.FooterStyle + objPrintTable.FooterDefaultCellStyle & "'></td>")
                            End If
                        Case "IGST", "IGST%"
                            If iCountIGSTVal > 0 Then
                                strBuildString.AppendLine("<td style='" + fld.FooterStyle + objPrintTable.FooterDefaultCellStyle & "'></td>")
                            End If
                        Case Else
                            strBuildString.AppendLine("<td style='" + fld.FooterStyle + objPrintTable.FooterDefaultCellStyle & "'></td>")

                    End Select
                End If
            Next

            strBuildString.AppendLine("      </tr>")

            strBuildString.AppendLine("     </table >")
            ' Net = gross + tax + cess + PUN_OTHRAMT − cash discount. For example, 1000 + 120 + 10
            ' + 20 − 30 = 1120.
            dNetAmount = dGross + dGST + dTotalCESSAmount
            If Not IsDBNull(dtGRNMasterInfo.Rows(0)("PUN_OTHRAMT")) Then
                dNetAmount = dNetAmount + Val(dtGRNMasterInfo.Rows(0)("PUN_OTHRAMT"))
            End If
            If Not IsDBNull(dtGRNMasterInfo.Rows(0)("pun_cashdiscount")) Then
                ' Cash discount is shown with the amount precision and also reduces the net
                ' amount. A null value shows nothing and leaves the net unchanged.
                strHTMLString = strHTMLString.Replace("[CashDiscount]", FormatNumber(dtGRNMasterInfo.Rows(0)("pun_cashdiscount"), intDecimal, , , ))
                dNetAmount = dNetAmount - Val(dtGRNMasterInfo.Rows(0)("pun_cashdiscount"))
            Else
                strHTMLString = strHTMLString.Replace("[CashDiscount]", "")
            End If

            ' The built table replaces the "[Item List]" marker in the template. The totals
            ' placeholders are still filled afterwards, because they lie outside the table.
            strHTMLString = strHTMLString.Replace("[Item List]", strBuildString.ToString())
            Dim Blank_Values As Boolean = False
            ' Blank_Values is true only when the net, gross, tax and discount totals are all zero.
            If dNetAmount = 0 And dGross = 0 And dGST = 0 And dTotalCGST = 0 And dTotalSGST = 0 And dTotalIGST = 0 And dTotalDiscount = 0 Then
                Blank_Values = True
            End If
            If Not IsDBNull(dtGRNMasterInfo.Rows(0)("PUN_OTHRAMTEXCTCS")) Then
                ' The other-charge placeholder shows PUN_OTHRAMTEXCTCS, a different column from
                ' the PUN_OTHRAMT amount added to the net.
                strHTMLString = strHTMLString.Replace("[OtherCharge]", FormatNumber(dtGRNMasterInfo.Rows(0)("PUN_OTHRAMTEXCTCS"), intDecimal, , , ))
                If (Blank_Values = True) And CDbl(dtGRNMasterInfo.Rows(0)("PUN_OTHRAMTEXCTCS")) = 0 Then
                    Blank_Values = True
                End If
            Else
                strHTMLString = strHTMLString.Replace("[OtherCharge]", "0")
                Blank_Values = IIf(Blank_Values, True, False)
            End If
            ' When everything is zero, each summary value is prefixed with two spaces; otherwise
            ' it is printed bare. [TotCESS] gets the two-space prefix in both branches.
            If Blank_Values Then
                strHTMLString = strHTMLString.Replace("[NetAmount]", "  " & FormatNumber(dNetAmount, intDecimal, , , ))
                strHTMLString = strHTMLString.Replace("[Gross]", "  " & FormatNumber(dGross, intDecimal, , , ))
                strHTMLString = strHTMLString.Replace("[GST]", "  " & FormatNumber(dGST, intDecimal, , , ))
                strHTMLString = strHTMLString.Replace("[CGST]", "  " & FormatNumber(dTotalCGST, intDecimal, , , ))
                strHTMLString = strHTMLString.Replace("[SGST]", "  " & FormatNumber(dTotalSGST, intDecimal, , , ))
                strHTMLString = strHTMLString.Replace("[IGST]", "  " & FormatNumber(dTotalIGST, intDecimal, , , ))
                strHTMLString = strHTMLString.Replace("[TotDiscount]", "  " & FormatNumber(dTotalDiscount, intDecimal, , , ))
                strHTMLString = strHTMLString.Replace("[TotCESS]", "  " & FormatNumber(dTotalCESSAmount, intDecimal, , , ))
            Else
                strHTMLString = strHTMLString.Replace("[NetAmount]", FormatNumber(dNetAmount, intDecimal, , , ))
                strHTMLString = strHTMLString.Replace("[Gross]", FormatNumber(dGross, intDecimal, , , ))
                strHTMLString = strHTMLString.Replace("[GST]", FormatNumber(dGST, intDecimal, , , ))
                strHTMLString = strHTMLString.Replace("[CGST]", FormatNumber(dTotalCGST, intDecimal, , , ))
                strHTMLString = strHTMLString.Replace("[SGST]", FormatNumber(dTotalSGST, intDecimal, , , ))
                strHTMLString = strHTMLString.Replace("[IGST]", FormatNumber(dTotalIGST, intDecimal, , , ))
                strHTMLString = strHTMLString.Replace("[TotDiscount]", FormatNumber(dTotalDiscount, intDecimal, , , ))
                strHTMLString = strHTMLString.Replace("[TotCESS]", "  " & FormatNumber(dTotalCESSAmount, intDecimal, , , ))
            End If


            ' The TCS charge is only displayed and is not added to dNetAmount.
            If Not IsDBNull(dtGRNMasterInfo.Rows(0)("PUN_TCSCHARGE")) Then
                strHTMLString = strHTMLString.Replace("[TcsCharges]", FormatNumber(dtGRNMasterInfo.Rows(0)("PUN_TCSCHARGE"), intDecimal, , , ))
            Else
                strHTMLString = strHTMLString.Replace("[TcsCharges]", "0")
            End If

            ' The amount in words is made from the final net amount, so it matches [NetAmount]
            ' before formatting.
            strHTMLString = strHTMLString.Replace("[rupees]", NumberToWords(dNetAmount))
            ' The user's real name is printed when it is present; otherwise the login name
            ' USC_NAME is used.
            If Not IsDBNull(dtGRNMasterInfo.Rows(0)("USC_REALNAME")) Then
                strHTMLString = strHTMLString.Replace("[UserName]", dtGRNMasterInfo.Rows(0)("USC_REALNAME").ToString())
            Else
                strHTMLString = strHTMLString.Replace("[UserName]", dtGRNMasterInfo.Rows(0)("USC_NAME").ToString())
            End If
            ' The invariant culture keeps the print time in a fixed day/month/year, 12-hour layout
            ' with AM/PM, whatever the server culture is.
            strHTMLString = strHTMLString.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
            ' Placeholder filling must come after the item loop, because these lists are only
            ' complete once every detail row has been processed.
            strHTMLString = strHTMLString.Replace("[PurchaseOrderNum]", strPONo)
            strHTMLString = strHTMLString.Replace("[PurchaseOrderNumDate]", strPODate)
            strHTMLString = strHTMLString.Replace("[TempGRNnum]", strGRNNo)
            strHTMLString = strHTMLString.Replace("[TempGRNnumDate]", strGRNDate)
            Dim pdf As New PDFGenerator
            pdf.SourceHtmlString = strHTMLString
            ' The file name embeds the current time to the second, and the header's "inline"
            ' disposition lets the browser show the PDF instead of downloading it.
            Dim strPDFFileName As String = "RES_" & DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") & ".pdf"
            Response.ContentType = "application/pdf"
            Response.AddHeader("content-disposition", "inline;filename=" & strPDFFileName)
            ' The PDF output is written to the same response whose content type was just set to
            ' PDF.
            Response.Write(pdf.GeneratePdfDocument(True))
            Dim strErrMsg = pdf.ErrorString
            ' A non-empty ErrorString is logged together with the whole HTML, so a failed render
            ' can be reproduced from the log.
            If (pdf.ErrorString <> "") Then
                objGR.AddToLogFile("GSTStorePurchaseReturn ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & pdf.ErrorString & ", Html Content: " & strHTMLString, Nothing, "", "")
            End If
            pdf.DebugMode = False
            ' These scripts show the parent's main div and hide its loader.
            objGenFun.RunScript(Me, "window.parent.$('#DivMainPage').css('display','');", True)
            objGenFun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');", True)
        Catch ex As Exception
            ' Exceptions are logged and not raised again; the caller gets no PDF, the loader is
            ' hidden and the error is shown.
            objGR.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');", True)
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

End Class
