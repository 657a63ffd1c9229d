' Builds the item table and request details of a store-issue print from a request's issue rows.
' GetStoreIssueDetailsFromRequest reads decimal settings, loads the request's rows, keeps either
' the issued or the outstanding ones, and walks them in ITEMNAME order to write one HTML row per
' row. Item-level cells are shown only on the first row of each run of equal ITC_ALIAS. The column
' set, order, titles and styles come from the print table taken from the template text passed in
' by reference, and the finished markup and request fields are written back into that same text.
' Totals for issued quantity and amount are gathered while rows are written and printed in a
' closing footer row.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Text
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports Microsoft.reporting.WinForms
Imports System.IO
Imports Cylaza.Mediware.PdfGenerator
Imports Cylaza.Mediware.CAS.Domain


Partial Class Store_StorePrint
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' _FileData is both input and output: it must hold the template with its [Item List],
    ''' [IndentNo], [ReqDate] and [ReqBy] placeholders, and on success it comes back with them
    ''' replaced. SicSlNo is trimmed before the lookup, and sbalance picks the issued or the
    ''' outstanding view as described further down.
    ''' </summary>
    Sub GetStoreIssueDetailsFromRequest(ByRef _FileData As String, ByVal SicSlNo As String, ByVal type As String, ByVal sbalance As String)
        Try
            Dim dtIssItm As New DataTable
            Dim SlNo As Integer = 0
            Dim sb As New StringBuilder
            Dim sum As Decimal = 0
            Dim grandamountTot As Decimal = 0
            Dim reqQty As Decimal = 0
            Dim totalIssueQty As Decimal = 0
            Dim printTableList As New PrintTableList
            Dim printTable As New PrintTable
            Dim thisGen As New GenFunction

            ' Settings are read from the first row of the hospital inventory settings table, so
            ' that table must hold at least one row.
            Dim hdtable As DataTable = New PharmacyStoreBLL().GetInventorySettingsForHospital

            Dim honInd As Integer = hdtable.Rows(0)("HON_DECIMAL")

            ' HonDec is the decimal count used for money: the MRP, MRPFINAL and Amount cells and
            ' the grand total in the footer.
            Dim HonDec As Integer = hdtable.Rows(0)("HON_INVENTORYDECIMAL")

            ' Quantity cells (Iss.Qty, Iss.Qty(No), Bal.Qty) use this decimal count, looked up for
            ' the store held in Session("StoreCounter"); with DecQty = 2 an ISSUEDQTY of 5 prints
            ' as 5.00.
            Dim DecQty As Integer = CInt(New PharmacyStoreBLL().GetStoreParams(Session("StoreCounter")).Rows(0).Item("PSN_GRNQTYDECIMAL"))

            ' Rows are loaded only when type is "S"; for any other type dtIssItm stays the empty
            ' table created above.
            If type = "S" Then
                dtIssItm = New PharmacyStoreBLL().GetStoreIssueItemDetailsFromRequest(Trim(SicSlNo))
            End If


            ' The print-table definitions come from the template text itself, and the one keyed
            ' "[Item List]" supplies every field, title and style used for the header, body and
            ' footer below.
            printTableList = thisGen.GetPrintTable(_FileData)
            printTable = printTableList.GetPrintTable("[Item List]")

            ' sbalance "Y" prints the outstanding balance, meaning the Issued='N' rows. Any other
            ' value prints only the issued rows (Issued='Y'). The skip check below sums over all rows.
            Dim dtIssAll As DataTable = dtIssItm
            ' Example: with item A issued in two batches (Issued='Y') and item B still pending
            ' (Issued='N'), sbalance "Y" keeps only B's row, while any other value keeps A's two
            ' rows; both views come out sorted by ITEMNAME.
            If sbalance = "Y" Then
                ' CopyToDataTable needs at least one row to copy, so the Select result is checked
                ' for length first and an empty table is used when nothing matches.
                If dtIssItm.Select("Issued='N'", "ITEMNAME").Length > 0 Then
                    dtIssItm = dtIssItm.Select("Issued='N'", "ITEMNAME").CopyToDataTable
                Else
                    dtIssItm = New DataTable
                End If
            Else
                If dtIssItm.Select("Issued='Y'", "ITEMNAME").Length > 0 Then
                    dtIssItm = dtIssItm.Select("Issued='Y'", "ITEMNAME").CopyToDataTable
                Else
                    dtIssItm = New DataTable
                End If
            End If

            ' When no row survives the filter the whole block is passed over and _FileData comes
            ' back unchanged, placeholders included.
            If dtIssItm.Rows.Count > 0 Then

                sb.AppendLine("<table id='tblproList'  cellspacing='0' cellpadding='2' style='" & printTable.TableStyle & "'>")
                sb.AppendLine("<thead>")

                sb.AppendLine("      <tr style='" & printTable.HeaderRowStyle & "' >")

                ' Header cells are written in printTable.Fields order for visible fields only; the
                ' body and footer loops use the same order and the same Visible test so their
                ' cells sit under these titles.
                For Each _fld As PrintField In printTable.Fields
                    If _fld.Visible = True Then
                        sb.AppendLine("<th style='" & _fld.HeaderStyle & printTable.HeaderDefaultCellStyle & "'>" & _fld.Title & "</th>")
                    End If
                Next

                sb.AppendLine("      </tr>")
                sb.AppendLine("     </thead>")
                totalIssueQty = 0
                sb.AppendLine("     <tbody>")
                Dim dtIssItmP As DataTable

                ' SlNo, sum and grandamountTot carry over from row to row across the whole table;
                ' totalIssueQty is rebuilt for each row and reqQty is overwritten whenever a
                ' requested quantity is printed.
                For irow As Integer = 0 To dtIssItm.Rows.Count - 1

                    ' Sums ISSUEDQTY over every row with the same ITC_ALIAS, meaning all batches
                    ' of the item, issued or not, for the skip check below. Single quotes are doubled
                    ' so an alias containing an apostrophe still forms a valid filter expression; a
                    ' null alias matches the other rows without one.
                    dtIssItmP = dtIssAll.Select("ISNULL(itc_alias, '')='" & dtIssItm.Rows(irow)("ITC_ALIAS").ToString().Replace("'", "''") & "'").CopyToDataTable
                    ' Reset for each row so every item's total starts at zero; a null ISSUEDQTY
                    ' adds nothing. Example: batches with ISSUEDQTY 6, null and 4 give a total of
                    ' 10.
                    totalIssueQty = 0
                    For jrow As Integer = 0 To dtIssItmP.Rows.Count - 1
                        totalIssueQty = totalIssueQty + If(IsDBNull(dtIssItmP.Rows(jrow)("ISSUEDQTY")), 0, CDbl(dtIssItmP.Rows(jrow)("ISSUEDQTY")))
                    Next


                    ' An outstanding row whose item is already fully covered by issued batches is
                    ' left out. Example: REQQTY 10 with issued batches of 6 and 4 gives 10 - 10 =
                    ' 0, so the Issued='N' row is skipped; with only the 6 issued the difference
                    ' is 4 and the row prints. In the issued-only view every row has Issued='Y',
                    ' so nothing is skipped there.
                    If CDbl(dtIssItm.Rows(irow)("REQQTY")) - Convert.ToDouble(totalIssueQty) = 0 And dtIssItm.Rows(irow)("Issued") = "N" Then
                        Continue For
                    End If

                    sb.AppendLine("      <tr style='" & printTable.ItemRowStyle & "' >")


                    ' Each visible field writes its cell through the Case matching its Id; a field
                    ' Id with no Case here writes no cell for that row, so a new column needs its
                    ' own Case to stay aligned with the header.
                    For Each _fld As PrintField In printTable.Fields
                        If _fld.Visible = True Then
                            Select Case _fld.Id

                                ' Rows of the same item share one serial number: a row whose
                                ' ITC_ALIAS equals that of the row before it in dtIssItm gets an
                                ' empty cell and leaves SlNo unchanged. Example: aliases A, A, B
                                ' give 1, blank, 2. The row before is taken from dtIssItm even
                                ' when the Continue above left it out of the print.
                                Case "Sl#"
                                    If irow <> 0 Then
                                        If dtIssItm.Rows(irow - 1).Item("ITC_ALIAS").ToString() = dtIssItm.Rows(irow).Item("ITC_ALIAS").ToString() Then
                                            sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                        Else
                                            SlNo = SlNo + 1
                                            sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & SlNo & "</td>")
                                        End If
                                    Else
                                        SlNo = SlNo + 1
                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & SlNo & "</td>")
                                    End If

                                ' A null alias gives an empty cell; otherwise the upper-cased,
                                ' HTML-encoded code appears only on the first row of its run,
                                ' following the same rule as Sl#.
                                Case "ItemCode"
                                    If Not IsDBNull(dtIssItm.Rows(irow)("ITC_ALIAS")) Then
                                        If irow <> 0 Then
                                            If dtIssItm.Rows(irow - 1).Item("ITC_ALIAS").ToString() = dtIssItm.Rows(irow).Item("ITC_ALIAS").ToString() Then
                                                sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                            Else
                                                sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & HttpUtility.HtmlEncode(StrConv(dtIssItm.Rows(irow)("ITC_ALIAS"), VbStrConv.Uppercase)) & "</td>")
                                            End If
                                        Else
                                            sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & HttpUtility.HtmlEncode(StrConv(dtIssItm.Rows(irow)("ITC_ALIAS"), VbStrConv.Uppercase)) & "</td>")
                                        End If
                                    Else
                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                    End If

                                ' Category, Manufacturer and Rack repeat on every row of an item,
                                ' unlike the grouped columns; Manufacturer is proper-cased and the
                                ' other two upper-cased.
                                Case "Category"
                                    sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & HttpUtility.HtmlEncode(StrConv(dtIssItm.Rows(irow)("MEDCAT").ToString(), VbStrConv.Uppercase)) & "</td>")
                                Case "Manufacturer"
                                    sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & HttpUtility.HtmlEncode(StrConv(dtIssItm.Rows(irow)("MFC_DESC").ToString(), VbStrConv.ProperCase)) & "</td>")

                                Case "Rack"
                                    sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & HttpUtility.HtmlEncode(StrConv(dtIssItm.Rows(irow)("RKC_DESC").ToString(), VbStrConv.Uppercase)) & "</td>")

                                ' Description follows the first-row-of-run rule, showing ITEMNAME
                                ' upper-cased and HTML-encoded.
                                Case "Description"
                                    If irow <> 0 Then
                                        If dtIssItm.Rows(irow - 1).Item("ITC_ALIAS").ToString() = dtIssItm.Rows(irow).Item("ITC_ALIAS").ToString() Then
                                            sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                        Else
                                            sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & HttpUtility.HtmlEncode(StrConv(dtIssItm.Rows(irow)("ITEMNAME").ToString(), VbStrConv.Uppercase)) & "</td>")
                                        End If
                                    Else
                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & HttpUtility.HtmlEncode(StrConv(dtIssItm.Rows(irow)("ITEMNAME").ToString(), VbStrConv.Uppercase)) & "</td>")
                                    End If
                                ' The alternate name is left blank when ISSITEM is null, or when
                                ' the issued item's alias equals the requested alias after
                                ' trimming and upper-casing (so "ab1 " and "AB1" count as the same
                                ' item); otherwise ISSITEM is shown on the first row of the run.
                                Case "AlternateItem"
                                    If Not IsDBNull(dtIssItm.Rows(irow)("ISSITEM")) Then
                                        If dtIssItm.Rows(irow)("ITC_ALIAS").ToString().ToUpper().Trim() = dtIssItm.Rows(irow)("ISSITALIAS").ToString().ToUpper().Trim() Then
                                            sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                        ElseIf irow <> 0 Then
                                            If dtIssItm.Rows(irow - 1).Item("ITC_ALIAS").ToString() = dtIssItm.Rows(irow).Item("ITC_ALIAS").ToString() Then
                                                sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                            Else
                                                sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & HttpUtility.HtmlEncode(StrConv(dtIssItm.Rows(irow)("ISSITEM").ToString(), VbStrConv.Uppercase)) & "</td>")
                                            End If
                                        Else
                                            sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & HttpUtility.HtmlEncode(StrConv(dtIssItm.Rows(irow)("ISSITEM").ToString(), VbStrConv.Uppercase)) & "</td>")
                                        End If
                                    Else
                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                    End If

                                ' The batch number appears only when BATCHNO is present and
                                ' MCC_BATCHRQD is non-null and not "N"; items flagged "N" or
                                ' carrying no flag get an empty cell on every batch row.
                                Case "Batch #"
                                    If Not IsDBNull(dtIssItm.Rows(irow)("BATCHNO")) Then
                                        If Not IsDBNull(dtIssItm.Rows(irow)("MCC_BATCHRQD")) Then
                                            If dtIssItm.Rows(irow)("MCC_BATCHRQD") = "N" Then
                                                sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                            Else
                                                sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & HttpUtility.HtmlEncode(StrConv(dtIssItm.Rows(irow)("BATCHNO").ToString(), VbStrConv.Uppercase)) & "</td>")
                                            End If
                                        Else
                                            sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                        End If
                                    Else
                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                    End If
                                ' Expiry follows the same MCC_BATCHRQD rule as Batch # and is
                                ' written through GenFunction.GetDateString in dd/MM/yyyy form.
                                Case "Exp.Date"
                                    If Not IsDBNull(dtIssItm.Rows(irow)("EXPDATE")) Then
                                        If Not IsDBNull(dtIssItm.Rows(irow)("MCC_BATCHRQD")) Then
                                            If dtIssItm.Rows(irow)("MCC_BATCHRQD") = "N" Then
                                                sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                            Else
                                                sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(New GenFunction().GetDateString(dtIssItm.Rows(irow)("EXPDATE"), "dd/MM/yyyy"), VbStrConv.ProperCase) & "</td>")
                                            End If
                                        Else
                                            sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                        End If
                                    Else
                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                    End If
                                ' SRC_UOMTYPE maps "N" to No. and "S" to Pack, and every other
                                ' non-null code falls through to Box; the unit shows only on the
                                ' first row of a run.
                                Case "Req.Unit"
                                    If Not IsDBNull(dtIssItm.Rows(irow)("SRC_UOMTYPE")) Then
                                        If irow <> 0 Then
                                            If dtIssItm.Rows(irow - 1).Item("ITC_ALIAS").ToString() = dtIssItm.Rows(irow).Item("ITC_ALIAS").ToString() Then
                                                sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                            Else
                                                Dim Issueunit As String = ""

                                                If dtIssItm.Rows(irow)("SRC_UOMTYPE") = "N" Then
                                                    Issueunit = "No."
                                                ElseIf dtIssItm.Rows(irow)("SRC_UOMTYPE") = "S" Then
                                                    Issueunit = "Pack"
                                                Else
                                                    Issueunit = "Box"
                                                End If

                                                sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(Issueunit, VbStrConv.ProperCase) & "</td>")
                                            End If
                                        Else
                                            Dim Issueunit As String = ""

                                            If dtIssItm.Rows(irow)("SRC_UOMTYPE") = "N" Then
                                                Issueunit = "No."
                                            ElseIf dtIssItm.Rows(irow)("SRC_UOMTYPE") = "S" Then
                                                Issueunit = "Pack"
                                            Else
                                                Issueunit = "Box"
                                            End If

                                            sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(Issueunit, VbStrConv.ProperCase) & "</td>")
                                        End If
                                    Else
                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                    End If

                                Case "Req.Qty"
                                    ' Like the other grouped cells, the requested quantity is
                                    ' written once per run of equal ITC_ALIAS, so an item issued
                                    ' from three batches shows it on the first batch row only.
                                    If Not IsDBNull(dtIssItm.Rows(irow)("SRN_UOMQTY")) Then
                                        If irow <> 0 Then
                                            If dtIssItm.Rows(irow - 1).Item("ITC_ALIAS").ToString() = dtIssItm.Rows(irow).Item("ITC_ALIAS").ToString() Then
                                                sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                            Else
                                                ' reqQty goes out without FormatNumber, so this cell
                                                ' shows the stored value's own digits. Req.Qty(No.)
                                                ' below, by contrast, rounds to a whole number.
                                                reqQty = dtIssItm.Rows(irow)("SRN_UOMQTY")
                                                sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(reqQty, VbStrConv.ProperCase) & "</td>")
                                            End If
                                        Else
                                            reqQty = dtIssItm.Rows(irow)("SRN_UOMQTY")
                                            sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(reqQty, VbStrConv.ProperCase) & "</td>")
                                        End If


                                    Else
                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                    End If

                                ' REQQTY is formatted with no decimals, so a stored 12.6 prints as
                                ' 13, and it too is shown once per run.
                                Case "Req.Qty(No.)"
                                    If Not IsDBNull(dtIssItm.Rows(irow)("REQQTY")) Then
                                        If irow <> 0 Then
                                            If dtIssItm.Rows(irow - 1).Item("ITC_ALIAS").ToString() = dtIssItm.Rows(irow).Item("ITC_ALIAS").ToString() Then
                                                sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                            Else
                                                reqQty = dtIssItm.Rows(irow)("REQQTY")
                                                sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(FormatNumber(Convert.ToDouble(reqQty), 0), VbStrConv.ProperCase) & "</td>")
                                            End If
                                        Else
                                            reqQty = dtIssItm.Rows(irow)("REQQTY")
                                            sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(FormatNumber(Convert.ToDouble(reqQty), 0), VbStrConv.ProperCase) & "</td>")
                                        End If
                                    Else
                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                    End If

                                ' Iss.Unit applies the same N / S / other mapping as Req.Unit,
                                ' here to SIC_UOMTYPE, once per run of equal ITC_ALIAS.
                                Case "Iss.Unit"

                                    If Not IsDBNull(dtIssItm.Rows(irow)("SIC_UOMTYPE")) Then
                                        If irow <> 0 Then
                                            If dtIssItm.Rows(irow - 1).Item("ITC_ALIAS").ToString() = dtIssItm.Rows(irow).Item("ITC_ALIAS").ToString() Then
                                                sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                            Else
                                                Dim Issueunit As String = ""

                                                If dtIssItm.Rows(irow)("SIC_UOMTYPE") = "N" Then
                                                    Issueunit = "No."
                                                ElseIf dtIssItm.Rows(irow)("SIC_UOMTYPE") = "S" Then
                                                    Issueunit = "Pack"
                                                Else
                                                    Issueunit = "Box"
                                                End If

                                                sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(Issueunit, VbStrConv.ProperCase) & "</td>")
                                            End If
                                        Else
                                            Dim Issueunit As String = ""

                                            If dtIssItm.Rows(irow)("SIC_UOMTYPE") = "N" Then
                                                Issueunit = "No."
                                            ElseIf dtIssItm.Rows(irow)("SIC_UOMTYPE") = "S" Then
                                                Issueunit = "Pack"
                                            Else
                                                Issueunit = "Box"
                                            End If

                                            sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(Issueunit, VbStrConv.ProperCase) & "</td>")
                                        End If
                                    Else
                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                    End If

                                ' Issued unit quantities are printed on each batch row rather than
                                ' once per item, to DecQty decimals, with a space ahead of the
                                ' number inside the cell.
                                Case "Iss.Qty"
                                    If Not IsDBNull(dtIssItm.Rows(irow)("SIN_UOMQTY")) Then
                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'> " & StrConv(FormatNumber(CDbl(dtIssItm.Rows(irow)("SIN_UOMQTY")), DecQty), VbStrConv.ProperCase) & "</td>")
                                    Else
                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                    End If

                                ' MRP shows ITN_ORIGINALMRP and MRPFINAL below shows the MRP
                                ' column; both print on every row to HonDec decimals.
                                Case "MRP"
                                    If Not IsDBNull(dtIssItm.Rows(irow)("ITN_ORIGINALMRP")) Then
                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'> " & StrConv(FormatNumber(CDbl(dtIssItm.Rows(irow)("ITN_ORIGINALMRP")), HonDec), VbStrConv.ProperCase) & "</td>")
                                    Else
                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                    End If

                                Case "MRPFINAL"
                                    If Not IsDBNull(dtIssItm.Rows(irow)("MRP")) Then
                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'> " & StrConv(FormatNumber(CDbl(dtIssItm.Rows(irow)("MRP")), HonDec), VbStrConv.ProperCase) & "</td>")
                                    Else
                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                    End If


                                ' Only this case adds to sum, so the footer quantity total is
                                ' filled only when the Iss.Qty(No) field is visible.
                                Case "Iss.Qty(No)"
                                    If Not IsDBNull(dtIssItm.Rows(irow)("ISSUEDQTY")) Then
                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(FormatNumber(CDbl(dtIssItm.Rows(irow)("ISSUEDQTY")), DecQty), VbStrConv.ProperCase) & "</td>")
                                        ' Val reads the number from the value's text; with
                                        ' ISSUEDQTY values 6 and 4 on two printed rows, sum ends
                                        ' at 10.
                                        sum = sum + Val(dtIssItm.Rows(irow)("ISSUEDQTY"))
                                    Else
                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                    End If

                                ' The balance is printed on every row, not only the first of a
                                ' run, to DecQty decimals.
                                Case "Bal.Qty"

                                    If Not IsDBNull(dtIssItm.Rows(irow)("BALQTY")) Then

                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(FormatNumber(CDbl(dtIssItm.Rows(irow)("BALQTY")), DecQty), VbStrConv.ProperCase) & "</td>")

                                    Else

                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")

                                    End If

                                ' Yes or No is derived from the Issued flag and shown once per
                                ' run; a null flag writes no cell at all for this field.
                                Case "Issued"
                                    If Not IsDBNull(dtIssItm.Rows(irow)("Issued")) Then
                                        If irow <> 0 Then
                                            If dtIssItm.Rows(irow - 1).Item("ITC_ALIAS").ToString() = dtIssItm.Rows(irow).Item("ITC_ALIAS").ToString() Then
                                                sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                            Else
                                                If dtIssItm.Rows(irow).Item("Issued") = "Y" Then
                                                    sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>Yes</td>")
                                                Else
                                                    sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>No</td>")
                                                End If


                                            End If
                                        Else
                                            If dtIssItm.Rows(irow).Item("Issued") = "Y" Then
                                                sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>Yes</td>")
                                            Else
                                                sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>No</td>")
                                            End If
                                        End If


                                    End If

                                ' grandamountTot grows only here, so the footer amount is filled
                                ' only when the Amount field is visible. Example: amounts 120.5
                                ' and 79.5 give 200, shown as 200.00 when HonDec is 2.
                                Case "Amount"
                                    If Not IsDBNull(dtIssItm.Rows(irow)("AMOUNT")) Then
                                        grandamountTot = grandamountTot + CDbl(dtIssItm.Rows(irow)("AMOUNT"))
                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & FormatNumber(CDbl(dtIssItm.Rows(irow)("AMOUNT")), HonDec) & "</td>")

                                    Else
                                        sb.AppendLine("<td style='" & _fld.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                    End If
                            End Select
                        End If
                    Next

                    sb.AppendLine("      </tr>")

                Next

                ' The footer row is written inside tbody after the item rows and visits the same
                ' visible fields in the same order, so its cells line up with the header.
                sb.AppendLine("<tr style='" & printTable.FooterRowStyle & "' >")

                For Each _fld As PrintField In printTable.Fields
                    If _fld.Visible = True Then

                        Select Case _fld.Id
                            ' The Iss.Qty column carries the word Total as the label for the
                            ' figures in the Iss.Qty(No) and Amount columns.
                            Case "Iss.Qty"
                                sb.AppendLine("<td style='" & _fld.FooterStyle & printTable.FooterDefaultCellStyle & "'>Total</td>")
                            Case "Amount"
                                sb.AppendLine("<td style='" & _fld.FooterStyle & printTable.FooterDefaultCellStyle & "'>" & StrConv(FormatNumber(Convert.ToDouble(grandamountTot), HonDec), VbStrConv.ProperCase) & "</td>")
                            Case "Iss.Qty(No)"
                                ' sum goes out as its plain Decimal text without FormatNumber, so
                                ' it does not follow DecQty; a total of 10 prints as 10, not
                                ' 10.00.
                                sb.AppendLine("<td style='" & _fld.FooterStyle & printTable.FooterDefaultCellStyle & "'>" & sum & "</td>")
                            Case Else
                                sb.AppendLine("<td style='" & _fld.FooterStyle & printTable.FooterDefaultCellStyle & "'></td>")
                        End Select

                    End If
                Next
                sb.AppendLine("</tr>")
                sb.AppendLine("     </tbody>")
                sb.AppendLine("</table>")

                ' Replace substitutes every occurrence of [Item List] in the template with the
                ' finished table markup.
                _FileData = _FileData.Replace("[Item List]", sb.ToString())

                ' Request-level details come from the first row kept after filtering and sorting,
                ' so they are taken from whichever view was printed.
                If Not IsDBNull(dtIssItm.Rows(0)("INDENTNO")) Then
                    _FileData = _FileData.Replace("[IndentNo]", HttpUtility.HtmlEncode(StrConv(dtIssItm.Rows(0)("INDENTNO"), VbStrConv.ProperCase)))
                Else
                    _FileData = _FileData.Replace("[IndentNo]", "")
                End If

                If type = "S" Then
                    If Not IsDBNull(dtIssItm.Rows(0)("REQDATE")) Then
                        ' The request date is written as dd/MM/yyyy hh:mm tt on a 12-hour clock
                        ' and then upper-cased, so the AM/PM marker prints in capitals.
                        _FileData = _FileData.Replace("[ReqDate]", StrConv(New GenFunction().GetDateString(dtIssItm.Rows(0)("REQDATE"), "dd/MM/yyyy hh:mm tt"), VbStrConv.Uppercase))
                    Else
                        _FileData = _FileData.Replace("[ReqDate]", "")
                    End If

                    If Not IsDBNull(dtIssItm.Rows(0)("REQBY")) Then
                        _FileData = _FileData.Replace("[ReqBy]", HttpUtility.HtmlEncode(StrConv(dtIssItm.Rows(0)("REQBY"), VbStrConv.Uppercase)))
                    Else
                        _FileData = _FileData.Replace("[ReqBy]", "")
                    End If
                End If

            End If

        Catch ex As Exception
            ' On any exception the method name, message and request URL are passed to the log, and
            ' a ShowError script is run on the page; _FileData keeps whatever replacements were
            ' made before the failure.
            objGenFun.AddToLogFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

End Class
