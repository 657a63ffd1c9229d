' Builds a GST purchase-return print as a PDF and writes it straight into the page's response.
' GSTStorePurchaseReturn reads an HTML template and takes the item-table layout from it. It then
' fills that table from the return's detail rows and replaces the header placeholders from the
' return's master row. The table is written in three passes (header, item rows and footer), which
' walk the same field list under the same conditions so the cells line up. Whether any row carries
' the IGST flag decides, for the whole document, whether IGST columns or CGST and SGST columns are
' shown. Any exception stops the print, is logged and shows an error through a client script.
#Region "Imports"
Imports System.Data
Imports System.Data.SqlClient
Imports Datamate.Mediware.PdfGenerator
Imports System.Reflection
Imports System.IO
Imports System.Drawing
Imports System.IO.TextWriter
Imports System.Text
Imports Datamate.Mediware.CAS.Domain
#End Region
Partial Class Store_StorePrint
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Takes the purchase return's key and does all its work in one Try block: settings, template,
    ''' item table, header placeholders, then the PDF response. Values from the detail rows are
    ''' summed into the totals declared below as the rows are written, so the footer and the summary
    ''' placeholders must come after the row loop.
    ''' </summary>
    Public Sub GSTStorePurchaseReturn(ByVal PurSlno As String)
        Dim sIGSTFlag As String
        Dim sValue As String = ""
        ' Serial number for the Sl# column; it is raised before each row is written, so the first
        ' row shows 1.
        Dim Counter As Integer = 0
        Dim sbStoreTransferItems As New StringBuilder()
        Dim Qty As Double = 0.0
        Dim Rate As Double = 0.0
        ' TotalQty sums the rounded quantities and TotalAmount sums the rounded Qty * Rate over
        ' all rows; TotalAmount fills both the [AmtSum] and [TaxableSum] placeholders, so those
        ' two always print the same figure.
        Dim TotalQty As Double = 0.0
        Dim TotalAmount As Double = 0.0
        Dim CGSTAmount As Double = 0.0
        Dim SGSTTotal As Double = 0.0
        Dim CGSTTotal As Double = 0.0
        Dim IGSTTotal As Double = 0.0
        ' TaxAmount sums only the tax parts of every row (CGST, SGST and IGST), while
        ' TotalTaxAmount sums whole row totals, taxable value included; the first feeds [TaxSum],
        ' the second feeds the Total footer, [TotalSum] and the amount in words.
        Dim TaxAmount As Double = 0.0
        Dim RowTotal As Double = 0.0
        Dim TotalTaxAmount As Double = 0.0

        Dim PrintTableList As New PrintTableList()
        Dim PrintTable As New PrintTable()
        Dim HtmlContent As String
        Dim objGenFN As New GenFunction()
        Dim HtmlFile As System.IO.FileInfo
        Dim dtGSTProcedureSettings As DataTable
        Dim PDFGenerator As PDFGenerator
        Dim objStream As StreamReader
        Dim strHtmlPath, strFileName As String
        Dim bIsHName As Boolean
        Dim bIsAdd As Boolean
        ' Number of decimals for every FormatNumber call below, used both for display and for
        ' rounding quantities and rates before they are multiplied.
        Dim DecimalPrecision As Integer
        Try
            ' The settings table must have at least one row; an empty table throws on Rows(0) and
            ' the print ends in the Catch block. Of the two settings read, HON_DECIMAL is assigned
            ' last, so it is the precision used.
            dtGSTProcedureSettings = New PharmacyStoreBLL().GetInventorySettingsForHospital()
            DecimalPrecision = Convert.ToInt32(dtGSTProcedureSettings.Rows(0)("HON_INVENTORYDECIMAL"))
            DecimalPrecision = Convert.ToInt32(dtGSTProcedureSettings.Rows(0)("HON_DECIMAL"))
            Dim DtLocation As New DataTable
            Dim dtHospitalMaster As New DataTable
            Dim sName As String = ""
            Dim strAdd As String = ""
            bIsHName = False
            bIsAdd = False
            ' The template is read from the PharmacyStore/html folder under the application root;
            ' if the file is missing, OpenText throws and the print fails through the Catch block.
            ' HtmlDecode turns entities in the template into plain characters before the table
            ' layout is read from it.
            strHtmlPath = Server.MapPath("~") + "/PharmacyStore/html/"
            HtmlFile = New FileInfo(strHtmlPath + "PurchaseReturnPrintGSTformat.html")
            objStream = HtmlFile.OpenText()
            HtmlContent = Server.HtmlDecode(objStream.ReadToEnd())
            objStream.Close()

            bIsHName = HospitalInformationIncReport(HtmlContent, "P")

            Dim dtStoreTransferItems As DataTable
            ' The item table's fields, titles, visibility and styles are taken from the template
            ' under the "[Item List]" key; that same token is later replaced by the finished
            ' table.
            PrintTableList = objGenFN.GetPrintTable(HtmlContent)

            PrintTable = PrintTableList.GetPrintTable("[Item List]")
            ' With no detail rows, the table has only its header and footer and every sum stays 0.
            dtStoreTransferItems = New PharmacyStoreBLL().GetPurchaseReturnDetails(PurSlno)

            Dim igstcount As Integer
            ' igstcount is the number of detail rows flagged IGST = 'Y'. Any value above zero
            ' switches the whole table to IGST columns and hides the CGST and SGST ones; for
            ' example, three rows with one flagged Y give igstcount 1, so only IGST headers
            ' appear.
            igstcount = dtStoreTransferItems.Select("IGST='Y'").Count

            sbStoreTransferItems.AppendLine("<table id='tblproList'  cellspacing='0' cellpadding='0' style='" & PrintTable.TableStyle & "'>")
            sbStoreTransferItems.AppendLine("<thead>")

            sbStoreTransferItems.AppendLine("      <tr style='" & PrintTable.HeaderRowStyle & "' >")
            ' Header pass: each visible field yields at most one th. The row and footer passes
            ' below use the same conditions per field id, so every row has as many cells as the
            ' header.
            For Each prop As PrintField In PrintTable.Fields
                If prop.Visible = True Then
                    ' A title holding "||" is shown as spans. Splitting on the single '|'
                    ' character leaves an empty part between the two pipes, so "CGST||CGST%"
                    ' becomes "CGST", "" and "CGST%", and the header gets three spans with the
                    ' middle one empty.
                    If prop.Title.Contains("||") Then
                        Dim merge As String = ""
                        Dim mer() As String
                        mer = prop.Title.Split("|"c)
                        For j As Integer = 0 To mer.Length - 1
                            If merge <> "" Then
                                merge = merge + "<span>" + mer(j).ToString() + "</span> "
                            Else
                                merge = "<span>" + mer(j).ToString() + "</span> "
                            End If
                        Next
                        ' Combined tax headers are matched by field id, not by title, and are
                        ' written only for the tax mode chosen by igstcount; the IGST one is
                        ' wrapped in a paragraph like the combined row cells.
                        Select Case prop.Id
                            Case "IGST||IGST%"
                                If igstcount > 0 Then
                                    sbStoreTransferItems.AppendLine("        <th style='" & prop.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'><p>" & merge & "</p></th>")
                                Else
                                End If
                            Case "CGST||CGST%"
                                If igstcount = 0 Then
                                    sbStoreTransferItems.AppendLine("        <th style='" & prop.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'>" & merge & "</th>")
                                Else
                                End If
                            Case "SGST||SGST%"
                                If igstcount = 0 Then
                                    sbStoreTransferItems.AppendLine("        <th style='" & prop.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'>" & merge & "</th>")
                                Else
                                End If
                            Case Else
                                sbStoreTransferItems.AppendLine("        <th style='" & prop.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'>" & merge & "</th>")
                        End Select
                    Else
                        ' Single-value tax headers follow the same rule: IGST and IGST% need
                        ' igstcount > 0, the four CGST and SGST ids need igstcount = 0, and every
                        ' other visible field always gets its header.
                        Select Case prop.Id
                            Case "IGST", "IGST%"
                                If igstcount > 0 Then
                                    sbStoreTransferItems.AppendLine("        <th style='" & prop.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'>" & prop.Title & "</th>")
                                Else
                                End If
                            Case "CGST"
                                If igstcount = 0 Then
                                    sbStoreTransferItems.AppendLine("        <th style='" & prop.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'>" & prop.Title & "</th>")
                                Else
                                End If
                            Case "CGST%"
                                If igstcount = 0 Then
                                    sbStoreTransferItems.AppendLine("        <th style='" & prop.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'>" & prop.Title & "</th>")
                                Else
                                End If
                            Case "SGST"
                                If igstcount = 0 Then
                                    sbStoreTransferItems.AppendLine("        <th style='" & prop.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'>" & prop.Title & "</th>")
                                Else
                                End If
                            Case "SGST%"
                                If igstcount = 0 Then
                                    sbStoreTransferItems.AppendLine("        <th style='" & prop.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'>" & prop.Title & "</th>")
                                Else
                                End If
                            Case Else
                                sbStoreTransferItems.AppendLine("        <th style='" & prop.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'>" & prop.Title & "</th>")
                        End Select
                    End If
                End If
            Next
            sbStoreTransferItems.AppendLine("      </tr>")

            sbStoreTransferItems.AppendLine("     </thead>")
            sbStoreTransferItems.AppendLine("     <tbody >")
            ' Per row, RowTotal is the row total: taxable value Qty * Rate plus the row's tax
            ' amounts. For example, Qty 2, Rate 50.00, CGST 6 and SGST 6 give a row total of
            ' 112.00.
            For count As Integer = 0 To dtStoreTransferItems.Rows.Count - 1
                ' Per-row values are reset here; Qty must start at 0 because a null quantity
                ' leaves it untouched below.
                RowTotal = 0
                Qty = 0
                Counter = Counter + 1
                ' A null IGST flag reads as an empty string, so such a row matches neither "N" nor
                ' "Y" below and adds only its SGST amount.
                sIGSTFlag = dtStoreTransferItems.Rows(count)("IGST").ToString

                ' A null quantity counts as 0 and is left out of TotalQty.
                If Not IsDBNull(dtStoreTransferItems.Rows(count)("PRN_QTY")) Then
                    ' FormatNumber rounds to DecimalPrecision and returns text, which is turned
                    ' back into a Double on assignment. The last argument switches grouping off,
                    ' so 1234.5 at two decimals becomes "1234.50" rather than "1,234.50" and can
                    ' be read back as a number. The rounded value is what gets summed and
                    ' multiplied.
                    Qty = FormatNumber(CType(dtStoreTransferItems.Rows(count)("PRN_QTY"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False)
                    TotalQty = TotalQty + Qty
                End If
                ' Rate is rounded the same way before the product is taken; for example, a rate of
                ' 10.456 at two decimals becomes 10.46, and a quantity of 3 gives 31.38 as taxable
                ' value. A null rate throws here and ends the print.
                Rate = FormatNumber(CType(dtStoreTransferItems.Rows(count)("ITN_PRATE"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False)
                RowTotal = RowTotal + (Qty * Rate)
                TotalAmount = TotalAmount + (Qty * Rate)
                ' For rows flagged N, the CGST amount goes to the row total, CGSTTotal and
                ' TaxAmount. Val reads the leading number of the value's text.
                If sIGSTFlag = "N" Then
                    If Not IsDBNull(dtStoreTransferItems.Rows(count)("PRN_CGSTAMT")) Then
                        RowTotal = RowTotal + Val(dtStoreTransferItems.Rows(count)("PRN_CGSTAMT"))
                        CGSTTotal = CGSTTotal + Val(dtStoreTransferItems.Rows(count)("PRN_CGSTAMT"))
                        TaxAmount = TaxAmount + Val(dtStoreTransferItems.Rows(count)("PRN_CGSTAMT"))

                    End If
                End If
                ' The SGST amount is added for every row whatever its flag, as long as it is not
                ' null.
                If Not IsDBNull(dtStoreTransferItems.Rows(count)("PRN_SGSTAMT")) Then
                    RowTotal = RowTotal + Val(dtStoreTransferItems.Rows(count)("PRN_SGSTAMT"))
                    SGSTTotal = SGSTTotal + Val(dtStoreTransferItems.Rows(count)("PRN_SGSTAMT"))
                    TaxAmount = TaxAmount + Val(dtStoreTransferItems.Rows(count)("PRN_SGSTAMT"))
                End If

                ' For rows flagged Y, the value in PRN_CGSTAMT is counted as IGST: it goes to
                ' IGSTTotal instead of CGSTTotal, and the IGST cells below print the same column.
                If sIGSTFlag = "Y" Then
                    If Not IsDBNull(dtStoreTransferItems.Rows(count)("PRN_CGSTAMT")) Then
                        RowTotal = RowTotal + Val(dtStoreTransferItems.Rows(count)("PRN_CGSTAMT"))
                        IGSTTotal = IGSTTotal + Val(dtStoreTransferItems.Rows(count)("PRN_CGSTAMT"))
                        TaxAmount = TaxAmount + Val(dtStoreTransferItems.Rows(count)("PRN_CGSTAMT"))
                    End If
                End If
                ' TotalTaxAmount becomes the grand total of all row totals, taxable value and tax
                ' together.
                TotalTaxAmount = TotalTaxAmount + RowTotal
                sbStoreTransferItems.AppendLine("      <tr  style='" & PrintTable.ItemRowStyle & "'>")
                ' Row pass: one td per visible field, in the same order as the header.
                For Each prop As PrintField In PrintTable.Fields
                    If prop.Visible = True Then
                        Select Case prop.Id
                            Case "Sl#"
                                sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & Counter & "</td>")
                            Case "Description"
                                ' The description gets spaces around each "&" and is then
                                ' proper-cased, which capitalizes the first letter of each word
                                ' and lowers the rest, so "PARACETAMOL TAB" prints as "Paracetamol
                                ' Tab".
                                sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & StrConv(dtStoreTransferItems.Rows(count)("ITC_DESC").ToString.Replace("&", " & "), vbProperCase) & "</td>")
                            Case "Amount"
                                ' Amount and Taxable Value both print the rounded Qty * Rate,
                                ' while Total prints RowTotal with its tax.
                                sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(Qty * Rate, DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                            Case "Taxable Value"
                                sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(Qty * Rate, DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                            Case "Total"
                                sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(RowTotal, DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                            Case "HSN"
                                sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & StrConv(dtStoreTransferItems.Rows(count)("ITC_HSNCODE").ToString, vbProperCase) & "</td>")
                            Case "UOM"
                                sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & StrConv(dtStoreTransferItems.Rows(count)("UNC_ALIAS").ToString, vbProperCase) & "</td>")
                            Case "Batch"
                                sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & StrConv(dtStoreTransferItems.Rows(count)("itc_batchno").ToString, vbProperCase) & "</td>")
                            Case "Expiry Date"
                                sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & StrConv(dtStoreTransferItems.Rows(count)("expirydate").ToString, vbProperCase) & "</td>")
                            Case "Qty"
                                ' CType on a DBNull value throws. A null quantity, free quantity
                                ' or MRP prints an empty cell; a null in any other column shown by
                                ' a visible field (rate, tax) ends the whole print in the Catch block.
                                sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtStoreTransferItems.Rows(count)("PRN_QTY")), "", FormatNumber(CType(dtStoreTransferItems.Rows(count)("PRN_QTY"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False)) & "</td>")
                            Case "Free"
                                sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtStoreTransferItems.Rows(count)("PRN_FREE")), "", FormatNumber(CType(dtStoreTransferItems.Rows(count)("PRN_FREE"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False)) & "</td>")
                            Case "Rate"
                                sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(CType(dtStoreTransferItems.Rows(count)("ITN_PRATE"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                            Case "MRP"
                                sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(dtStoreTransferItems.Rows(count)("ITN_MRP")), "", FormatNumber(CType(dtStoreTransferItems.Rows(count)("ITN_MRP"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False)) & "</td>")
                            ' Single CGST and SGST cells are written only when igstcount = 0,
                            ' matching their headers; with any IGST row in the table, these
                            ' columns vanish from every row, including rows flagged N.
                            Case "CGST"
                                If igstcount = 0 Then
                                    sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(CType(dtStoreTransferItems.Rows(count)("PRN_CGSTAMT"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                Else
                                End If
                            Case "CGST%"
                                If igstcount = 0 Then
                                    sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(CType(dtStoreTransferItems.Rows(count)("PRN_CGSTPER"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                Else
                                End If
                            Case "SGST"
                                If igstcount = 0 Then
                                    sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(CType(dtStoreTransferItems.Rows(count)("PRN_SGSTAMT"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                Else
                                End If
                            Case "SGST%"
                                If igstcount = 0 Then
                                    sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(CType(dtStoreTransferItems.Rows(count)("PRN_SGSTPER"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                Else
                                End If
                            ' The IGST cells test the row's own flag; a row without it gets an
                            ' empty cell where the header shows IGST.
                            Case "IGST"
                                If sIGSTFlag = "Y" Then
                                    sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(CType(dtStoreTransferItems.Rows(count)("PRN_CGSTAMT"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                ElseIf igstcount > 0 Then
                                    sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'></td>")
                                End If
                            Case "IGST%"
                                If sIGSTFlag = "Y" Then
                                    sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(CType(dtStoreTransferItems.Rows(count)("PRN_CGSTPER"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                ElseIf igstcount > 0 Then
                                    sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'></td>")
                                End If
                            ' Tax% and Tax Amount come straight from their own columns and are not
                            ' part of RowTotal or any running sum.
                            Case "Tax%"
                                sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(CType(dtStoreTransferItems.Rows(count)("PRN_TAXPER"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                            Case "Tax Amount"
                                sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(CType(dtStoreTransferItems.Rows(count)("PRN_TAXAMT"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                            Case Else
                                ' Combined ids are split the same way as combined titles; the
                                ' empty part between the pipes matches no case, leaves merge1
                                ' blank and is skipped. So "Qty||Free" on a row with quantity 2
                                ' and free 1 at two decimals gives two spans, 2.00 then 1.00, in a
                                ' single cell.
                                If prop.Id.Contains("||") Then
                                    Dim merge As String = ""
                                    Dim merge1 As String = ""
                                    Dim mer() As String
                                    mer = prop.Id.Split("|"c)
                                    For j As Integer = 0 To mer.Length - 1
                                        merge1 = ""
                                        ' Parts read the same columns as the single fields, but
                                        ' here Qty, Free and MRP are cast without a null check, so
                                        ' a null in any of them throws and ends the print.
                                        Select Case mer(j).ToString()
                                            Case "HSN"
                                                merge1 = StrConv(dtStoreTransferItems.Rows(count)("ITC_HSNCODE").ToString, vbProperCase)
                                            Case "UOM"
                                                merge1 = StrConv(dtStoreTransferItems.Rows(count)("UNC_ALIAS").ToString, vbProperCase)
                                            Case "Batch"
                                                merge1 = StrConv(CStr(dtStoreTransferItems.Rows(count)("itc_batchno")), vbProperCase)
                                            Case "Expiry Date"
                                                merge1 = StrConv(dtStoreTransferItems.Rows(count)("expirydate").ToString, vbProperCase)
                                            Case "Qty"
                                                merge1 = FormatNumber(CType(dtStoreTransferItems.Rows(count)("PRN_QTY"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                            Case "Free"
                                                merge1 = FormatNumber(CType(dtStoreTransferItems.Rows(count)("PRN_FREE"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                            Case "Rate"
                                                merge1 = FormatNumber(CType(dtStoreTransferItems.Rows(count)("ITN_PRATE"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                            Case "MRP"
                                                merge1 = FormatNumber(CType(dtStoreTransferItems.Rows(count)("ITN_MRP"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                            Case "CGST"
                                                If igstcount = 0 Then
                                                    merge1 = FormatNumber(CType(dtStoreTransferItems.Rows(count)("PRN_CGSTAMT"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                                Else
                                                End If
                                            Case "CGST%"
                                                If igstcount = 0 Then
                                                    merge1 = FormatNumber(CType(dtStoreTransferItems.Rows(count)("PRN_CGSTPER"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                                Else
                                                End If
                                            Case "SGST"
                                                If igstcount = 0 Then
                                                    merge1 = FormatNumber(CType(dtStoreTransferItems.Rows(count)("PRN_SGSTAMT"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                                Else
                                                End If
                                            Case "SGST%"
                                                If igstcount = 0 Then
                                                    merge1 = FormatNumber(CType(dtStoreTransferItems.Rows(count)("PRN_SGSTPER"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                                Else
                                                End If
                                            Case "IGST"
                                                If sIGSTFlag = "Y" Then
                                                    merge1 = FormatNumber(CType(dtStoreTransferItems.Rows(count)("PRN_CGSTAMT"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                                Else
                                                End If
                                            Case "IGST%"
                                                If sIGSTFlag = "Y" Then
                                                    merge1 = FormatNumber(CType(dtStoreTransferItems.Rows(count)("PRN_TAXPER"), Double), DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                                Else
                                                End If
                                        End Select
                                        If merge1 <> "" Then
                                            If merge <> "" Then
                                                merge = merge + "<span>" + merge1 + "</span> "
                                            Else
                                                merge = "<span>" + merge1 + "</span> "
                                            End If
                                        End If
                                    Next
                                    ' If every part is blank, no cell is written. For example,
                                    ' "CGST||CGST%" writes no cell when igstcount > 0, which
                                    ' matches the header leaving that column out. A row without
                                    ' the IGST flag gets an empty IGST cell where the header shows
                                    ' it, and any other combined field always gets its cell.
                                    If merge <> "" OrElse (prop.Id = "IGST||IGST%" AndAlso igstcount > 0) OrElse (prop.Id <> "IGST||IGST%" AndAlso prop.Id <> "CGST||CGST%" AndAlso prop.Id <> "SGST||SGST%") Then
                                        sbStoreTransferItems.AppendLine("<td style='" & prop.ItemStyle & PrintTable.ItemDefaultCellStyle & "'><p>" & merge & "</p></td>")
                                    End If
                                End If

                        End Select
                    End If
                Next
                sbStoreTransferItems.AppendLine("      </tr>")
            Next
            ' The header row sits in thead and the item rows in tbody; the footer row is appended
            ' after tbody closes.
            sbStoreTransferItems.AppendLine("     </tbody >")

            ' Footer pass: Description carries the word Total, Amount and the combined tax fields
            ' carry their running sums, and Total carries the grand total. The single tax fields
            ' get empty cells under the same igstcount rule as their headers, and every other
            ' field, Taxable Value included, gets an empty cell, so the footer has as many cells
            ' as the header.
            sbStoreTransferItems.AppendLine("      <tr  style='" & PrintTable.FooterRowStyle & "'>")
            For Each prop As PrintField In PrintTable.Fields
                If prop.Visible = True Then
                    Select Case prop.Id
                        Case "Description"
                            sbStoreTransferItems.AppendLine("<td style='" & prop.FooterStyle & PrintTable.FooterDefaultCellStyle & "'  >Total</td>")

                        Case "Amount"
                            sbStoreTransferItems.AppendLine("<td style='" & prop.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(TotalAmount, DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                        Case "CGST||CGST%"
                            If igstcount = 0 Then
                                sbStoreTransferItems.AppendLine("<td style='" & prop.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(CGSTTotal, DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                            Else
                            End If
                        Case "SGST||SGST%"
                            If igstcount = 0 Then
                                sbStoreTransferItems.AppendLine("<td style='" & prop.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(SGSTTotal, DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                            Else
                            End If
                        Case "IGST||IGST%"
                            If igstcount > 0 Then
                                sbStoreTransferItems.AppendLine("<td style='" & prop.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(IGSTTotal, DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                            Else
                            End If
                        Case "Total"
                            sbStoreTransferItems.AppendLine("<td style='" & prop.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(TotalTaxAmount, DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                        Case "CGST", "CGST%", "SGST", "SGST%"
                            If igstcount = 0 Then
                                sbStoreTransferItems.AppendLine("<td style='" & prop.FooterStyle & PrintTable.FooterDefaultCellStyle & "'></td>")
                            End If
                        Case "IGST", "IGST%"
                            If igstcount > 0 Then
                                sbStoreTransferItems.AppendLine("<td style='" & prop.FooterStyle & PrintTable.FooterDefaultCellStyle & "'></td>")
                            End If
                        Case Else
                            sbStoreTransferItems.AppendLine("<td style='" & prop.FooterStyle & PrintTable.FooterDefaultCellStyle & "'></td>")
                    End Select
                End If
            Next

            sbStoreTransferItems.AppendLine("      </tr>")
            sbStoreTransferItems.AppendLine("     </table >")
            ' Every occurrence of the token in the template is replaced by the finished table.
            HtmlContent = HtmlContent.Replace("[Item List]", sbStoreTransferItems.ToString())
            Dim dtHeaderDetails As DataTable = New DataTable()
            ' The master row is read from Rows(0); an empty result throws and ends the print in
            ' the Catch block. Each placeholder below gets the column's text, or an empty string
            ' when the column is null, so none of these tokens stays in the output.
            dtHeaderDetails = New PharmacyStoreBLL().GetPurchaseReturnMasterforPrint(Trim(PurSlno))

            If Not IsDBNull(dtHeaderDetails.Rows(0)("StoreLicense")) Then
                HtmlContent = HtmlContent.Replace("[SDL]", CType(dtHeaderDetails.Rows(0)("StoreLicense"), String))
            Else
                HtmlContent = HtmlContent.Replace("[SDL]", "")
            End If
            If Not IsDBNull(dtHeaderDetails.Rows(0)("SupplierLicense")) Then
                HtmlContent = HtmlContent.Replace("[SuDL]", CType(dtHeaderDetails.Rows(0)("SupplierLicense"), String))
            Else
                HtmlContent = HtmlContent.Replace("[SuDL]", "")
            End If
            If Not IsDBNull(dtHeaderDetails.Rows(0)("PRC_BILLNO")) Then
                HtmlContent = HtmlContent.Replace("[BillNo]", CType(dtHeaderDetails.Rows(0)("PRC_BILLNO"), String))
            Else
                HtmlContent = HtmlContent.Replace("[BillNo]", "")
            End If
            If Not IsDBNull(dtHeaderDetails.Rows(0)("BILLEDDATE")) Then
                ' Bill and issue dates are cast to DateTime and printed day first as dd/MM/yyyy
                ' through GenFunction.
                HtmlContent = HtmlContent.Replace("[BillDate]", (New GenFunction().GetDateString(CType(dtHeaderDetails.Rows(0)("BILLEDDATE"), DateTime), "dd/MM/yyyy")))
            Else
                HtmlContent = HtmlContent.Replace("[BillDate]", "")
            End If
            If Not IsDBNull(dtHeaderDetails.Rows(0)("PR_NO")) Then
                HtmlContent = HtmlContent.Replace("[DocumentNo]", CType(dtHeaderDetails.Rows(0)("PR_NO"), String))
            Else
                HtmlContent = HtmlContent.Replace("[DocumentNo]", "")
            End If
            If Not IsDBNull(dtHeaderDetails.Rows(0)("PRD_DATE")) Then
                HtmlContent = HtmlContent.Replace("[DateOfIssue]", (New GenFunction().GetDateString(CType(dtHeaderDetails.Rows(0)("PRD_DATE"), DateTime), "dd/MM/yyyy")))
            Else
                HtmlContent = HtmlContent.Replace("[DateOfIssue]", "")
            End If
            If Not IsDBNull(dtHeaderDetails.Rows(0)("STATENAME")) Then
                HtmlContent = HtmlContent.Replace("[State]", CType(dtHeaderDetails.Rows(0)("STATENAME"), String))
            Else
                HtmlContent = HtmlContent.Replace("[State]", "")
            End If
            If Not IsDBNull(dtHeaderDetails.Rows(0)("STATECODE")) Then
                HtmlContent = HtmlContent.Replace("[StateCode]", CType(dtHeaderDetails.Rows(0)("STATECODE"), String))
            Else
                HtmlContent = HtmlContent.Replace("[StateCode]", "")
            End If
            If Not IsDBNull(dtHeaderDetails.Rows(0)("SUC_NAME")) Then
                ' The supplier name gets spaces around "&", as the item description does.
                HtmlContent = HtmlContent.Replace("[Name]", dtHeaderDetails.Rows(0)("SUC_NAME").ToString.Replace("&", " & "))
            Else
                HtmlContent = HtmlContent.Replace("[Name]", "")
            End If
            If Not IsDBNull(dtHeaderDetails.Rows(0)("SUC_GSTIN")) Then
                HtmlContent = HtmlContent.Replace("[SUPPLIERGSTIN]", CType(dtHeaderDetails.Rows(0)("SUC_GSTIN"), String))
            Else
                HtmlContent = HtmlContent.Replace("[SUPPLIERGSTIN]", "")
            End If
            Dim sbAddress As String = ""


            If Not IsDBNull(dtHeaderDetails.Rows(0)("SUC_ADD1")) Then
                sbAddress &= dtHeaderDetails.Rows(0)("SUC_ADD1").ToString.Replace("&", " & ") & "<br />"
            End If
            If Not IsDBNull(dtHeaderDetails.Rows(0)("SUC_ADD2")) Then
                sbAddress &= dtHeaderDetails.Rows(0)("SUC_ADD2").ToString.Replace("&", " & ") & "<br />"
            End If
            If Not IsDBNull(dtHeaderDetails.Rows(0)("SUC_ADD3")) Then
                sbAddress &= dtHeaderDetails.Rows(0)("SUC_ADD3").ToString.Replace("&", " & ") & "<br />"
            End If
            If Not IsDBNull(dtHeaderDetails.Rows(0)("STC_DESC")) Then
                HtmlContent = HtmlContent.Replace("[Store]", StrConv(dtHeaderDetails.Rows(0)("STC_DESC").ToString(), vbProperCase))
            Else
                HtmlContent = HtmlContent.Replace("[Store]", String.Empty)
            End If
            ' Sum Sale Area Starts Here
            HtmlContent = HtmlContent.Replace("[Address]", sbAddress)
            ' Summary placeholders come from the totals gathered in the row loop, all at
            ' DecimalPrecision.
            HtmlContent = HtmlContent.Replace("[QtySum]", FormatNumber(TotalQty, DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False))
            HtmlContent = HtmlContent.Replace("[AmtSum]", FormatNumber(TotalAmount, DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False))
            HtmlContent = HtmlContent.Replace("[TaxableSum]", FormatNumber(TotalAmount, DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False))
            HtmlContent = HtmlContent.Replace("[CGSTSum]", FormatNumber(CGSTTotal, DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False))
            HtmlContent = HtmlContent.Replace("[SGSTSum]", FormatNumber(SGSTTotal, DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False))
            HtmlContent = HtmlContent.Replace("[IGSTSum]", FormatNumber(IGSTTotal, DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False))
            HtmlContent = HtmlContent.Replace("[TotalSum]", FormatNumber(TotalTaxAmount, DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False))
            HtmlContent = HtmlContent.Replace("[CGSTSum]", FormatNumber(CGSTTotal, DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False))
            HtmlContent = HtmlContent.Replace("[SGSTSum]", FormatNumber(SGSTTotal, DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False))
            HtmlContent = HtmlContent.Replace("[IGSTSum]", FormatNumber(IGSTTotal, DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False))
            HtmlContent = HtmlContent.Replace("[TaxSum]", FormatNumber(TaxAmount, DecimalPrecision, TriState.UseDefault, TriState.UseDefault, TriState.False))
            ' The amount in words is built from the grand total, converted to Decimal.
            HtmlContent = HtmlContent.Replace("[AmountInWords]", NumberToWords(CDec(TotalTaxAmount)))
            ' If the session holds no HoCode, CType yields Nothing and String.Replace removes the
            ' token.
            HtmlContent = HtmlContent.Replace("[MhCode]", CType(Session("HoCode"), String))

            ' Only a cancel flag of exactly "Y" prints the red Cancelled mark; "N", any other
            ' value or null removes the token.
            If Not IsDBNull(dtHeaderDetails.Rows(0)("PRC_CANCEL")) Then
                If dtHeaderDetails.Rows(0)("PRC_CANCEL") = "Y" Then
                    HtmlContent = HtmlContent.Replace("[CancelFlag]", "<b><span style='color:red;text-decoration: none;'>Cancelled</span></b>")
                Else
                    HtmlContent = HtmlContent.Replace("[CancelFlag]", "")
                End If
            Else
                HtmlContent = HtmlContent.Replace("[CancelFlag]", "")
            End If

            If Not IsDBNull(dtHeaderDetails.Rows(0)("USC_NAME")) Then
                HtmlContent = HtmlContent.Replace("[UserName]", CType(dtHeaderDetails.Rows(0)("USC_NAME"), String))
            Else
                HtmlContent = HtmlContent.Replace("[UserName]", "")
            End If

            ' The print time uses a 12-hour clock with AM or PM.
            HtmlContent = HtmlContent.Replace("[PrintDate]", System.DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt"))
            PDFGenerator = New PDFGenerator()
            PDFGenerator.SourceHtmlString = HtmlContent


            ' The file name is built from the current time to the second, so two prints in the
            ' same second get the same name.
            strFileName = "RES_" & DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") & ".pdf"


            ' Inline disposition asks the browser to show the PDF rather than save it.
            Response.ContentType = "application/pdf"
            Response.AddHeader("content-disposition", "inline;filename=" & strFileName)
            ' The PDF bytes go straight into the response. The error string is read only after
            ' generation, and when it is set, it is logged with the full HTML.
            Response.Write(PDFGenerator.GeneratePdfDocument(True))
            If PDFGenerator.ErrorString <> "" Then
                objGenFN.AddToLogFile("GSTStorePurchaseReturn ; " & "Method Name : " & MethodBase.GetCurrentMethod().Name & ", Exception Name: " & PDFGenerator.ErrorString & ", " & "Html Content: " & HtmlContent, Nothing, "", "")
            End If
            'Set the debug mode false or remove it
            PDFGenerator.DebugMode = False
            ' On success, these client scripts show the parent page's main panel and hide its
            ' loading panel; the Catch path does not run them and only calls ShowError.
            objGenFun.RunScript(Me, "window.parent.$('#DivMainPage').css('display','');", True)
            objGenFun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');", True)
        Catch ex As Exception

            ' The log entry holds the method name, the exception message and the raw URL of the
            ' request, and the exception object itself is passed along.
            objGenFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name + " , " + "Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub
End Class
