' Fills a supplier return statement print template, held as text in the ByRef _FileData, with data
' for one return identified by crcSlno. The template is first parsed for its "[Item List]" table
' definition, and the work goes ahead only when that definition exists. When it does, the return
' rows are loaded, and header placeholders are filled from the first row. An HTML item table is
' then built whose columns follow the template's field order and visibility, while per-row amounts
' are summed. Last, the summary placeholders are replaced with those totals. Any exception is
' logged and a "Print Failed" error script is sent to the page.
#Region "Designer Namespace"
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web

#End Region
Partial Class Store_StorePrint
    Inherits System.Web.UI.Page
#Region "Methods"

    ''' <summary>
    ''' _FileData comes in as the raw template and leaves with every placeholder it covers replaced.
    ''' crcSlno selects the return whose rows fill it.
    ''' </summary>
    Public Sub GetReturnStatementDetails(ByRef _FileData As String, ByVal crcSlno As String)
        Try
            Dim objPharBLL As New PharmacyStoreBLL
            Dim strPrintData As New Text.StringBuilder()
            ' VB Doubles start at zero, so these running totals begin at 0 without explicit
            ' initialisation.
            Dim decGrossValue, decReturnamt, GrossTotal As Double
            Dim decRejTotal, rejAmt, repAmt, decRepTotal As Double
            Dim decTaxAmount As Double = 0
            Dim decTotalTax As Double = 0
            Dim decTotalAmount As Double = 0
            Dim objGenFun As New GenFunction()
            Dim dtFieldDetails As PrintTableList = New PrintTableList
            ' GetPrintTable reads table definitions (styles and fields) out of the template text
            ' itself. That is why it runs before any placeholder in _FileData is replaced.
            dtFieldDetails = objGenFun.GetPrintTable(_FileData)
            Dim dtHospPara As DataTable = New PharmacyStoreBLL().GetInventorySettingsForHospital
            ' Only the first settings row is used. Its HON_DECIMAL sets the decimal places for
            ' every amount FormatNumber prints below.
            Dim decimalValue As Integer = dtHospPara.Rows(0).Item("HON_DECIMAL")
            Dim PsnGrnqtydecimal As Integer = New PharmacyStoreBLL().GetStoreParams(Session("StoreCounter")).Rows(0).Item("PSN_GRNQTYDECIMAL")
            Dim tblFields As PrintTable = New PrintTable
            tblFields = dtFieldDetails.GetPrintTable("[Item List]")
            ' If the template has no "[Item List]" table, nothing is replaced at all, including
            ' the header and summary placeholders.
            If Not IsNothing(tblFields) Then
                Dim dtData As DataTable = objPharBLL.GetReturnStatementForPrint(crcSlno)
                ' With no return rows, the header placeholders from [Date] to [CLIENTADDRESS4]
                ' stay unreplaced, and the table is built with headers only.
                If dtData.Rows.Count > 0 Then

                    ' The date is replaced only when Crd_Date is not null. Otherwise the [Date]
                    ' token stays in the output.
                    If Not IsDBNull(dtData.Rows(0).Item("Crd_Date")) Then
                        ' The "hh:mm tt" part gives a 12-hour time, and the uppercase conversion
                        ' makes the AM/PM marker and any letters capitals.
                        _FileData = _FileData.Replace("[Date]", StrConv(New GenFunction().GetDateString(CDate(dtData.Rows(0).Item("Crd_Date")), "dd/MM/yyyy hh:mm tt"), VbStrConv.Uppercase))
                    End If
                    ' String.Replace swaps every occurrence of the token, so a template may repeat
                    ' any placeholder.
                    _FileData = _FileData.Replace("[CreditNoteNo]", dtData.Rows(0).Item("Cr_No"))
                    _FileData = _FileData.Replace("[RefNo]", dtData.Rows(0).Item("Crc_Billno"))
                    _FileData = _FileData.Replace("[Supplier]", dtData.Rows(0).Item("Suc_Name"))
                    _FileData = _FileData.Replace("[SUPGSTIN]", dtData.Rows(0).Item("Suc_Gstin").ToString())
                    ' A null address line becomes a single space, not an empty string. Ampersands
                    ' are padded with a space on each side.
                    _FileData = _FileData.Replace("[CLIENTADDRESS1]", If(IsDBNull(dtData.Rows(0).Item("SUC_ADD1")), " ", dtData.Rows(0).Item("SUC_ADD1").ToString.Replace("&", " & ")))
                    _FileData = _FileData.Replace("[CLIENTADDRESS2]", If(IsDBNull(dtData.Rows(0).Item("SUC_ADD2")), " ", dtData.Rows(0).Item("SUC_ADD2").ToString.Replace("&", " & ")))
                    _FileData = _FileData.Replace("[CLIENTADDRESS3]", If(IsDBNull(dtData.Rows(0).Item("SUC_ADD3")), " ", dtData.Rows(0).Item("SUC_ADD3").ToString.Replace("&", " & ")))
                    _FileData = _FileData.Replace("[CLIENTADDRESS4]", If(IsDBNull(dtData.Rows(0).Item("SUC_ADD4")), " ", dtData.Rows(0).Item("SUC_ADD4").ToString.Replace("&", " & ")))
                End If
                ' The markup is built by concatenation. The style strings and cell values go into
                ' the HTML exactly as the template and data hold them.
                strPrintData.AppendLine("<table id='tblList'  cellspacing='0' cellpadding='0' style='" & tblFields.TableStyle & "'>")
                strPrintData.AppendLine("<thead>")

                strPrintData.AppendLine("      <tr style='" & tblFields.HeaderRowStyle & "' >")
                ' Header cells are emitted in the order of tblFields.Fields and only for visible
                ' fields. A field whose Id is not one of these cases gets no header.
                For Each field As PrintField In tblFields.Fields
                    If field.Visible Then
                        ' Each known Id has a matching case in the body loop below. That keeps
                        ' header and data cells aligned column for column.
                        Select Case field.Id
                            Case "Sl#"
                                strPrintData.AppendLine("<th style='" & field.HeaderStyle & tblFields.HeaderDefaultCellStyle & "'>" & field.Title & "</th>")
                            Case "Description"
                                strPrintData.AppendLine("<th style='" & field.HeaderStyle & tblFields.HeaderDefaultCellStyle & "'>" & field.Title & "</th>")
                            Case "Batch#"
                                strPrintData.AppendLine("<th style='" & field.HeaderStyle & tblFields.HeaderDefaultCellStyle & "'>" & field.Title & "</th>")
                            Case "HSNCode"
                                strPrintData.AppendLine("<th style='" & field.HeaderStyle & tblFields.HeaderDefaultCellStyle & "'>" & field.Title & "</th>")
                            Case "Expiry"
                                strPrintData.AppendLine("<th style='" & field.HeaderStyle & tblFields.HeaderDefaultCellStyle & "'>" & field.Title & "</th>")
                            Case "C/N.Qty"
                                strPrintData.AppendLine("<th style='" & field.HeaderStyle & tblFields.HeaderDefaultCellStyle & "'>" & field.Title & "</th>")
                            Case "Rej.Qty"
                                strPrintData.AppendLine("<th style='" & field.HeaderStyle & tblFields.HeaderDefaultCellStyle & "'>" & field.Title & "</th>")
                            Case "Rep.Qty"
                                strPrintData.AppendLine("<th style='" & field.HeaderStyle & tblFields.HeaderDefaultCellStyle & "'>" & field.Title & "</th>")
                            Case "Unit"
                                strPrintData.AppendLine("<th style='" & field.HeaderStyle & tblFields.HeaderDefaultCellStyle & "'>" & field.Title & "</th>")
                            Case "Pur.Rate"
                                strPrintData.AppendLine("<th style='" & field.HeaderStyle & tblFields.HeaderDefaultCellStyle & "'>" & field.Title & "</th>")
                            Case "MRP"
                                strPrintData.AppendLine("<th style='" & field.HeaderStyle & tblFields.HeaderDefaultCellStyle & "'>" & field.Title & "</th>")
                            Case "TaxAmount"
                                strPrintData.AppendLine("<th style='" & field.HeaderStyle & tblFields.HeaderDefaultCellStyle & "'>" & field.Title & "</th>")
                            Case "Amount"
                                strPrintData.AppendLine("<th style='" & field.HeaderStyle & tblFields.HeaderDefaultCellStyle & "'>" & field.Title & "</th>")
                        End Select
                    End If
                Next
                strPrintData.AppendLine("      </tr>")
                strPrintData.AppendLine("     </thead>")
                strPrintData.AppendLine("     <tbody>")
                'Fill items in table
                Dim i As Integer = 0
                ' Worked example for one row with Pdn_Rate 10, Crn_Qty 3, Rjn_Qty 1, Rpn_Qty 2:
                ' decGrossValue is 30, rejAmt is 10, repAmt is 20, and GrossTotal is 60.
                For i = 0 To dtData.Rows.Count - 1
                    ' CDbl here has no Val-style fallback for a non-numeric rate. Val reads only
                    ' the leading numeric part of a quantity.
                    decGrossValue = CDbl(dtData.Rows(i).Item("Pdn_Rate")) * Val(dtData.Rows(i).Item("Crn_Qty"))
                    rejAmt = CDbl(dtData.Rows(i).Item("Pdn_Rate")) * Val(dtData.Rows(i).Item("Rjn_Qty"))
                    repAmt = CDbl(dtData.Rows(i).Item("Pdn_Rate")) * Val(dtData.Rows(i).Item("Rpn_Qty"))
                    ' This is assigned directly from the row with no rounding. It is printed in
                    ' the TaxAmount column and added to decTotalTax.
                    decTaxAmount = dtData.Rows(i).Item("Pdn_Taxamt")
                    ' The row amount is rate times all three quantities (C/N, Rep and Rej).
                    GrossTotal = Val(dtData.Rows(i).Item("Pdn_Rate").ToString) * Val(dtData.Rows(i).Item("Crn_Qty").ToString) + Val(dtData.Rows(i).Item("Pdn_Rate").ToString) * Val(dtData.Rows(i).Item("Rpn_Qty").ToString) + Val(dtData.Rows(i).Item("Pdn_Rate").ToString) * Val(dtData.Rows(i).Item("Rjn_Qty").ToString)

                    strPrintData.AppendLine("      <tr  style='" & tblFields.ItemRowStyle & "'>")
                    ' The body walks the same field list as the header, with the same visibility
                    ' test, so each row's cells match the header columns.
                    For Each field As PrintField In tblFields.Fields
                        If field.Visible Then
                            Select Case field.Id
                                Case "Sl#"
                                    ' The serial number is i + 1, which numbers the rows from 1 in
                                    ' DataTable order.
                                    strPrintData.AppendLine("<td style='" & field.ItemStyle & tblFields.ItemDefaultCellStyle & "'>" & i + 1 & "</td>")
                                Case "Description"
                                    strPrintData.AppendLine("<td style='" & field.ItemStyle & tblFields.ItemDefaultCellStyle & "'>" & dtData.Rows(i).Item("Itc_Desc").ToString & "</td>")
                                Case "Batch#"
                                    strPrintData.AppendLine("<td style='" & field.ItemStyle & tblFields.ItemDefaultCellStyle & "'>" & dtData.Rows(i).Item("Itc_Batchno").ToString & "</td>")
                                Case "HSNCode"
                                    strPrintData.AppendLine("<td style='" & field.ItemStyle & tblFields.ItemDefaultCellStyle & "'>" & dtData.Rows(i).Item("Itc_Hsncode").ToString & "</td>")
                                Case "Expiry"
                                    ' Expiry shows only month and two-digit year, from CDate of
                                    ' Itd_Expdate.
                                    strPrintData.AppendLine("<td style='" & field.ItemStyle & tblFields.ItemDefaultCellStyle & "'>" & objGenFun.GetDateString(CDate(dtData.Rows(i).Item("Itd_Expdate")), "MM/yy") & "</td>")
                                Case "C/N.Qty"
                                    strPrintData.AppendLine("<td style='" & field.ItemStyle & tblFields.ItemDefaultCellStyle & "'>" & dtData.Rows(i).Item("Crn_Qty").ToString & "</td>")
                                Case "Rej.Qty"
                                    strPrintData.AppendLine("<td style='" & field.ItemStyle & tblFields.ItemDefaultCellStyle & "'>" & dtData.Rows(i).Item("Rjn_Qty").ToString & "</td>")
                                Case "Rep.Qty"
                                    strPrintData.AppendLine("<td style='" & field.ItemStyle & tblFields.ItemDefaultCellStyle & "'>" & dtData.Rows(i).Item("Rpn_Qty").ToString & "</td>")
                                Case "Unit"
                                    strPrintData.AppendLine("<td style='" & field.ItemStyle & tblFields.ItemDefaultCellStyle & "'>" & dtData.Rows(i).Item("Itc_Purtype").ToString & "</td>")
                                Case "Pur.Rate"
                                    ' The rate and MRP are parsed with Val on their text, so a
                                    ' null value prints as zero formatted to decimalValue places.
                                    strPrintData.AppendLine("<td style='" & field.ItemStyle & tblFields.ItemDefaultCellStyle & "'>" & FormatNumber(Val(dtData.Rows(i).Item("Pdn_Rate").ToString), decimalValue) & "</td>")
                                Case "MRP"
                                    strPrintData.AppendLine("<td style='" & field.ItemStyle & tblFields.ItemDefaultCellStyle & "'>" & FormatNumber(Val(dtData.Rows(i).Item("Itn_Mrp").ToString), decimalValue) & "</td>")
                                Case "TaxAmount"
                                    ' This column shows the row's Pdn_Taxamt.
                                    strPrintData.AppendLine("<td style='" & field.ItemStyle & tblFields.ItemDefaultCellStyle & "'>" & FormatNumber(decTaxAmount, decimalValue) & "</td>")
                                Case "Amount"
                                    ' Amount shows GrossTotal, the sum over all three quantities,
                                    ' not decGrossValue alone.
                                    strPrintData.AppendLine("<td style='" & field.ItemStyle & tblFields.ItemDefaultCellStyle & "'>" & FormatNumber(GrossTotal, decimalValue) & "</td>")
                            End Select
                        End If
                    Next
                    ' These three totals are kept separately. They fill [CreditNoteAmt], [RejAmt]
                    ' and [RepAmt], and their sum equals decTotalAmount.
                    decReturnamt = decReturnamt + decGrossValue
                    decRejTotal = decRejTotal + rejAmt
                    decRepTotal = decRepTotal + repAmt
                    ' This sums each row's Pdn_Taxamt. The total fills
                    ' [TaxAmount] and is part of [NetAmount].
                    decTotalTax = decTotalTax + decTaxAmount
                    ' GrossTotal holds this row's amount, whether or not the Amount column is visible.
                    decTotalAmount = decTotalAmount + GrossTotal

                    ' The row is closed only after every visible field has been written, so each
                    ' item yields exactly one tr.
                    strPrintData.AppendLine("</tr>")
                Next
                strPrintData.Append("</tbody>")
                strPrintData.Append("</table>")
                ' The [Item List] token is swapped for the whole table markup built above.
                _FileData = _FileData.Replace("[Item List]", strPrintData.ToString())
                _FileData = _FileData.Replace("[GrossValue]", FormatNumber(decTotalAmount, decimalValue))
                ' Crn_Othamt is read once from the first row, not summed across rows, so it counts
                ' once per return.
                _FileData = _FileData.Replace("[OtherAmt]", FormatNumber(Val(dtData.Rows(0).Item("Crn_Othamt").ToString), decimalValue))
                _FileData = _FileData.Replace("[TaxAmount]", FormatNumber(decTotalTax, decimalValue))
                ' Net is gross plus other amount plus tax. With the example row, a tax of 5 and an
                ' other amount of 4, it is 60 + 4 + 5 = 69, printed as "69.00" when decimalValue
                ' is 2.
                _FileData = _FileData.Replace("[NetAmount]", FormatNumber(decTotalAmount + Val(dtData.Rows(0).Item("Crn_Othamt").ToString) + decTotalTax, decimalValue))
                _FileData = _FileData.Replace("[CreditNoteAmt]", FormatNumber(decReturnamt, decimalValue))
                _FileData = _FileData.Replace("[RejAmt]", FormatNumber(decRejTotal, decimalValue))
                _FileData = _FileData.Replace("[RepAmt]", FormatNumber(decRepTotal, decimalValue))
                ' The session user name is printed in proper case, with the first letter of each
                ' word capitalised.
                _FileData = _FileData.Replace("[UserName]", StrConv(Session("UserName"), VbStrConv.ProperCase))
                ' The print timestamp uses the server's current date. Uppercasing turns the month
                ' abbreviation from "MMM" into capitals.
                _FileData = _FileData.Replace("[PrintedDate]", StrConv(New GenFunction().GetDateString(Date.Now, "dd-MMM-yyyy"), VbStrConv.Uppercase))
            End If
        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL.
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The browser gets a generic "Print Failed" message, with the detail only in the log
            ' file.
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

#End Region
End Class
