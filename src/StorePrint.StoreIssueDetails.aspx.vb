' Fills a store-issue print template with an HTML item table and a few header values. The template
' text comes in by reference; hospital inventory settings and the current counter's store
' parameters set the decimal places and the price mode. The issue type picks one of three queries.
' The columns, titles and styles come from the template's own "[Item List]" print-table
' definition, and issued-quantity and amount totals are summed while rows are written, then shown
' in a footer row. Any exception is logged and reported to the browser, and the template keeps
' whatever replacements were made before the failure.
Imports System.Reflection.MethodBase
Imports System.Web.HttpContext
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.PdfGenerator

Partial Class Store_StorePrint
    Inherits System.Web.UI.Page
#Region "MRR"

    ''' <summary>
    ''' _FileData is both the input template and the output, and its placeholders are replaced in
    ''' place. type "S" uses GetStoreIssueItemDetails, "SS" uses the store-to-store query with the
    ''' session counter and simulate flag, and any other value uses the direct-issue query. Nothing
    ''' is returned, and errors surface only through the log and the client script.
    ''' </summary>
    Public Sub GetStoreIssueDetails(ByRef _FileData As String, ByVal SicSlNo As String, ByVal type As String)
        Try
            Dim dtStoreIssueDtls As New DataTable
            Dim itemCount As Integer = 0
            Dim sb As New Text.StringBuilder
            Dim objStoreBLL As New PharmacyStoreBLL
            Dim totalQty As Decimal = 0.0
            Dim totalAmount As Decimal = 0.0
            Dim sSimulateFlag As String = ""
            ' Only the first settings row is read, so an empty settings table throws and lands in
            ' the Catch. iInvDec sets the decimal places for every formatted quantity, price and
            ' amount below.
            Dim dtInvSettings As DataTable = New PharmacyStoreBLL().GetInventorySettingsForHospital()
            Dim iBillDec As Integer = dtInvSettings.Rows(0).Item("HON_DECIMAL")
            Dim iInvDec As Integer = dtInvSettings.Rows(0).Item("HON_INVENTORYDECIMAL")
            ' Parameters are looked up by the session's "StoreCounter". With no row, sSimulateFlag
            ' stays "", so the MRP column falls back to ITN_PRATE and "" is passed to the issue
            ' queries.
            Dim dtStoreParams As DataTable = objStoreBLL.GetStoreParams(Session("StoreCounter"))
            Dim printTableList As New PrintTableList
            Dim printTable As New PrintTable
            Dim genFunObj As New GenFunction
            Dim iGRNQTYDecimal As Integer
            If dtStoreParams.Rows.Count > 0 Then
                iGRNQTYDecimal = dtStoreParams.Rows(0).Item("PSN_GRNQTYDECIMAL")
                sSimulateFlag = dtStoreParams.Rows(0).Item("PSC_SIAMT")
            End If
            If type = "S" Then
                dtStoreIssueDtls = objStoreBLL.GetStoreIssueItemDetails(Trim(SicSlNo))
            ElseIf type = "SS" Then
                dtStoreIssueDtls = objStoreBLL.GetStoreToStoreIssueDetails(Trim(SicSlNo), Session("StoreCounter"), sSimulateFlag)
            Else
                dtStoreIssueDtls = objStoreBLL.GetDirectStoreIssueItemDetails(Trim(SicSlNo), sSimulateFlag)
            End If
            ' With no detail rows the table is not built and the "[Item List]" placeholder is left
            ' in the template as it is.
            If dtStoreIssueDtls.Rows.Count > 0 Then
                ' The print-table list is built from the template text itself, and the definition
                ' picked is the one keyed by the same "[Item List]" string that is replaced later.
                printTableList = genFunObj.GetPrintTable(_FileData)
                printTable = printTableList.GetPrintTable("[Item List]")

                ' Each cell's style is the field's own style followed by the table's default cell
                ' style. Titles are inserted without any encoding.
                sb.AppendLine("<table id='tblproList'  cellspacing='0' cellpadding='2' style='" & printTable.TableStyle & "'>")
                sb.AppendLine("<thead>")
                sb.AppendLine("      <tr style='" & printTable.HeaderRowStyle & "' >")
                ' The body and footer loops walk the same Fields list with the same Visible test,
                ' so the columns line up as long as each visible field Id has a matching Case in
                ' the body.
                For Each printField As PrintField In printTable.Fields
                    If printField.Visible Then
                        sb.AppendLine("<th style='" & printField.HeaderStyle & printTable.HeaderDefaultCellStyle & "'>" & printField.Title & "</th>")
                    End If
                Next
                sb.AppendLine("      </tr>")
                sb.AppendLine("     </thead>")
                sb.AppendLine("     <tbody >")
                For i As Integer = 0 To dtStoreIssueDtls.Rows.Count - 1
                    ' The serial number is 1-based and counts every row, so the third data row
                    ' prints 3 in the "Sl#" column.
                    itemCount += 1
                    ' The issued quantity is summed for every row, whether or not the
                    ' "Iss.Qty(No)" column is visible, and null rows are skipped. For example, 2.5
                    ' and 4 give 6.5.
                    If Not IsDBNull(dtStoreIssueDtls.Rows(i)("ISSUEDQTY")) Then
                        totalQty += CDbl(dtStoreIssueDtls.Rows(i)("ISSUEDQTY"))
                    End If
                    sb.AppendLine("      <tr style='" & printTable.ItemRowStyle & "' >")
                    For Each printField As PrintField In printTable.Fields
                        If printField.Visible Then
                            ' A visible field whose Id matches no Case writes no cell for that
                            ' row.
                            Select Case printField.Id
                                Case "Sl#"
                                    sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & itemCount & "</td>")
                                Case "ItemCode"
                                    sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(dtStoreIssueDtls.Rows(i)("ITC_ALIAS").ToString(), VbStrConv.ProperCase) & "</td>")
                                Case "Category"
                                    sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(dtStoreIssueDtls.Rows(i)("MEDCAT").ToString(), VbStrConv.Uppercase) & "</td>")
                                Case "Description"
                                    sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(dtStoreIssueDtls.Rows(i)("ITEMNAME").ToString(), VbStrConv.Uppercase) & "</td>")
                                Case "Manufacturer"
                                    sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(dtStoreIssueDtls.Rows(i)("MFC_DESC").ToString(), VbStrConv.ProperCase) & "</td>")
                                Case "Batch"
                                    ' A batch number only prints when it is present and BATCHRQD
                                    ' is not "N". A null batch or flag gives an empty cell.
                                    If Not IsDBNull(dtStoreIssueDtls.Rows(i)("BATCHNO")) Then
                                        If Not IsDBNull(dtStoreIssueDtls.Rows(i)("BATCHRQD")) Then
                                            If dtStoreIssueDtls.Rows(i)("BATCHRQD") = "N" Then
                                                sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                            Else
                                                sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(dtStoreIssueDtls.Rows(i)("BATCHNO").ToString(), VbStrConv.Uppercase) & "</td>")
                                            End If
                                        Else
                                            sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                        End If
                                    Else
                                        sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                    End If
                                Case "Exp.Date"
                                    If Not IsDBNull(dtStoreIssueDtls.Rows(i)("EXPDATE")) Then
                                        ' The expiry date goes through CDate and GetDateString
                                        ' with a day/month/year pattern. A value that is not a
                                        ' date throws and aborts the whole print.
                                        sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(New GenFunction().GetDateString(CDate(dtStoreIssueDtls.Rows(i)("EXPDATE")), "dd/MM/yyyy"), VbStrConv.ProperCase) & "</td>")
                                    Else
                                        sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                    End If
                                Case "Req.Qty"
                                    ' Unlike the other quantities, REQQTY is printed as its raw
                                    ' string with no iInvDec rounding. A null value prints as an
                                    ' empty cell.
                                    sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(dtStoreIssueDtls.Rows(i)("REQQTY").ToString(), VbStrConv.Uppercase) & "</td>")
                                Case "Unit"
                                    ' The unit code maps N, S and B to fixed labels. Any other
                                    ' non-null code still writes a cell, but an empty one.
                                    Dim sUOMTyp As String = ""
                                    If Not IsDBNull(dtStoreIssueDtls.Rows(i)("SIC_UOMTYPE")) Then
                                        If dtStoreIssueDtls.Rows(i)("SIC_UOMTYPE") = "N" Then
                                            sUOMTyp = "No."
                                        ElseIf dtStoreIssueDtls.Rows(i)("SIC_UOMTYPE") = "S" Then
                                            sUOMTyp = "Pack:"
                                        ElseIf dtStoreIssueDtls.Rows(i)("SIC_UOMTYPE") = "B" Then
                                            sUOMTyp = "Box"
                                        End If
                                        sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & sUOMTyp & "</td>")
                                    Else
                                        sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                    End If
                                Case "RackNo"
                                    sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(dtStoreIssueDtls.Rows(i)("RKC_DESC").ToString(), VbStrConv.Uppercase) & "</td>")
                                Case "Iss.Qty"
                                    If Not IsDBNull(dtStoreIssueDtls.Rows(i)("SIN_UOMQTY")) Then
                                        ' FormatNumber uses iInvDec decimals with digit grouping
                                        ' turned off. For example, 1234.5 with iInvDec 2 prints
                                        ' "1234.50".
                                        sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(FormatNumber(CDbl(dtStoreIssueDtls.Rows(i)("SIN_UOMQTY")), iInvDec, TriState.UseDefault, TriState.UseDefault, TriState.False), VbStrConv.Uppercase) & "</td>")
                                    Else
                                        sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                    End If

                                Case "Iss.Qty(No)"
                                    If Not IsDBNull(dtStoreIssueDtls.Rows(i)("ISSUEDQTY")) Then
                                        sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(FormatNumber(CDbl(dtStoreIssueDtls.Rows(i)("ISSUEDQTY")), iInvDec, TriState.UseDefault, TriState.UseDefault, TriState.False), VbStrConv.ProperCase) & "</td>")
                                    Else
                                        sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                    End If
                                Case "Bal.Qty"
                                    If Not IsDBNull(dtStoreIssueDtls.Rows(i)("BALQTY")) Then
                                        sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(FormatNumber(CDbl(dtStoreIssueDtls.Rows(i)("BALQTY")), iInvDec, TriState.UseDefault, TriState.UseDefault, TriState.False), VbStrConv.ProperCase) & "</td>")
                                    Else
                                        sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                    End If
                                Case "MRP"
                                    ' When the store's flag is "M" this column shows MRP, and
                                    ' otherwise it shows ITN_PRATE. The same flag was passed to
                                    ' the "SS" and direct-issue queries.
                                    If sSimulateFlag = "M" Then
                                        If Not IsDBNull(dtStoreIssueDtls.Rows(i)("MRP")) Then
                                            sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(FormatNumber(CDbl(dtStoreIssueDtls.Rows(i)("MRP")), iInvDec, TriState.UseDefault, TriState.UseDefault, TriState.False), VbStrConv.ProperCase) & "</td>")
                                        Else
                                            sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                        End If
                                    Else
                                        If Not IsDBNull(dtStoreIssueDtls.Rows(i)("ITN_PRATE")) Then
                                            sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(FormatNumber(CDbl(dtStoreIssueDtls.Rows(i)("ITN_PRATE")), iInvDec, TriState.UseDefault, TriState.UseDefault, TriState.False), VbStrConv.ProperCase) & "</td>")
                                        Else
                                            sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                        End If
                                    End If
                                Case "ORIGINALMRP"
                                    If Not IsDBNull(dtStoreIssueDtls.Rows(i)("ITN_ORIGINALMRP")) Then
                                        sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & StrConv(FormatNumber(CDbl(dtStoreIssueDtls.Rows(i)("ITN_ORIGINALMRP")), iInvDec, TriState.UseDefault, TriState.UseDefault, TriState.False), VbStrConv.ProperCase) & "</td>")
                                    Else
                                        sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                    End If
                                Case "Amount"
                                    If Not IsDBNull(dtStoreIssueDtls.Rows(i)("AMOUNT")) Then
                                        ' The amount total grows only while the Amount column is
                                        ' visible and the value is non-null. For example, 120.5
                                        ' and 79.5 give a footer of "200.00" when iInvDec is 2.
                                        totalAmount += CDbl(dtStoreIssueDtls.Rows(i)("AMOUNT"))
                                        sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & FormatNumber(CDbl(dtStoreIssueDtls.Rows(i)("AMOUNT")), iInvDec, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                    Else
                                        sb.AppendLine("<td style='" & printField.ItemStyle & printTable.ItemDefaultCellStyle & "'></td>")
                                    End If
                            End Select
                        End If
                    Next
                    sb.AppendLine("      </tr>")
                Next
                sb.AppendLine("     </tbody>")
                ' The footer row is written after the tbody closes. The "Total" label sits under
                ' the Iss.Qty column, so a template that hides that column shows no label.
                sb.AppendLine("<tr style='" & printTable.FooterRowStyle & "' >")
                For Each printField As PrintField In printTable.Fields
                    If printField.Visible Then
                        Select Case printField.Id
                            Case "Iss.Qty"
                                sb.AppendLine("<td style='" & printField.FooterStyle & printTable.FooterDefaultCellStyle & "'>Total</td>")
                            Case "Amount"
                                ' The footer total is rounded to iInvDec like the row amounts, so
                                ' the rounded row values may not add up exactly to the printed
                                ' total.
                                sb.AppendLine("<td style='" & printField.FooterStyle & printTable.FooterDefaultCellStyle & "'>" & StrConv(FormatNumber(CDbl(totalAmount), iInvDec, TriState.UseDefault, TriState.UseDefault, TriState.False), VbStrConv.ProperCase) & "</td>")
                            Case "Iss.Qty(No)"
                                ' totalQty is printed with the default Decimal-to-string
                                ' conversion and is not rounded to iInvDec. For example, 6.5 stays
                                ' "6.5".
                                sb.AppendLine("<td style='" & printField.FooterStyle & printTable.FooterDefaultCellStyle & "'>" & totalQty & "</td>")
                            Case Else
                                sb.AppendLine("<td style='" & printField.FooterStyle & printTable.FooterDefaultCellStyle & "'></td>")
                        End Select
                    End If
                Next
                sb.AppendLine("</tr>")
                sb.AppendLine("     </table>")
                ' String.Replace substitutes every occurrence of "[Item List]" in the template,
                ' not just the first.
                _FileData = _FileData.Replace("[Item List]", sb.ToString())
            End If
            ' The indent number comes from the first row only, and the other rows are not read. A
            ' null value, or no rows, clears the placeholder.
            If dtStoreIssueDtls.Rows.Count > 0 AndAlso Not IsDBNull(dtStoreIssueDtls.Rows(0)("INDENTNO")) Then
                _FileData = _FileData.Replace("[IndentNo]", StrConv(CStr(dtStoreIssueDtls.Rows(0)("INDENTNO")), VbStrConv.ProperCase))
            Else
                _FileData = _FileData.Replace("[IndentNo]", "")
            End If
            ' "[ReqDate]" is filled only for type "S" with at least one row. For other types, or
            ' with no rows, the placeholder stays in the output.
            If type = "S" AndAlso dtStoreIssueDtls.Rows.Count > 0 Then
                If Not IsDBNull(dtStoreIssueDtls.Rows(0)("REQDATE")) Then
                    ' The request date uses a 12-hour clock with an AM/PM marker, and the result
                    ' is uppercased.
                    _FileData = _FileData.Replace("[ReqDate]", StrConv(New GenFunction().GetDateString(CDate(dtStoreIssueDtls.Rows(0)("REQDATE")), "dd/MM/yyyy hh:mm tt"), VbStrConv.Uppercase))
                Else
                    _FileData = _FileData.Replace("[ReqDate]", "")
                End If
            End If
        Catch ex As Exception
            ' The method name, the message and the request's raw URL are logged, then a client
            ' script is registered to show the error. The exception is not rethrown, so the caller
            ' goes on with the template as modified up to the failure.
            objGenFun.AddToLogFile("Method : " & GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

#End Region
End Class
