' Builds the delivery challan print for a store or department issue. StoreIssueDeliveryChellan
' loads the DeliveryChellan.html template, runs it through the header, item and master fillers in
' turn, and streams the result as an inline PDF. GetDeliveryChellan takes the template by
' reference and replaces its placeholders in place. It expands [Item List] into an HTML table
' whose columns, titles and styles come from a print-table definition parsed out of the template
' itself. Row amounts are worked out from an '@'-separated PurRate string and the issued quantity,
' and their running totals feed the footer row, the summary placeholders and the amount in words.
#Region "Imports"

Imports System.Reflection
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Drawing.Color
Imports System.Web.Configuration
Imports System.IO.StringReader
Imports System.Collections.Generic
Imports System.Web.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.UI.Page
Imports System.Web.Services
Imports Cylaza.Mediware.CAS.Domain
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports Cylaza.Mediware.CAS.Domain.Common
Imports System.Web.HttpContext



#End Region
Partial Class Store_StorePrint
    Inherits System.Web.UI.Page

#Region "Delivery Chellan"
    ''' <summary>
    ''' Fills the challan placeholders in _FileData, which is changed in place and must still hold
    ''' the [Item List] print-table definition. The data source is chosen by the From request value,
    ''' not by type; type only decides whether requisition date and requester are filled. When no
    ''' issue rows come back, only the department header fields, if any, are replaced and the other
    ''' placeholders stay in the text.
    ''' </summary>
    Public Sub GetDeliveryChellan(ByRef _FileData As String, ByVal SicSlNo As String, ByVal type As String, ByVal sbalance As String)

        Dim dtInvSettings As DataTable
        Dim ReadDecimalpoints As Integer
        Dim ReadInvDecimalpoints As Integer

        Try

            Dim dtIssuedetls As New DataTable
            Dim r As Integer = 0
            Dim sbfItemDetail As New System.Text.StringBuilder
            Dim Gross, TotTax As Decimal
            Dim TotIssQty As Decimal = 0
            Dim AmountTot As Decimal = 0
            Dim AmountInWords As String
            Dim Discount As Double
            Dim TotCess As Decimal = 0
            Dim TotTotal As Decimal = 0
            Dim TotTaxableAmt As Decimal = 0
            Dim TotSgst As Decimal = 0
            Dim TotCgst As Decimal = 0
            Dim Qtydecimal As Integer

            Dim objPrintTableList As New PrintTableList
            Dim objPrintTable As New PrintTable
            Dim GenFun As New GenFunction

            dtInvSettings = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetInventorySettingsForHospital()
            ' Two precisions are read here: HON_DECIMAL for every amount, tax and total, and
            ' HON_INVENTORYDECIMAL only for the purchase-rate column. An empty settings table
            ' makes Rows(0) throw, which ends the print in the Catch.
            ReadDecimalpoints = dtInvSettings.Rows(0)("HON_DECIMAL")
            ReadInvDecimalpoints = dtInvSettings.Rows(0)("HON_INVENTORYDECIMAL")

            ' Department issues fill the issue date and number from the first detail row and blank
            ' [IndentNo] at once, so the later INDENTNO replacement finds no placeholder on this
            ' path. Qtydecimal is not set on this path and stays 0, so issued quantities print as
            ' whole numbers.
            If Request("From") = "DEPARTMENT" Then

                dtIssuedetls = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetDeptWiseIssueDetailsPrint(Trim(SicSlNo))
                If dtIssuedetls.Rows.Count > 0 Then
                    If Not IsDBNull(dtIssuedetls.Rows(0)("imd_date")) Then
                        ' The hh:mm tt pattern gives a 12-hour time; upper-casing only changes the
                        ' AM/PM marker.
                        _FileData = _FileData.Replace("[IssueDate]", StrConv((New GenFunction).GetDateString(dtIssuedetls.Rows(0)("imd_date"), "dd/MM/yyyy hh:mm tt"), VbStrConv.Uppercase))
                    End If

                    If Not IsDBNull(dtIssuedetls.Rows(0)("im_no")) Then
                        _FileData = _FileData.Replace("[IssueNo]", StrConv(dtIssuedetls.Rows(0)("im_no"), VbStrConv.ProperCase))
                    End If
                    _FileData = _FileData.Replace("[IndentNo]", "")
                End If
            Else
                ' Quantity precision for store issues comes from the parameters of the store
                ' counter held in the session, so the session must carry StoreCounter when this
                ' path runs.
                Qtydecimal = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetStoreParams(Session("StoreCounter")).Rows(0)("PSN_GRNQTYDECIMAL")
                dtIssuedetls = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetStoreIssueDetailsPrint(Trim(SicSlNo), Request("From"))
            End If

            ' The column layout is read from the template itself: the [Item List] entry supplies
            ' the fields (Id, Title, Visible) and the row and cell styles used for header, body
            ' and footer.
            objPrintTableList = GenFun.GetPrintTable(_FileData)
            objPrintTable = objPrintTableList.GetPrintTable("[Item List]")

            If dtIssuedetls.Rows.Count > 0 Then

                ' Issue-level values such as [FinYear] are taken from the first detail row only.
                _FileData = _FileData.Replace("[FinYear]", dtIssuedetls.Rows(0)("FinYear").ToString())

                ' Styles from the print definition are concatenated straight into single-quoted
                ' style attributes, so a style holding a single quote would break the markup.
                sbfItemDetail.AppendLine("<table id='tblproList'  cellspacing='0' cellpadding='2' style='" & objPrintTable.TableStyle & "'>")
                sbfItemDetail.AppendLine("<thead>")
                sbfItemDetail.AppendLine("      <tr style='" & objPrintTable.HeaderRowStyle & "' >")

                For Each objField As PrintField In objPrintTable.Fields
                    If objField.Visible = True Then
                        sbfItemDetail.AppendLine("<th style='" & objField.HeaderStyle & objPrintTable.HeaderDefaultCellStyle & "'>" & objField.Title & "</th>")
                    End If
                Next

                sbfItemDetail.AppendLine("      </tr>")
                sbfItemDetail.AppendLine("     </thead>")
                Dim IssuedQtyT As Decimal = 0

                sbfItemDetail.AppendLine("     <tbody>")

                For i As Integer = 0 To dtIssuedetls.Rows.Count - 1
                    ' Gathers every row that shares this row's ISSITALIAS. Quotes in the alias are
                    ' doubled for the filter expression, and ISNULL lets a null alias match an
                    ' empty one. The current row always matches itself, so CopyToDataTable never
                    ' gets an empty selection.
                    Dim dtdetl As DataTable = dtIssuedetls.Select("ISNULL(ISSITALIAS, '')='" & dtIssuedetls.Rows(i).Item("ISSITALIAS").ToString().Replace("'", "''") & "'").CopyToDataTable
                    IssuedQtyT = 0
                    For s As Integer = 0 To dtdetl.Rows.Count - 1
                        ' Null issued quantities count as 0 in the group sum.
                        IssuedQtyT = IssuedQtyT + If(IsDBNull(dtdetl.Rows(s).Item("ISSUEDQTY")), 0, CDbl(dtdetl.Rows(s).Item("ISSUEDQTY")))
                    Next
                    ' A row is dropped when it is marked Issued = N and the item's requested
                    ' quantity is fully covered by its group. For example, REQQTY 10 with group
                    ' rows issuing 6 and 4 gives 10 - 10 = 0, so an extra unissued row for that
                    ' item is not printed. Rows with any other Issued value always print, and
                    ' skipped rows add nothing to any total.
                    If Val(dtIssuedetls.Rows(i).Item("REQQTY").ToString) - IssuedQtyT = 0 And dtIssuedetls.Rows(i).Item("Issued") = "N" Then
                        Continue For
                    End If

                    sbfItemDetail.AppendLine("      <tr style='" & objPrintTable.ItemRowStyle & "' >")
                    For Each objField As PrintField In objPrintTable.Fields
                        If objField.Visible Then
                            ' The body Select Case has no Case Else, so a visible field whose Id
                            ' is not listed here gets header and footer cells but no body cell in
                            ' this row.
                            Select Case objField.Id
                                Case "Sl#"
                                    ' Rows of one item share a serial number because r only
                                    ' advances when the alias differs from row i-1 of the data
                                    ' table; this relies on an item's rows arriving adjacent. The
                                    ' comparison is with row i-1 even when that row was skipped.
                                    If i <> 0 Then
                                        If (dtIssuedetls.Rows(i - 1).Item("ISSITALIAS").ToString() = dtIssuedetls.Rows(i).Item("ISSITALIAS").ToString()) Then
                                            sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'></td>")
                                        Else
                                            r = r + 1
                                            sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & r & "</td>")
                                        End If
                                    Else
                                        r = r + 1
                                        sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & r & "</td>")
                                    End If
                                Case "Batch #"
                                    ' Batch and expiry appear only when the value exists and the
                                    ' item's MCC_BATCHRQD flag is present and not N. Otherwise an
                                    ' empty cell keeps the column in place.
                                    If Not IsDBNull(dtIssuedetls.Rows(i).Item("BATCHNO")) Then
                                        If Not IsDBNull(dtIssuedetls.Rows(i)("MCC_BATCHRQD")) Then

                                            If dtIssuedetls.Rows(i).Item("MCC_BATCHRQD") = "N" Then
                                                sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'></td>")
                                            Else
                                                sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & StrConv(dtIssuedetls.Rows(i).Item("BATCHNO").ToString, VbStrConv.Uppercase) & "</td>")

                                            End If
                                        Else
                                            sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'></td>")
                                        End If
                                    Else
                                        sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'></td>")
                                    End If
                                Case "Exp.Date"
                                    If Not IsDBNull(dtIssuedetls.Rows(i).Item("EXPDATE")) Then
                                        If Not IsDBNull(dtIssuedetls.Rows(i)("MCC_BATCHRQD")) Then

                                            If dtIssuedetls.Rows(i).Item("MCC_BATCHRQD") = "N" Then
                                                sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'></td>")
                                            Else
                                                sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'>" & StrConv((New GenFunction).GetDateString(dtIssuedetls.Rows(i).Item("EXPDATE"), "dd/MM/yyyy"), VbStrConv.ProperCase) & "</td>")

                                            End If
                                        Else
                                            sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'></td>")
                                        End If
                                    Else
                                        sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle + objPrintTable.ItemDefaultCellStyle & "'></td>")
                                    End If
                                Case "IssuedItem"
                                    If i <> 0 Then
                                        ' Like the serial number, the item name is printed only on
                                        ' the first row of its alias group.
                                        If dtIssuedetls.Rows(i - 1).Item("ISSITALIAS").ToString = dtIssuedetls.Rows(i).Item("ISSITALIAS").ToString Then
                                            sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle & objPrintTable.ItemDefaultCellStyle & "'></td>")
                                        Else
                                            sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle & objPrintTable.ItemDefaultCellStyle & "'>" & StrConv(dtIssuedetls.Rows(i).Item("ISSITEM").ToString(), VbStrConv.Uppercase) & "</td>")
                                        End If
                                    Else
                                        sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle & objPrintTable.ItemDefaultCellStyle & "'>" & StrConv(dtIssuedetls.Rows(i).Item("ISSITEM").ToString(), VbStrConv.Uppercase) & "</td>")
                                    End If

                                Case "HSN"
                                    sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle & objPrintTable.ItemDefaultCellStyle & "'>" & dtIssuedetls.Rows(i).Item("ITC_HSNCODE").ToString() & "</td>")
                                Case "IssuedQty(No)"
                                    If Not IsDBNull(dtIssuedetls.Rows(i).Item("ISSUEDQTY")) Then
                                        ' Quantities use Qtydecimal with thousand separators
                                        ' turned off by the last FormatNumber argument, so 1500 at
                                        ' two decimals prints 1500.00. TotIssQty grows only while
                                        ' this column is visible.
                                        sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle & objPrintTable.ItemDefaultCellStyle & "'>" & StrConv(FormatNumber(dtIssuedetls.Rows(i).Item("ISSUEDQTY"), Qtydecimal, , , TriState.False), VbStrConv.ProperCase) & "</td>")
                                        TotIssQty = TotIssQty + Val(dtIssuedetls.Rows(i).Item("ISSUEDQTY"))
                                    Else
                                        sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle & objPrintTable.ItemDefaultCellStyle & "'></td>")
                                    End If
                                Case "PurchaseRate"
                                    Dim PurRate() As String

                                    Dim str As String = dtIssuedetls.Rows(i).Item("PurRate").ToString()
                                    ' PurRate packs several values separated by @. Field 0 is the
                                    ' unit rate used by this and every amount column. Only an
                                    ' empty first field gives a blank cell.
                                    PurRate = str.Split("@".ToCharArray)
                                    If PurRate(0) <> "" Then
                                        sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle & objPrintTable.ItemDefaultCellStyle & "'> " & StrConv(FormatNumber(PurRate(0), ReadInvDecimalpoints, , , TriState.False), VbStrConv.ProperCase) & "</td>")
                                    Else
                                        sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle & objPrintTable.ItemDefaultCellStyle & "'></td>")
                                    End If
                                Case "Discount"

                                    Dim Discount1() As String

                                    Dim DiscountStr As String = dtIssuedetls.Rows(i).Item("PurRate").ToString()
                                    Discount1 = DiscountStr.Split("@".ToCharArray)
                                    ' Discount is quantity × rate × field 2 / 100: quantity 10,
                                    ' rate 50 and field 2 = 10 give 500 × 10 / 100 = 50. A PurRate
                                    ' with fewer than three fields makes index 2 throw, which
                                    ' aborts the whole table through the Catch.
                                    Discount = Val(dtIssuedetls.Rows(i).Item("ISSUEDQTY").ToString()) * Val(Discount1(0))
                                    Discount = Discount * Val(Discount1(2)) / 100
                                    sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle & objPrintTable.ItemDefaultCellStyle & "'>" & StrConv(FormatNumber(Discount, ReadDecimalpoints, , , TriState.False), VbStrConv.ProperCase) & "</td>")
                                Case "GST"

                                    Dim TaxStrP As String = dtIssuedetls.Rows(i).Item("PurRate").ToString()
                                    Dim TaxP() As String
                                    TaxP = TaxStrP.Split("@".ToCharArray)
                                    Dim uptoDisP As Double
                                    uptoDisP = Val(dtIssuedetls.Rows(i).Item("ISSUEDQTY").ToString()) * Val(TaxP(0))
                                    uptoDisP = uptoDisP * Val(TaxP(2)) / 100

                                    ' GST is charged at the field 4 rate on the amount after
                                    ' discount. Continuing the example, 500 - 50 = 450, and field
                                    ' 4 = 12 gives 54.00 printed with @12% below it; a zero rate
                                    ' omits that suffix.
                                    Dim GSTP As Double = (Val(dtIssuedetls.Rows(i).Item("ISSUEDQTY").ToString()) * Val(TaxP(0))) - uptoDisP
                                    GSTP = GSTP * Val(TaxP(4)) / 100
                                    sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle & objPrintTable.ItemDefaultCellStyle & "'>" & StrConv(FormatNumber(GSTP, ReadDecimalpoints, , , TriState.False), VbStrConv.ProperCase) + IIf((Val(TaxP(4)) > 0), "<br />@" & Val(TaxP(4)) & "%", "") & "</td>")
                                    ' TotTax gathers both the GST and the IGST cells, so with both
                                    ' columns visible the footer and [TotTax] show their sum.
                                    TotTax = TotTax + GSTP
                                Case "IGST"

                                    Dim TaxStrPI As String = dtIssuedetls.Rows(i).Item("PurRate").ToString()
                                    Dim TaxPI() As String
                                    TaxPI = TaxStrPI.Split("@".ToCharArray)
                                    Dim uptoDisPI As Double
                                    uptoDisPI = Val(dtIssuedetls.Rows(i).Item("ISSUEDQTY").ToString()) * Val(TaxPI(0))
                                    uptoDisPI = uptoDisPI * Val(TaxPI(2)) / 100

                                    Dim IGSTP As Double = (Val(dtIssuedetls.Rows(i).Item("ISSUEDQTY").ToString()) * Val(TaxPI(0))) - uptoDisPI
                                    ' IGST uses field 7 on the same discounted amount, and its
                                    ' total is added into TotTax rather than kept apart.
                                    IGSTP = IGSTP * Val(TaxPI(7)) / 100
                                    sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle & objPrintTable.ItemDefaultCellStyle & "'>" & StrConv(FormatNumber(IGSTP, ReadDecimalpoints, , , TriState.False), VbStrConv.ProperCase) + IIf((Val(TaxPI(7)) > 0), "<br />@" & Val(TaxPI(7)) & "%", "") & "</td>")
                                    TotTax = TotTax + IGSTP
                                Case "Cess"
                                    sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle & objPrintTable.ItemDefaultCellStyle & "'>" & StrConv(FormatNumber(Gross, ReadDecimalpoints, , , TriState.False), VbStrConv.ProperCase) & "</td>")
                                Case "Total"
                                    Dim TaxStr As String = dtIssuedetls.Rows(i).Item("PurRate").ToString()
                                    Dim Tax() As String
                                    Tax = TaxStr.Split("@".ToCharArray)
                                    Dim uptoDis As Double
                                    uptoDis = Val(dtIssuedetls.Rows(i).Item("ISSUEDQTY").ToString()) * Val(Tax(0))
                                    uptoDis = uptoDis * Val(Tax(2)) / 100
                                    ' Total is the discounted amount plus tax at field 4, the same
                                    ' rate as the GST column: 450 + 54 = 504. TotTotal, which
                                    ' drives [TotalAmt] and the amount in words, grows only while
                                    ' the Total column is visible.
                                    Dim Amount = Val(dtIssuedetls.Rows(i).Item("ISSUEDQTY").ToString()) * Val(Tax(0)) - uptoDis
                                    Dim SGST As Double = Amount * Val(Tax(4)) / 100
                                    sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle & objPrintTable.ItemDefaultCellStyle & "'>" & StrConv(FormatNumber(Amount + SGST, ReadDecimalpoints, , , TriState.False), VbStrConv.ProperCase) & "</td>")
                                    TotTotal = TotTotal + (Amount + SGST)
                                Case "TaxableAmount"
                                    Dim TaxStrT As String = dtIssuedetls.Rows(i).Item("PurRate").ToString()
                                    Dim TaxT() As String
                                    TaxT = TaxStrT.Split("@".ToCharArray)
                                    Dim uptoDisT As Double
                                    uptoDisT = Val(dtIssuedetls.Rows(i).Item("ISSUEDQTY").ToString()) * Val(TaxT(0))
                                    uptoDisT = uptoDisT * Val(TaxT(2)) / 100
                                    ' Taxable amount is quantity × rate less the field 2 discount,
                                    ' 450 in the running example. Its sum fills both this column's
                                    ' footer and [gross], so both depend on the column being
                                    ' visible.
                                    Dim TaxableAmountT As Double = Val(dtIssuedetls.Rows(i).Item("ISSUEDQTY").ToString()) * Val(TaxT(0)) - uptoDisT
                                    sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle & objPrintTable.ItemDefaultCellStyle & "'> " & StrConv(FormatNumber(TaxableAmountT, ReadDecimalpoints, , , TriState.False), VbStrConv.ProperCase) & "</td>")
                                    TotTaxableAmt = TotTaxableAmt + TaxableAmountT

                                Case "SGST"

                                    Dim TaxStrS As String = dtIssuedetls.Rows(i).Item("PurRate").ToString()
                                    Dim TaxS() As String
                                    TaxS = TaxStrS.Split("@".ToCharArray)
                                    Dim uptoDisS As Double
                                    uptoDisS = Val(dtIssuedetls.Rows(i).Item("ISSUEDQTY").ToString()) * Val(TaxS(0))
                                    uptoDisS = uptoDisS * Val(TaxS(2)) / 100

                                    Dim SGST As Double = (Val(dtIssuedetls.Rows(i).Item("ISSUEDQTY").ToString()) * Val(TaxS(0))) - uptoDisS
                                    ' SGST takes field 5 and CGST below takes field 6, each on the
                                    ' discounted amount; 450 at 6% gives 27.00 with @6% beneath.
                                    SGST = SGST * Val(TaxS(5)) / 100
                                    sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle & objPrintTable.ItemDefaultCellStyle & "'>" & StrConv(FormatNumber(SGST, ReadDecimalpoints, , , TriState.False), VbStrConv.ProperCase) + IIf((Val(TaxS(5)) > 0), "<br />@" & Val(TaxS(5)) & "%", "") & "</td>")
                                    TotSgst = TotSgst + SGST

                                Case "CGST"

                                    Dim TaxStrC As String = dtIssuedetls.Rows(i).Item("PurRate").ToString()
                                    Dim TaxC() As String
                                    TaxC = TaxStrC.Split("@".ToCharArray)
                                    Dim uptoDisC As Double
                                    uptoDisC = Val(dtIssuedetls.Rows(i).Item("ISSUEDQTY").ToString()) * Val(TaxC(0))
                                    uptoDisC = uptoDisC * Val(TaxC(2)) / 100

                                    Dim CGST As Double = (Val(dtIssuedetls.Rows(i).Item("ISSUEDQTY").ToString()) * Val(TaxC(0))) - uptoDisC
                                    CGST = CGST * Val(TaxC(6)) / 100
                                    sbfItemDetail.AppendLine("<td style='" & objField.ItemStyle & objPrintTable.ItemDefaultCellStyle & "'>" & StrConv(FormatNumber(CGST, ReadDecimalpoints, , , TriState.False), VbStrConv.ProperCase) + IIf((Val(TaxC(6)) > 0), "<br />@" & Val(TaxC(6)) & "%", "") & "</td>")
                                    TotCgst = TotCgst + CGST

                            End Select
                        End If
                    Next

                    sbfItemDetail.AppendLine("      </tr>")
                Next

                ' Footer cells are chosen by field Id. Fields with no case here, such as SGST,
                ' CGST, IGST, HSN and batch, get an empty cell, while Iss.Qty and PurchaseRate
                ' carry the Total label.
                sbfItemDetail.AppendLine("<tr style='" & objPrintTable.FooterRowStyle & "' >")

                For Each objField As PrintField In objPrintTable.Fields
                    If objField.Visible Then
                        Select Case objField.Id
                            Case "Iss.Qty"
                                sbfItemDetail.AppendLine("<td style='" & objField.FooterStyle & objPrintTable.FooterDefaultCellStyle & "'>Total</td>")

                            Case "PurchaseRate"

                                sbfItemDetail.AppendLine("<td style='" & objField.FooterStyle & objPrintTable.FooterDefaultCellStyle & "'>Total</td>")


                            Case "Amount"
                                sbfItemDetail.AppendLine("<td style='" & objField.FooterStyle & objPrintTable.FooterDefaultCellStyle & "'>" & StrConv(FormatNumber(AmountTot, ReadDecimalpoints, , , TriState.False), VbStrConv.ProperCase) & "</td>")
                            Case "IssuedQty(No)"
                                ' The quantity total is written with default decimal formatting,
                                ' not rounded to Qtydecimal.
                                sbfItemDetail.AppendLine("<td style='" & objField.FooterStyle & objPrintTable.FooterDefaultCellStyle & "'>" & TotIssQty & "</td>")
                            Case "Discount"
                                sbfItemDetail.AppendLine("<td style='" & objField.FooterStyle & objPrintTable.FooterDefaultCellStyle & "'></td>")


                            Case "GST"
                                sbfItemDetail.AppendLine("<td style='" & objField.FooterStyle & objPrintTable.FooterDefaultCellStyle & "'>" & StrConv(FormatNumber(TotTax, ReadDecimalpoints, , , TriState.False), VbStrConv.ProperCase) & "</td>")

                            Case "Cess"
                                sbfItemDetail.AppendLine("<td style='" & objField.FooterStyle & objPrintTable.FooterDefaultCellStyle & "'>" & StrConv(FormatNumber(TotCess, ReadDecimalpoints, , , TriState.False), VbStrConv.ProperCase) & "</td>")
                            Case "Total"
                                sbfItemDetail.AppendLine("<td style='" & objField.FooterStyle & objPrintTable.FooterDefaultCellStyle & "'>" & StrConv(FormatNumber(TotTotal, ReadDecimalpoints, , , TriState.False), VbStrConv.ProperCase) & "</td>")
                            Case "TaxableAmount"
                                sbfItemDetail.AppendLine("<td style='" & objField.FooterStyle & objPrintTable.FooterDefaultCellStyle & "'>" & StrConv(FormatNumber(TotTaxableAmt, ReadDecimalpoints, , , TriState.False), VbStrConv.ProperCase) & "</td>")
                            Case Else
                                sbfItemDetail.AppendLine("<td style='" & objField.FooterStyle & objPrintTable.FooterDefaultCellStyle & "'></td>")

                        End Select
                    End If
                Next
                sbfItemDetail.AppendLine("</tr>")

                sbfItemDetail.AppendLine("     </tbody>")
                sbfItemDetail.AppendLine("</table>")
                _FileData = _FileData.Replace("[Item List]", sbfItemDetail.ToString())
                ' Summary placeholders differ from table cells by turning thousand separators on
                ' with the last argument. For example, 1234.5 at two decimals prints 1,234.50 here
                ' but 1234.50 in the table.
                _FileData = _FileData.Replace("[gross]", StrConv(FormatNumber(TotTaxableAmt, ReadDecimalpoints, , , TriState.True), VbStrConv.ProperCase))
                _FileData = _FileData.Replace("[TotTax]", StrConv(FormatNumber(TotTax, ReadDecimalpoints, , , TriState.True), VbStrConv.ProperCase))
                _FileData = _FileData.Replace("[TotalAmt]", StrConv(FormatNumber(TotTotal, ReadDecimalpoints, , , TriState.True), VbStrConv.ProperCase))

                Dim dt As New DataTable
                Dim Currency As String = ""
                Dim CoinNotation As String = ""

                ' Currency name and coin notation come from the first currency row. Appending an
                ' empty string turns a null column into an empty string, and with no rows both
                ' stay empty.
                dt = New Cylaza.Mediware.CAS.Domain.OPBillBLL().GetCurrencyAsDt()

                If dt.Rows.Count > 0 Then
                    Currency = dt.Rows(0)("CURRANCY") & ""
                    CoinNotation = dt.Rows(0)("COINNOTATION") & ""
                End If
                ' The words use the amount decimal setting, as the printed totals do.
                AmountInWords = GenFun.NumberToWords(TotTotal, ReadDecimalpoints, Currency, CoinNotation)
                ' Because the words are built from TotTotal, they match [TotalAmt] and likewise
                ' depend on the Total column being visible.
                _FileData = _FileData.Replace("[TotalAmountInWords]", AmountInWords)

                If Not IsDBNull(dtIssuedetls.Rows(0).Item("INDENTNO")) Then
                    ' A null indent number blanks the placeholder rather than leaving the literal
                    ' tag in the print.
                    _FileData = _FileData.Replace("[IndentNo]", StrConv(dtIssuedetls.Rows(0).Item("INDENTNO"), VbStrConv.ProperCase))
                Else
                    _FileData = _FileData.Replace("[IndentNo]", "")
                End If
                ' Requisition date and requester are filled only when type is S. For any other
                ' type, [ReqDate] and [ReqBy] are left unreplaced by this method.
                If type = "S" Then
                    If Not IsDBNull(dtIssuedetls.Rows(0).Item("REQDATE")) Then
                        _FileData = _FileData.Replace("[ReqDate]", StrConv((New GenFunction).GetDateString(dtIssuedetls.Rows(0)("REQDATE"), "dd/MM/yyyy hh:mm tt"), VbStrConv.Uppercase))
                    Else
                        _FileData = _FileData.Replace("[ReqDate]", "")
                    End If

                    If Not IsDBNull(dtIssuedetls.Rows(0).Item("REQBY")) Then
                        _FileData = _FileData.Replace("[ReqBy]", StrConv(dtIssuedetls.Rows(0).Item("REQBY"), VbStrConv.Uppercase))
                    Else
                        _FileData = _FileData.Replace("[ReqBy]", "")
                    End If

                End If

            End If
        Catch ex As Exception
            ' Any failure, such as a short PurRate or an empty settings table, is logged with the
            ' request URL and reported by a ShowError script. Nothing is rethrown, so the caller
            ' carries on with whatever placeholders were already replaced.
            objGenFun.AddToLogFile("Method : " + MethodBase.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " + Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the delivery challan of a store issue as a PDF shown in place: DeliveryChellan.html
    ''' with the hospital header, the items and totals of GetDeliveryChellan, then the issue's
    ''' store, outlet, numbers and licences (FillStoreIssueMaster, GetLicNumAndTinNum) as on the
    ''' issue slips. A department issue has its number and date filled by GetDeliveryChellan first.
    ''' </summary>
    Public Sub StoreIssueDeliveryChellan(ByVal SicSlNo As String, ByVal type As String, ByVal sbalance As String)
        Try
            ' The template is read from under the application root, and the decoded text is the
            ' single string that every filler below edits.
            Dim objText As System.IO.StreamReader = New System.IO.FileInfo(Server.MapPath("~") & "/PharmacyStore/html/DeliveryChellan.html").OpenText()
            ' HtmlDecode turns entities in the stored template back into markup before any
            ' placeholder is replaced.
            Dim sFileData As String = Server.HtmlDecode(objText.ReadToEnd())
            objText.Close()
            ' Each filler replaces its own placeholders in sFileData. GetDeliveryChellan still
            ' needs the [Item List] definition present when it runs.
            HospitalInformationIncReport(sFileData, "P")
            ' Errors inside GetDeliveryChellan are caught there, so this method still fills the
            ' master data and produces the PDF.
            GetDeliveryChellan(sFileData, SicSlNo, type, sbalance)
            FillStoreIssueMaster(sFileData, SicSlNo, type)
            GetLicNumAndTinNum(sFileData)

            Dim iPdfGen As New PDFGenerator()
            iPdfGen.SourceHtmlString = sFileData
            Response.ContentType = "application/pdf"
            ' The inline disposition lets the browser display the PDF in place, and the file name
            ' carries the print time to the second.
            Response.AddHeader("content-disposition", "inline;filename=" + "RES_" & DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") & ".pdf")
            Response.Write(iPdfGen.GeneratePdfDocument(True))
            ' ErrorString is checked only after the output is written, so a generator problem is
            ' logged but does not stop the response.
            If iPdfGen.ErrorString <> "" Then
                objGenFun.AddToLogFile("StoreIssueDeliveryChellan ; Method Name : " & MethodBase.GetCurrentMethod().Name & ", Exception Name: " & iPdfGen.ErrorString, Nothing, "", "")
            End If
        Catch ex As Exception
            ' Failures here, such as a missing template file, are logged and shown through the
            ' same ShowError script.
            objGenFun.AddToLogFile("Method : " + MethodBase.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " + Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

#End Region

End Class
