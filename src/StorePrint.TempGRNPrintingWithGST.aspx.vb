' Builds a printable PDF of a temporary GRN from an HTML template and streams it to the browser.
' TemporaryGRNPrintingWithGSTformat reads the template file and fills header placeholders from
' hospital settings, the store, the GRN header and its supplier. It then renders the "[Item List]"
' print table as HTML rows whose columns come from the template's field list. Row values feed
' running totals that fill the footer and summary placeholders. The finished HTML goes to a PDF
' generator whose output is written to the response, and client scripts on the parent frame hide
' the loading panel on success or failure.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports Cylaza.Mediware.PdfGenerator

Imports System.Globalization
Imports System.Reflection

Partial Class Store_StorePrint
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' GrnSlnoCode selects the temporary GRN that LoadTemperoryGrn returns. The method needs a live
    ''' page request, since it reads Session("HoCode") and Session("StoreCounter"), maps paths
    ''' through Server and writes the PDF straight into Response. Every step sits in one Try. Any
    ''' failure skips the PDF and runs the error scripts in the Catch, and that includes Rows(0) on
    ''' an empty settings, store or supplier table.
    ''' </summary>
    Public Sub TemporaryGRNPrintingWithGSTformat(ByVal GrnSlnoCode As String)
        Dim objGenFunc As New GenFunction
        Dim objStoreBLL As New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL
        Dim SupplierDT As New DataTable
        Dim sb As New System.Text.StringBuilder
        Dim PrintTable As PrintTable
        Dim PrintTableList As PrintTableList
        ' RowNumber counts item lines from 1 and feeds the Sl# column. It is incremented before
        ' the row is written, so the first line shows 1.
        Dim RowNumber As Integer = 0
        PrintTableList = New PrintTableList()
        PrintTable = New PrintTable()
        Try
            Dim HTMLStr As String = ""
            Dim bolIsTemperoryGRN As Boolean = False
            ' DecimalPlaces is passed to FormatNumber as the number of digits after the decimal point.
            ' It stays 2 unless the hospital settings give a positive HON_DECIMAL.
            Dim DecimalPlaces As Integer = 2

            Dim ds As System.Data.DataTable
            ds = (New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL).GetInventorySettingsForHospital()

            ' Only the first settings row is read. Val turns the setting into a number, so text
            ' that does not start with digits reads as 0 and keeps the default. With HON_DECIMAL
            ' 3, a rate of 12.5 prints as 12.500 instead of 12.50.
            If IsDBNull(ds.Rows(0)("HON_DECIMAL")) = False Then
                If Val(ds.Rows(0)("HON_DECIMAL")) > 0 Then
                    DecimalPlaces = ds.Rows(0)("HON_DECIMAL")
                End If
            End If

            ' The template TempGRNPrintGSTformat.html is read from PharmacyStore/html under the
            ' site root. It is HTML-decoded before any placeholder is replaced, so bracketed
            ' tokens such as [StoreName] must appear literally in the decoded text.
            Dim strFilePath As String = Server.MapPath("~") & "/PharmacyStore/html/"
            Dim file As New System.IO.FileInfo(strFilePath & "TempGRNPrintGSTformat.html")
            Dim sr As StreamReader = file.OpenText

            HTMLStr = Server.HtmlDecode(sr.ReadToEnd())

            sr.Close()

            bolIsTemperoryGRN = HospitalInformationIncReport(HTMLStr, "P")

            ' GetPrintTable parses the decoded template into named print tables. The one named
            ' "[Item List]" supplies the table, row and cell styles and the ordered field list
            ' that drives the header, every item row and the footer below. The same token [Item
            ' List] is later replaced by the generated table HTML.
            PrintTableList = objGenFunc.GetPrintTable(HTMLStr)

            PrintTable = PrintTableList.GetPrintTable("[Item List]")
            Dim StoreDT As New DataTable
            Dim strStoreName As String = ""

            ' The store is looked up from the session's hospital and store counter. Only the first
            ' row's PSC_DESC is used, converted to proper case, and [StoreName] becomes empty when
            ' it is null.
            StoreDT = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetStore(Session("HoCode"), Session("StoreCounter"), "", "")
            If IsDBNull(StoreDT.Rows(0)("PSC_DESC")) = False Then
                strStoreName = StrConv(StoreDT.Rows(0)("PSC_DESC"), VbStrConv.ProperCase)
            End If
            HTMLStr = HTMLStr.Replace("[StoreName]", strStoreName)

            '*****************Added on 08-02-2018*****************

            Dim grndDTO As Cylaza.Mediware.CAS.Core.TemporaryGrnMasterDTO
            ' LoadTemperoryGrn returns the header with its detail lines in ListDetailDTO. The
            ' header placeholders below are filled only when at least one detail line exists. With
            ' none, tokens such as [DeliveryNo] and [CLIENTNAME] stay in the HTML as written, and
            ' the item table is still built with a header and footer but no rows.
            grndDTO = (New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL).LoadTemperoryGrn(GrnSlnoCode)

            If grndDTO.ListDetailDTO.Count > 0 Then
                If IsDBNull(grndDTO.GRC_DELNO) = False Then
                    HTMLStr = HTMLStr.Replace("[DeliveryNo]", StrConv(grndDTO.GRC_DELNO, VbStrConv.ProperCase))
                Else
                    HTMLStr = HTMLStr.Replace("[DeliveryNo]", "")
                End If
                If IsDBNull(grndDTO.GRD_DELDATE) = False Then
                    ' Dates are formatted by GetDateString as dd/MM/yyyy and then passed through
                    ' proper-case conversion, which leaves digits and slashes unchanged. A null
                    ' date blanks its token.
                    HTMLStr = HTMLStr.Replace("[DeliveryDate]", StrConv(New GenFunction().GetDateString(grndDTO.GRD_DELDATE, "dd/MM/yyyy"), VbStrConv.ProperCase))
                Else
                    HTMLStr = HTMLStr.Replace("[DeliveryDate]", "")
                End If
                If IsDBNull(grndDTO.GR_NO) = False Then
                    HTMLStr = HTMLStr.Replace("[DocNo]", StrConv(grndDTO.GR_NO, VbStrConv.ProperCase))
                Else
                    HTMLStr = HTMLStr.Replace("[DocNo]", "")
                End If
                If IsDBNull(grndDTO.GRD_DATE) = False Then
                    HTMLStr = HTMLStr.Replace("[Date]", StrConv(New GenFunction().GetDateString(grndDTO.GRD_DATE, "dd/MM/yyyy"), VbStrConv.ProperCase))
                Else
                    HTMLStr = HTMLStr.Replace("[Date]", "")
                End If
                If IsDBNull(grndDTO.SupplierCode) = False Then
                    ' The supplier is fetched only when the header carries a supplier code; when
                    ' it does not, none of the supplier tokens is replaced. The null test on
                    ' SUC_NAME guards the whole block, so a null name blanks every address token
                    ' and the GSTIN even if the address columns hold values.
                    SupplierDT = objStoreBLL.GetSupplier(Session("StoreCounter"), grndDTO.SupplierCode, "T")
                    If IsDBNull(SupplierDT.Rows(0)("SUC_NAME")) = False Then
                        HTMLStr = HTMLStr.Replace("[CLIENTNAME]", If(IsDBNull(SupplierDT.Rows(0)("SUC_NAME")), " ", SupplierDT.Rows(0)("SUC_NAME").ToString.Replace("&", " & ")))
                        HTMLStr = HTMLStr.Replace("[CLIENTADDRESS1]", If(IsDBNull(SupplierDT.Rows(0)("SUC_ADD1")), " ", SupplierDT.Rows(0)("SUC_ADD1").ToString.Replace("&", " & ")))
                        HTMLStr = HTMLStr.Replace("[CLIENTADDRESS2]", If(IsDBNull(SupplierDT.Rows(0)("SUC_ADD2")), " ", ", " & SupplierDT.Rows(0)("SUC_ADD2").ToString.Replace("&", " & ")))
                        HTMLStr = HTMLStr.Replace("[CLIENTADDRESS3]", If(IsDBNull(SupplierDT.Rows(0)("SUC_ADD3")), " ", ", " & SupplierDT.Rows(0)("SUC_ADD3").ToString.Replace("&", " & ")))
                        HTMLStr = HTMLStr.Replace("[CLIENTADDRESS4]", If(IsDBNull(SupplierDT.Rows(0)("SUC_ADD4")), " ", ", " & SupplierDT.Rows(0)("SUC_ADD4").ToString.Replace("&", " & ")))
                        HTMLStr = HTMLStr.Replace("[SUPPLIERGSTIN]", If(IsDBNull(SupplierDT.Rows(0)("SUC_GSTIN")), " ", SupplierDT.Rows(0)("SUC_GSTIN").ToString))

                    Else
                        HTMLStr = HTMLStr.Replace("[CLIENTNAME]", " ")
                        HTMLStr = HTMLStr.Replace("[CLIENTADDRESS1]", " ")
                        HTMLStr = HTMLStr.Replace("[CLIENTADDRESS2]", " ")
                        HTMLStr = HTMLStr.Replace("[CLIENTADDRESS3]", " ")
                        HTMLStr = HTMLStr.Replace("[CLIENTADDRESS4]", " ")
                        HTMLStr = HTMLStr.Replace("[SUPPLIERGSTIN]", "")
                    End If
                End If
            End If

            ' The header row walks the visible fields once, in the template's order, with each
            ' cell styled by the field's HeaderStyle followed by the table's
            ' HeaderDefaultCellStyle. Tax columns follow GRC_IGSTBILL. "Y" keeps the IGST ones,
            ' "N" keeps the CGST and SGST ones, and any other value drops all of them, whether
            ' single or combined.
            sb.AppendLine("<table id='tblproList'  cellspacing='0' cellpadding='0' style='" & PrintTable.TableStyle & "'>")
            sb.AppendLine("<thead>")
            sb.AppendLine("      <tr style='" & PrintTable.HeaderRowStyle & "' >")
            For Each field As PrintField In PrintTable.Fields
                If field.Visible Then
                    ' A title holding "||" is split on single "|" characters. So "Batch||Expiry"
                    ' yields Batch, an empty piece and Expiry, and becomes "<span>Batch</span>
                    ' <span></span> <span>Expiry</span> " inside one cell. The tax test reads
                    ' field.Id, not the title, and only the IGST||IGST% header wraps its spans in
                    ' a <p>.
                    If field.Title.Contains("||") Then
                        Dim title As String = ""
                        For Each ttl As String In field.Title.Split("|")

                            If title <> "" Then
                                title += "<span>" & ttl.ToString & "</span> "
                            Else
                                title = "<span>" & ttl.ToString & "</span> "
                            End If
                        Next
                        Select Case field.Id
                            Case "IGST||IGST%"
                                If grndDTO.GRC_IGSTBILL = "Y" Then
                                    sb.AppendLine("        <th style='" & field.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'><p>" & title & "</p></th>")
                                End If
                            Case "CGST||CGST%"
                                If grndDTO.GRC_IGSTBILL = "N" Then
                                    sb.AppendLine("        <th style='" & field.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'>" & title & "</th>")
                                End If
                            Case "SGST||SGST%"
                                If grndDTO.GRC_IGSTBILL = "N" Then
                                    sb.AppendLine("        <th style='" & field.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'>" & title & "</th>")
                                End If
                            Case Else
                                sb.AppendLine("        <th style='" & field.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'>" & title & "</th>")
                        End Select
                    Else
                        Select Case field.Id
                            Case "IGST", "IGST%"
                                If grndDTO.GRC_IGSTBILL = "Y" Then
                                    sb.AppendLine("        <th style='" & field.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'>" & field.Title & "</th>")
                                End If
                            Case "CGST"
                                If grndDTO.GRC_IGSTBILL = "N" Then
                                    sb.AppendLine("        <th style='" & field.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'>" & field.Title & "</th>")
                                End If
                            Case "CGST%"
                                If grndDTO.GRC_IGSTBILL = "N" Then
                                    sb.AppendLine("        <th style='" & field.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'>" & field.Title & "</th>")
                                End If
                            Case "SGST"
                                If grndDTO.GRC_IGSTBILL = "N" Then
                                    sb.AppendLine("        <th style='" & field.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'>" & field.Title & "</th>")
                                End If
                            Case "SGST%"
                                If grndDTO.GRC_IGSTBILL = "N" Then
                                    sb.AppendLine("        <th style='" & field.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'>" & field.Title & "</th>")
                                End If
                            Case Else
                                sb.AppendLine("        <th style='" & field.HeaderStyle & PrintTable.HeaderDefaultCellStyle & "'>" & field.Title & "</th>")
                        End Select

                    End If

                End If
            Next
            sb.AppendLine("      </tr>")
            sb.AppendLine("     </thead>")
            sb.AppendLine("     <tbody>")
            ' All running totals are Doubles. _TotalAmount sums each line's Qty × Rate − discount,
            ' and _TotalTaxAmount sums the line taxes that match the bill type. The CGST, SGST and
            ' IGST totals keep each tax apart for the footer and summary tokens, and strPONo and
            ' strPODate collect distinct purchase orders across lines.
            Dim _TotalAmount As Double = 0
            Dim _TotalTaxAmount As Double = 0
            Dim strPONo As String = ""
            Dim _QtyNetTotal As Double = 0
            Dim _FreeNetTotal As Double = 0
            Dim strPODate As String = ""
            Dim _CGSTnetTotal As Double = 0
            Dim dDiscTotAmt As Double = 0
            Dim _SGSTnetTotal As Double = 0
            Dim _IGSTnetTotal As Double = 0
            Dim _BillAmount As Double = 0
            ' Lines are handled in list order. In each pass the totals and TaxAmt are updated
            ' before the row's cells are written, so the Amount and GST cells of a row already
            ' include that line's tax.
            For i As Integer = 0 To grndDTO.ListDetailDTO.Count - 1
                Dim QtyValue As Double = 0
                Dim FreeValue As Double = 0
                Dim Rate As Double = 0
                Dim DiscAmt As Double = 0
                Dim TaxAmt As Double = 0
                RowNumber = RowNumber + 1
                ' Null quantity, free quantity, discount and rate count as 0, and a null PurType
                ' or FreeType counts as "N". Worked line: Qty 10, Rate 12.5 and discount 5 give a
                ' taxable 10 × 12.5 − 5 = 120, which is added to _TotalAmount. Free quantity is
                ' summed in _FreeNetTotal but never priced.
                QtyValue = If(IsDBNull(grndDTO.ListDetailDTO(i).GRN_QTY), 0, grndDTO.ListDetailDTO(i).GRN_QTY)
                FreeValue = If(IsDBNull(grndDTO.ListDetailDTO(i).GRN_FREE), 0, grndDTO.ListDetailDTO(i).GRN_FREE)
                Dim PurType As String = If(IsDBNull(grndDTO.ListDetailDTO(i).PurType), "N", grndDTO.ListDetailDTO(i).PurType)
                Dim FreeType As String = If(IsDBNull(grndDTO.ListDetailDTO(i).FreeType), "N", grndDTO.ListDetailDTO(i).FreeType)
                DiscAmt = If(IsDBNull(grndDTO.ListDetailDTO(i).GRN_DISAMT), 0, grndDTO.ListDetailDTO(i).GRN_DISAMT)
                Rate = If(IsDBNull(grndDTO.ListDetailDTO(i).GRN_RATE), 0, grndDTO.ListDetailDTO(i).GRN_RATE)
                _TotalAmount = _TotalAmount + ((QtyValue * Rate) - DiscAmt)
                _QtyNetTotal = _QtyNetTotal + QtyValue
                _FreeNetTotal = _FreeNetTotal + FreeValue
                dDiscTotAmt = dDiscTotAmt + DiscAmt
                ' With GRC_IGSTBILL "N", CGST and SGST are each added when not null. With "Y",
                ' only IGST is added, and any other value adds no tax. For the line above with
                ' CGST 3 and SGST 3, TaxAmt is 6. TaxAmt restarts at 0 on every line because it is
                ' declared inside the loop.
                If grndDTO.GRC_IGSTBILL = "N" Then
                    If IsDBNull(grndDTO.ListDetailDTO(i).GDN_CGSTAMT) = False Then
                        _TotalTaxAmount = _TotalTaxAmount + Val(grndDTO.ListDetailDTO(i).GDN_CGSTAMT)
                        TaxAmt = TaxAmt + Val(grndDTO.ListDetailDTO(i).GDN_CGSTAMT)
                        _CGSTnetTotal = _CGSTnetTotal + Val(grndDTO.ListDetailDTO(i).GDN_CGSTAMT)
                    End If
                    If IsDBNull(grndDTO.ListDetailDTO(i).GDN_SGSTAMT) = False Then
                        _TotalTaxAmount = _TotalTaxAmount + Val(grndDTO.ListDetailDTO(i).GDN_SGSTAMT)
                        TaxAmt = TaxAmt + Val(grndDTO.ListDetailDTO(i).GDN_SGSTAMT)
                        _SGSTnetTotal = _SGSTnetTotal + Val(grndDTO.ListDetailDTO(i).GDN_SGSTAMT)
                    End If
                End If
                If grndDTO.GRC_IGSTBILL = "Y" Then
                    _TotalTaxAmount = _TotalTaxAmount + Val(grndDTO.ListDetailDTO(i).GDN_IGSTAMT)
                    TaxAmt = TaxAmt + Val(grndDTO.ListDetailDTO(i).GDN_IGSTAMT)
                    _IGSTnetTotal = _IGSTnetTotal + Val(grndDTO.ListDetailDTO(i).GDN_IGSTAMT)
                End If
                sb.AppendLine("      <tr  style='" & PrintTable.ItemRowStyle & "'>")
                For Each field As PrintField In PrintTable.Fields
                    If field.Visible Then
                        Select Case field.Id
                            Case "Sl#"
                                sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & RowNumber & "</td>")
                            Case "Description"
                                sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & StrConv(grndDTO.ListDetailDTO(i).ItemDesc.ToString, VbStrConv.ProperCase) & "</td>")
                            Case "ItemCode"
                                sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & StrConv(grndDTO.ListDetailDTO(i).ItemAlias.ToString, VbStrConv.ProperCase) & "</td>")
                            Case "HSNCode"
                                sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & StrConv(grndDTO.ListDetailDTO(i).ItemHSNcode.ToString, VbStrConv.ProperCase) & "</td>")

                            Case "Batch"
                                sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & IIf(IsDBNull(grndDTO.ListDetailDTO(i).BatchNo), "", grndDTO.ListDetailDTO(i).BatchNo.ToString) & "</td>")
                            Case "ExpiryDate"
                                sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(grndDTO.ListDetailDTO(i).ExpDate), "", New GenFunction().GetDateString(grndDTO.ListDetailDTO(i).ExpDate, "dd/MM/yyyy")) & "</td>")
                            ' The Qty cell prints GRN_QTY as stored, or "0" when null, with no
                            ' decimal formatting. The Free cell below likewise prints GRN_FREE as
                            ' stored when it is above 0, and "0" otherwise, including when it is
                            ' null.
                            Case "Qty"
                                Select Case PurType
                                    Case "B"
                                        PurType = " Box"
                                    Case "P"
                                        PurType = " Pack"
                                    Case Else
                                        PurType = " No"
                                End Select
                                sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & IIf(IsDBNull(grndDTO.ListDetailDTO(i).GRN_QTY), "0", grndDTO.ListDetailDTO(i).GRN_QTY) & "</td>")
                            Case "Free"
                                Select Case FreeType
                                    Case "B"
                                        FreeType = " Box"
                                    Case "P"
                                        FreeType = " Pack"
                                    Case Else
                                        FreeType = " No"
                                End Select
                                If Not IsDBNull(grndDTO.ListDetailDTO(i).GRN_FREE) Then
                                    If Val(grndDTO.ListDetailDTO(i).GRN_FREE) > 0 Then
                                        sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & IIf(IsDBNull(grndDTO.ListDetailDTO(i).GRN_FREE), "0", grndDTO.ListDetailDTO(i).GRN_FREE) & "</td>")

                                    Else
                                        sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>0</td>")
                                    End If
                                Else
                                    sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>0</td>")
                                End If
                            Case "Discount"
                                ' Cell amounts use FormatNumber with digit grouping turned off
                                ' (the last TriState.False), so 1234.5 at two places prints as
                                ' 1234.50. The footer and summary tokens pass UseDefault instead,
                                ' which can print 1,234.50 under a culture that groups digits.
                                sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(DiscAmt, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")

                            Case "Discount%"
                                sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(grndDTO.ListDetailDTO(i).GRN_DISPER), "", FormatNumber(grndDTO.ListDetailDTO(i).GRN_DISPER, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False)) & "</td>")
                            Case "PurchaseRate"
                                sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(grndDTO.ListDetailDTO(i).GRN_RATE), "", FormatNumber(grndDTO.ListDetailDTO(i).GRN_RATE, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False)) & "</td>")

                            Case "MRP"
                                sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(grndDTO.ListDetailDTO(i).ITN_MRP), "", FormatNumber(grndDTO.ListDetailDTO(i).ITN_MRP, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False)) & "</td>")
                            Case "OriginalMRP"
                                sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & If(IsDBNull(grndDTO.ListDetailDTO(i).ITN_ORIGINALMRP), "", FormatNumber(grndDTO.ListDetailDTO(i).ITN_ORIGINALMRP, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False)) & "</td>")
                            Case "Taxable Amount"
                                sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber((QtyValue * Rate) - DiscAmt, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")

                            ' The single tax columns print the stored amount or percent only for
                            ' the matching bill type and emit no cell otherwise, leaving out the
                            ' same columns the header left out.
                            Case "CGST"
                                If grndDTO.GRC_IGSTBILL = "N" Then
                                    sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(grndDTO.ListDetailDTO(i).GDN_CGSTAMT, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                End If
                            Case "CGST%"
                                If grndDTO.GRC_IGSTBILL = "N" Then
                                    sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(grndDTO.ListDetailDTO(i).GDN_CGSTPER, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                End If
                            Case "SGST"
                                If grndDTO.GRC_IGSTBILL = "N" Then
                                    sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(grndDTO.ListDetailDTO(i).GDN_SGSTAMT, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                End If
                            Case "SGST%"
                                If grndDTO.GRC_IGSTBILL = "N" Then
                                    sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(grndDTO.ListDetailDTO(i).GDN_SGSTPER, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                End If
                            Case "IGST"
                                If grndDTO.GRC_IGSTBILL = "Y" Then
                                    sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(grndDTO.ListDetailDTO(i).GDN_IGSTAMT, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                End If
                            Case "IGST%"
                                If grndDTO.GRC_IGSTBILL = "Y" Then
                                    sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(grndDTO.ListDetailDTO(i).GDN_IGSTPER, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                End If
                            ' Amount is the taxable value plus this line's TaxAmt, and GST is
                            ' TaxAmt alone. For the worked line they show 126.00 and 6.00. A line
                            ' whose bill type is neither "Y" nor "N" shows Amount equal to the
                            ' taxable value and GST 0.00.
                            Case "Amount"
                                sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(((QtyValue * Rate) - DiscAmt + TaxAmt), DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                            Case "GST"
                                sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(TaxAmt, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                            Case Else
                                ' A combined id such as "Batch||ExpiryDate" splits on "|" into
                                ' Batch, an empty piece and ExpiryDate. The empty piece matches no
                                ' case and is skipped. Any piece that comes out empty adds no
                                ' span, such as a null batch or a tax part of the other bill type,
                                ' so a line with no batch shows only the date.
                                If field.Id.Contains("||") Then

                                    Dim strValue As String = ""
                                    Dim strCheckValue As String = ""
                                    For Each str As String In field.Id.Split("|")
                                        strCheckValue = ""
                                        Select Case str.ToString
                                            Case "HSNCode"
                                                strCheckValue = StrConv(grndDTO.ListDetailDTO(i).ItemHSNcode, VbStrConv.ProperCase)
                                            Case "ItemCode"
                                                strCheckValue = StrConv(grndDTO.ListDetailDTO(i).ItemAlias.ToString, VbStrConv.ProperCase)
                                            Case "Batch"
                                                strCheckValue = IIf(IsDBNull(grndDTO.ListDetailDTO(i).BatchNo), "", grndDTO.ListDetailDTO(i).BatchNo.ToString)
                                            Case "ExpiryDate"
                                                strCheckValue = If(IsDBNull(grndDTO.ListDetailDTO(i).ExpDate), "", New GenFunction().GetDateString(grndDTO.ListDetailDTO(i).ExpDate, "dd/MM/yyyy"))

                                            Case "Qty"
                                                ' Inside a combined cell, Qty, Free, OriginalMRP and
                                                ' the taxable amount always use two decimals rather
                                                ' than DecimalPlaces.
                                                strCheckValue = If(IsDBNull(grndDTO.ListDetailDTO(i).GRN_QTY), "", FormatNumber(grndDTO.ListDetailDTO(i).GRN_QTY, 2, TriState.UseDefault, TriState.UseDefault, TriState.False))
                                            Case "Free"
                                                strCheckValue = If(IsDBNull(grndDTO.ListDetailDTO(i).GRN_FREE), "", FormatNumber(grndDTO.ListDetailDTO(i).GRN_FREE, 2, TriState.UseDefault, TriState.UseDefault, TriState.False))

                                            Case "Discount"
                                                strCheckValue = FormatNumber(DiscAmt, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                            Case "Discount%"
                                                strCheckValue = If(IsDBNull(grndDTO.ListDetailDTO(i).GRN_DISPER), "", FormatNumber(grndDTO.ListDetailDTO(i).GRN_DISPER, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False))
                                            Case "PurchaseRate"
                                                strCheckValue = If(IsDBNull(grndDTO.ListDetailDTO(i).GRN_RATE), "", FormatNumber(grndDTO.ListDetailDTO(i).GRN_RATE, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False))
                                            Case "MRP"
                                                strCheckValue = If(IsDBNull(grndDTO.ListDetailDTO(i).ITN_MRP), "", FormatNumber(grndDTO.ListDetailDTO(i).ITN_MRP, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False))
                                            Case "OriginalMRP"
                                                strCheckValue = If(IsDBNull(grndDTO.ListDetailDTO(i).ITN_ORIGINALMRP), "", FormatNumber(grndDTO.ListDetailDTO(i).ITN_ORIGINALMRP, 2, TriState.UseDefault, TriState.UseDefault, TriState.False))
                                            Case "Taxable Amount"
                                                strCheckValue = FormatNumber(((QtyValue * Rate) - DiscAmt), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                            Case "CGST"
                                                If grndDTO.GRC_IGSTBILL = "N" Then
                                                    strCheckValue = FormatNumber(grndDTO.ListDetailDTO(i).GDN_CGSTAMT, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                                End If
                                            Case "CGST%"
                                                If grndDTO.GRC_IGSTBILL = "N" Then
                                                    strCheckValue = FormatNumber(grndDTO.ListDetailDTO(i).GDN_CGSTPER, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                                End If
                                            Case "SGST"
                                                If grndDTO.GRC_IGSTBILL = "N" Then
                                                    strCheckValue = FormatNumber(grndDTO.ListDetailDTO(i).GDN_SGSTAMT, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                                End If
                                            Case "SGST%"
                                                If grndDTO.GRC_IGSTBILL = "N" Then
                                                    strCheckValue = FormatNumber(grndDTO.ListDetailDTO(i).GDN_SGSTPER, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                                End If
                                            Case "IGST"
                                                If grndDTO.GRC_IGSTBILL = "Y" Then
                                                    strCheckValue = FormatNumber(grndDTO.ListDetailDTO(i).GDN_IGSTAMT, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                                End If
                                            Case "IGST%"
                                                If grndDTO.GRC_IGSTBILL = "Y" Then
                                                    strCheckValue = FormatNumber(grndDTO.ListDetailDTO(i).GDN_IGSTPER, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                                End If
                                        End Select
                                        If strCheckValue <> "" Then
                                            If strValue <> "" Then
                                                strValue += "<span>" & strCheckValue & "</span> "
                                            Else
                                                strValue = "<span>" & strCheckValue & "</span> "
                                            End If
                                        End If
                                    Next
                                    ' A combined tax field that the header left out gets no cell
                                    ' when every part is empty; any other field gets its cell.
                                    If strValue <> "" OrElse (field.Id <> "IGST||IGST%" AndAlso field.Id <> "CGST||CGST%" AndAlso field.Id <> "SGST||SGST%") Then
                                        sb.AppendLine("<td style='" & field.ItemStyle & PrintTable.ItemDefaultCellStyle & "'><p>" & strValue & "</p></td>")
                                    End If

                                End If
                        End Select
                    End If
                Next

                sb.AppendLine("      </tr>")
                ' Worked example: detail lines with PONO 101, 101 and 105 give strPONo "101,105".
                ' On the first line strPONo is empty and splits into one empty entry, so the first
                ' non-empty PONO is added.
                If IsDBNull(grndDTO.ListDetailDTO(i).PONO) = False Then
                    ' A repeated PO number on later lines is listed once.
                    If strPONo.Split(","c).Contains(grndDTO.ListDetailDTO(i).PONO.ToString) = False Then
                        strPONo += If(strPONo <> "", ",", "") & grndDTO.ListDetailDTO(i).PONO.ToString
                    End If
                End If

                If IsDBNull(grndDTO.ListDetailDTO(i).PONO) = False Then
                    ' Because the test uses the whole PONO-PODATE entry, the same order number
                    ' with two different dates is listed twice, while an exact repeat is listed
                    ' once. PODATE is turned to text with ToString, so how it looks depends on its
                    ' type and the current culture.
                    If strPODate.Split(","c).Contains(grndDTO.ListDetailDTO(i).PONO.ToString & "-" & grndDTO.ListDetailDTO(i).PODATE.ToString) = False Then


                        If strPODate <> "" Then
                            strPODate += ","
                        End If
                        ' Each entry reads PONO-PODATE, and entries are joined by commas. The
                        ' duplicate test above checks the whole entry.
                        strPODate += grndDTO.ListDetailDTO(i).PONO.ToString & "-" & grndDTO.ListDetailDTO(i).PODATE.ToString
                    End If

                End If
            Next
            ' The body is closed before the footer row, so the totals row sits directly in the
            ' table, after tbody.
            sb.AppendLine("     </tbody>")
            ' The footer follows the same field order. The "Total" label sits under ExpiryDate or
            ' Batch||ExpiryDate, and Qty and Free print their Double sums unformatted. Every other
            ' visible field gets an empty cell, apart from tax columns hidden by bill type.
            sb.AppendLine("      <tr  style='" & PrintTable.FooterRowStyle & "'>")
            For Each field As PrintField In PrintTable.Fields
                If field.Visible Then
                    Select Case field.Id
                        Case "ExpiryDate"
                            sb.AppendLine("<td style='" & field.FooterStyle & PrintTable.FooterDefaultCellStyle & "'  >Total</td>")
                        Case "Batch||ExpiryDate"
                            sb.AppendLine("<td style='" & field.FooterStyle & PrintTable.FooterDefaultCellStyle & "'  >Total</td>")


                        Case "Amount"
                            ' The footer Amount is gross plus tax. Two lines with taxable 120 and
                            ' 80 and taxes 6 and 4 give 210.00 here and 10.00 under GST.
                            sb.AppendLine("<td style='" & field.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(_TotalAmount + _TotalTaxAmount, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                        Case "Qty"
                            sb.AppendLine("<td style='" & field.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & _QtyNetTotal & "</td>")
                        Case "Free"
                            sb.AppendLine("<td style='" & field.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & _FreeNetTotal & "</td>")
                        Case "GST"
                            sb.AppendLine("<td style='" & field.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(_TotalTaxAmount, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                        Case "Discount"
                            sb.AppendLine("<td style='" & field.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(dDiscTotAmt, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                        ' Tax totals appear in the footer only for the combined ids CGST||CGST%,
                        ' SGST||SGST%, IGST||IGST%. A layout that uses the single CGST, SGST or
                        ' IGST ids gets empty footer cells there, where the bill shows them.
                        Case "CGST||CGST%"
                            If grndDTO.GRC_IGSTBILL = "N" Then
                                sb.AppendLine("<td style='" & field.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(_CGSTnetTotal, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                            End If

                        Case "SGST||SGST%"
                            If grndDTO.GRC_IGSTBILL = "N" Then
                                sb.AppendLine("<td style='" & field.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(_SGSTnetTotal, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                            End If
                        Case "IGST||IGST%"
                            If grndDTO.GRC_IGSTBILL = "Y" Then
                                sb.AppendLine("<td style='" & field.FooterStyle & PrintTable.FooterDefaultCellStyle & "'>" & FormatNumber(_IGSTnetTotal, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                            End If
                        Case "CGST", "CGST%", "SGST", "SGST%"
                            If grndDTO.GRC_IGSTBILL = "N" Then
                                sb.AppendLine("<td style='" & field.FooterStyle & PrintTable.FooterDefaultCellStyle & "'></td>")
                            End If
                        Case "IGST", "IGST%"
                            If grndDTO.GRC_IGSTBILL = "Y" Then
                                sb.AppendLine("<td style='" & field.FooterStyle & PrintTable.FooterDefaultCellStyle & "'></td>")
                            End If
                        Case Else
                            sb.AppendLine("<td style='" & field.FooterStyle & PrintTable.FooterDefaultCellStyle & "'></td>")
                    End Select
                End If
            Next
            sb.AppendLine("      </tr>")
            sb.AppendLine("     </table >")
            ' _BillAmount starts at 0, so NetAmount equals Gross plus GST. With the two lines
            ' above it is 200 + 10 = 210, and the same value, as a Decimal, goes to NumberToWords
            ' for [rupees].
            _BillAmount = _BillAmount + _TotalAmount
            _BillAmount = _BillAmount + _TotalTaxAmount
            ' Replace swaps every occurrence of a token, so a token the template uses more than
            ' once is filled in each place with the same value.
            HTMLStr = HTMLStr.Replace("[Item List]", sb.ToString())
            HTMLStr = HTMLStr.Replace("[PurchaseOrderNum]", strPONo)
            HTMLStr = HTMLStr.Replace("[PurchaseOrderNum]", strPONo)
            HTMLStr = HTMLStr.Replace("[PurchaseOrderNumDate]", strPODate)
            HTMLStr = HTMLStr.Replace("[NetAmount]", FormatNumber(_BillAmount, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))

            HTMLStr = HTMLStr.Replace("[Gross]", FormatNumber(_TotalAmount, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
            HTMLStr = HTMLStr.Replace("[GST]", FormatNumber(_TotalTaxAmount, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
            HTMLStr = HTMLStr.Replace("[SGST]", FormatNumber(_SGSTnetTotal, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
            HTMLStr = HTMLStr.Replace("[CGST]", FormatNumber(_CGSTnetTotal, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
            HTMLStr = HTMLStr.Replace("[IGST]", FormatNumber(_IGSTnetTotal, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
            ' [OtherCharge] is always 0 here and plays no part in NetAmount.
            HTMLStr = HTMLStr.Replace("[OtherCharge]", "0")
            HTMLStr = HTMLStr.Replace("[TotDiscount]", FormatNumber(dDiscTotAmt, DecimalPlaces, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
            HTMLStr = HTMLStr.Replace("[rupees]", NumberToWords(CDec(_BillAmount)))
            '**********************************End******************************
            If Not IsNothing(grndDTO.RealName) Then
                HTMLStr = HTMLStr.Replace("[UserName]", grndDTO.RealName.ToString)
            Else
                HTMLStr = HTMLStr.Replace("[UserName]", grndDTO.UserName.ToString)
            End If
            ' PrintDate uses the invariant culture with a 12-hour clock and an AM/PM marker, so
            ' the text does not change with the server's culture.
            HTMLStr = HTMLStr.Replace("[PrintDate]", Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
            Dim oPdfGen As New PDFGenerator()
            oPdfGen.SourceHtmlString = HTMLStr


            ' The file name follows RES_dd_MM_yy_HH_mm_ss.pdf in server time on a 24-hour clock,
            ' to the second. The inline content-disposition asks the browser to show the PDF
            ' rather than save it.
            Dim strPath = "RES_" & Date.Now.ToString("dd_MM_yy_HH_mm_ss") & ".pdf"
            Response.ContentType = "application/pdf"
            Response.AddHeader("content-disposition", "inline;filename=" & strPath)
            ' GeneratePdfDocument(True) renders the HTML given in SourceHtmlString, and its result
            ' is written as the response body under the application/pdf content type set above.
            Response.Write(oPdfGen.GeneratePdfDocument(True))


            Dim errstr As String
            errstr = oPdfGen.ErrorString

            ' A generator error is logged, along with the full HTML. The response has already
            ' been written at this point.
            If oPdfGen.ErrorString <> "" Then
                objGenFunc.AddToLogFile("TemporaryGRNPrintingWithGSTformat ; Method Name : " & MethodBase.GetCurrentMethod().Name & ", Exception Name: " & oPdfGen.ErrorString & ", Html Content: " & HTMLStr, Nothing, "", "")
            End If

            oPdfGen.DebugMode = False
            ' These scripts show the main page again and hide the loading panel in the parent
            ' frame. After an exception the Catch below hides the panel and shows the error.
            objGenFun.RunScript(Me, "window.parent.$('#DivMainPage').css('display','');", True)
            objGenFun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');", True)

        Catch objException As Exception

            ' The log entry holds the exception message and the requested URL. No PDF is written
            ' to the response on failure.
            objGenFunc.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & objException.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, objException, "", "")
            ' The loading panel is hidden before ShowError runs, so the error shows over the
            ' parent page with the title Error and the message Print Failed.
            objGenFun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');", True)
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)

        End Try

    End Sub
End Class
