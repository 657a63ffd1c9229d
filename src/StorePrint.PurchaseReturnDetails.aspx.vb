' Fills a purchase-return print template, passed in as a string, by replacing bracketed
' placeholders with data fetched through PharmacyStoreBLL for one return number.
' FillPurreturnMaster reads the first master row to fill the header, supplier, GST summary and
' totals, and returns whether the bill is IGST. PurchaseReturnDetails builds an HTML item table
' and puts it in place of [ItemDetails]. Its ISigst parameter picks the same IGST versus CGST/SGST
' layout that the returned flag describes, so passing that flag through keeps the summary and the
' item columns consistent. Both methods edit the same ByRef template, and on an exception they log
' it and show an error script instead of throwing.
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Data
Imports System.IO
Imports System.Text

Partial Class Store_StorePrint
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Rewrites _FileData in place and returns True only when the return's PRC_IGSTBILL flag is
    ''' "Y". Every lookup uses row 0 of the master table, so the query is expected to return at
    ''' least one row for Purslno. ADecimal sets the decimal places for money figures. A conversion
    ''' failure or a missing row drops into the Catch block, which returns False.
    ''' </summary>
    Public Function FillPurreturnMaster(ByRef _FileData As String, ByVal Purslno As String, Optional ByVal ADecimal As String = "", Optional ByVal InveDecimal As String = "", Optional ByVal ConsiderGST As Boolean = False) As Boolean
        Dim ftype As String = ""
        Dim address As String = ""
        Dim _IsIGST As Boolean = False
        Dim _BillAmount As String = ""
        Try
            Dim str As New StringBuilder
            Dim strGst As New StringBuilder
            Dim _dt As New DataTable
            _dt = (New PharmacyStoreBLL).GetPurchaseReturnMasterforPrint((Trim(Purslno)))
            ' The IGST flag comes only from an exact "Y". A null or any other value leaves the
            ' bill treated as CGST/SGST.
            If Not IsDBNull(_dt.Rows(0).Item("PRC_IGSTBILL")) Then
                If _dt.Rows(0).Item("PRC_IGSTBILL").ToString = "Y" Then
                    _IsIGST = True
                End If
            End If
            ' In the IGST branch, the figure printed is read from PRN_CGSTAMT and labelled IGST.
            ' No separate IGST column is read.
            If ConsiderGST = True AndAlso _IsIGST <> False Then
                If Not IsDBNull(_dt.Rows(0).Item("PRN_CGSTAMT")) Then

                    strGst.Append("<tr><td colspan='2' class='TxtVal'>(IGST&nbsp;:&nbsp;")
                    ' FormatNumber's fifth argument is GroupDigits, set to False. With ADecimal
                    ' "2", a value of 1234.5 prints as 1234.50 without a thousands separator.
                    strGst.Append(FormatNumber(CDbl(_dt.Rows(0).Item("PRN_CGSTAMT")), ADecimal, , , TriState.False))
                    strGst.Append(")</td></tr>")


                End If


            ElseIf ConsiderGST = True AndAlso _IsIGST = False Then
                ' CGST and SGST share one summary row. Only PRN_CGSTAMT is checked for null, and
                ' PRN_SGSTAMT is converted directly.
                If Not IsDBNull(_dt.Rows(0).Item("PRN_CGSTAMT")) Then

                    strGst.Append("<tr><td colspan='2' class='TxtVal'>(CGST&nbsp;:&nbsp;")
                    strGst.Append(FormatNumber(CDbl(_dt.Rows(0).Item("PRN_CGSTAMT")), ADecimal, , , TriState.False))
                    strGst.Append("&nbsp;|&nbsp;SGST&nbsp;:&nbsp;")
                    strGst.Append(FormatNumber(CDbl(_dt.Rows(0).Item("PRN_SGSTAMT")), ADecimal, , , TriState.False))
                    strGst.Append(")</td></tr>")


                End If
            Else
                ' When GST is not considered the builder stays empty, so the replacement below
                ' removes the [GSTTAX] placeholder entirely.
                strGst.Append("")
            End If
            _FileData = _FileData.Replace("[GSTTAX]", strGst.ToString)
            If Not IsDBNull(_dt.Rows(0).Item("PR_NO")) Then
                _FileData = _FileData.Replace("[PurReturn]", _dt.Rows(0).Item("PR_NO"))
            Else
                _FileData = _FileData.Replace("[PurReturn]", "")
            End If

            If Not IsDBNull(_dt.Rows(0).Item("PRD_DATE")) Then
                _FileData = _FileData.Replace("[Date]", (New GenFunction).GetDateString(_dt.Rows(0).Item("PRD_DATE"), "dd/MM/yyyy"))
            Else
                _FileData = _FileData.Replace("[Date]", "")
            End If
            If Not IsDBNull(_dt.Rows(0).Item("PRC_BILLNO")) Then
                _FileData = _FileData.Replace("[Bill]", _dt.Rows(0).Item("PRC_BILLNO"))
            Else
                _FileData = _FileData.Replace("[Bill]", "")
            End If
            If Not IsDBNull(_dt.Rows(0).Item("PRC_TYPE")) Then
                ' Only "C" maps to Cash. Any other non-null type code prints as Credit.
                If _dt.Rows(0).Item("PRC_TYPE") = "C" Then
                    ftype = "Cash"
                Else
                    ftype = "Credit"
                End If
                _FileData = _FileData.Replace("[Type]", ftype)
            Else
                _FileData = _FileData.Replace("[Type]", "")
            End If
            ' The supplier name has no null check. The ampersands get spaces around them, the same
            ' treatment given to the address parts below.
            _FileData = _FileData.Replace("[Supplier]", _dt.Rows(0).Item("SUC_NAME").ToString.Replace("&", " & "))
            ' Builds the supplier address as HTML in proper case. ADD1 starts on a new line, ADD2
            ' continues the same line after a space, and ADD3 starts another line. For example,
            ' "12 main rd", "north", "city" becomes "<br/> 12 Main Rd North<br/> City".
            If Not IsDBNull(_dt.Rows(0).Item("SUC_ADD1")) Then
                address = "<br/> " + StrConv(_dt.Rows(0).Item("SUC_ADD1").ToString.Replace("&", " & "), VbStrConv.ProperCase)
            End If

            If Not IsDBNull(_dt.Rows(0).Item("SUC_ADD2")) Then
                If address.Trim().Length > 0 Then
                    address += " " + StrConv(_dt.Rows(0).Item("SUC_ADD2").ToString.Replace("&", " & "), VbStrConv.ProperCase)
                Else
                    ' When ADD1 was null, ADD2 becomes the start of the address without a leading
                    ' line break.
                    address = StrConv(_dt.Rows(0).Item("SUC_ADD2").ToString.Replace("&", " & "), VbStrConv.ProperCase)

                End If
            End If
            If Not IsDBNull(_dt.Rows(0).Item("SUC_ADD3")) Then
                If address.Trim().Length > 0 Then
                    address += "<br/> " + StrConv(_dt.Rows(0).Item("SUC_ADD3").ToString.Replace("&", " & "), VbStrConv.ProperCase)
                Else
                    address = StrConv(_dt.Rows(0).Item("SUC_ADD3").ToString.Replace("&", " & "), VbStrConv.ProperCase)

                End If
            End If

            ' Amounts are formatted with ADecimal places. A null gross, tax or net amount replaces
            ' the whole template with an empty string, so later replacements act on nothing.
            If Not IsDBNull(_dt.Rows(0).Item("PRN_AMOUNT")) Then
                _FileData = _FileData.Replace("[GrossAmt]", FormatNumber(CDbl(_dt.Rows(0).Item("PRN_AMOUNT")), ADecimal, , , TriState.False))

            Else
                _FileData = ""

            End If
            If Not IsDBNull(_dt.Rows(0).Item("PRN_TAX")) Then
                _FileData = _FileData.Replace("[TaxAmount]", FormatNumber(CDbl(_dt.Rows(0).Item("PRN_TAX")), ADecimal, , , TriState.False))

            Else
                _FileData = ""

            End If
            If Not IsDBNull(_dt.Rows(0).Item("PRN_AMOUNT")) Then
                ' The net figure is gross plus tax, both from row 0. For example, 1000 and 50 with
                ' ADecimal "2" give "1050.00". That string is kept in _BillAmount for the amount
                ' in words.
                _BillAmount = FormatNumber(CDbl(_dt.Rows(0).Item("PRN_AMOUNT") + _dt.Rows(0).Item("PRN_TAX")), ADecimal, , , TriState.False)

                _FileData = _FileData.Replace("[NetAmount]", _BillAmount)

            Else
                _FileData = ""
            End If

            ' The registration type selects how the amount is spelled out. For "U", the formatted
            ' amount is split at the decimal point, and the whole and fractional parts go
            ' separately to the data-layer NumberToWords. For example, "1050.00" becomes "1050"
            ' and "00". Any other type passes the whole string to this page's own NumberToWords.
            Dim _RegType As String = (New PharmacyStoreBLL).GetRegType
            If _RegType = "U" Then
                Dim values() As String = _BillAmount.Split(".")
                _FileData = _FileData.Replace("[RupeeWords]", (New PharmacyStoreBLL).NumberToWords(values(0), values(1), _RegType))
            Else
                _FileData = _FileData.Replace("[RupeeWords]", NumberToWords((_BillAmount)))
            End If
            ' The supplier address is inserted only after all three address lines have been
            ' combined above.
            _FileData = _FileData.Replace("[SupplierAddress]", address)


            ' The footer values come from the session (user name in proper case, HoCode) and from
            ' the current server time. The printed date is uppercased, so the month abbreviation
            ' appears in capitals.
            _FileData = _FileData.Replace("[UserName]", StrConv(Session("UserName"), VbStrConv.ProperCase))
            _FileData = _FileData.Replace("[MhCode]", CStr(Session("HoCode")))
            _FileData = _FileData.Replace("[PrintedDate]", StrConv((New GenFunction).GetDateString(Date.Now, "dd-MMM-yyyy"), VbStrConv.Uppercase))
            Return _IsIGST


        Catch ex As Exception
            ' Logs the method name, the message and the request URL, then runs the client
            ' ShowError script. Returning False makes a failed fill look the same as a non-IGST
            ' bill to the caller.
            objGenFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            Call objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Replaces [ItemDetails] with a table holding one row per return line. QtyDecimal formats
    ''' quantity and free quantity, InveDecimal formats the rate, and ADecimal formats the GST, tax
    ''' and line amounts. ConsiderGST and ISigst decide whether the table has no GST columns, one
    ''' IGST column, or CGST and SGST columns.
    ''' </summary>
    Public Sub PurchaseReturnDetails(ByRef _FileData As String, ByVal Purslno As String, Optional ByVal ADecimal As String = "", Optional ByVal InveDecimal As String = "", Optional ByVal ConsiderGST As Boolean = False, Optional ByVal ISigst As Boolean = False, Optional ByVal QtyDecimal As Integer = 2)
        Try
            Dim itemtype As String = ""
            Dim _dt As DataTable
            Dim _slno As Integer = 0
            Dim _str As New StringBuilder

            Dim _amount As Decimal = 0
            Dim _taxamt As Decimal = 0

            _dt = New PharmacyStoreBLL().GetPurchaseReturnDetails(Purslno)
            If _dt.Rows.Count > 0 Then
                _str.Clear()
                _str = New StringBuilder
                ' The table carries the id tblStoreIssue and uses inline styles only. Borders come
                ' from the header's left and right cells and from the closing row appended after
                ' the loop.
                _str.AppendLine("<table id='tblStoreIssue' border='0' cellpadding='2'  cellspacing='0' style='margin-top: 10px;text-align: center; width:100%;'>")
                _str.AppendLine("<thead>")
                _str.AppendLine("<tr>")
                _str.AppendLine("<th style='border-left:1px solid black;text-align: left;'>")
                _str.AppendLine("Sl#")
                _str.AppendLine("</th>")
                _str.AppendLine("<th style='text-align: left;'>")
                _str.AppendLine("Item")
                _str.AppendLine("</th>")
                _str.AppendLine("<th style='text-align: left;'>")
                _str.AppendLine("Batch")
                _str.AppendLine("</th>")
                _str.AppendLine("<th style='text-align: left;'>")
                _str.AppendLine("Exp.Date")
                _str.AppendLine("</th>")
                _str.AppendLine("<th style='text-align: left;'>")
                _str.AppendLine("Type")
                _str.AppendLine("</th>")
                _str.AppendLine("<th style='text-align: right;'>")
                _str.AppendLine("Qty")
                _str.AppendLine("</th>")
                _str.AppendLine("<th style='text-align: right;'>")
                _str.AppendLine("Free Qty")
                _str.AppendLine("</th>")
                _str.AppendLine("<th style='text-align: left;padding-left:10px;'>")
                _str.AppendLine("Unit")
                _str.AppendLine("</th>")
                _str.AppendLine("<th style='text-align: right;'>")
                _str.AppendLine("Rate")
                _str.AppendLine("</th>")
                _str.AppendLine("<th style='text-align: right;'>")
                _str.AppendLine("Tax%")
                _str.AppendLine("</th>")
                ' This header choice must mirror the cell choice inside the loop, or the columns
                ' shift. IGST adds one column, CGST/SGST adds two, and no GST adds none.
                If ConsiderGST = True AndAlso ISigst <> False Then
                    _str.AppendLine("<th style='text-align: right;'>")
                    _str.AppendLine("IGST")
                    _str.AppendLine("</th>")
                ElseIf ConsiderGST = True AndAlso ISigst = False Then
                    _str.AppendLine("<th style='text-align: right;'>")
                    _str.AppendLine("CGST")
                    _str.AppendLine("</th>")
                    _str.AppendLine("<th style='text-align: right;'>")
                    _str.AppendLine("SGST")
                    _str.AppendLine("</th>")
                End If
                _str.AppendLine("<th style='text-align: right;'>")
                _str.AppendLine("Tax Amt")
                _str.AppendLine("</th>")

                _str.AppendLine("<th style='text-align: right;border-right:1px solid black;    padding-right: 2px;'>")
                _str.AppendLine("Amount")
                _str.AppendLine("</th>")



                _str.AppendLine("</tr>")
                _str.AppendLine("</thead>")
                ' The serial number counts the rows actually written, starting at 1, and does not
                ' come from the data.
                For i As Integer = 0 To _dt.Rows.Count - 1
                    _slno = _slno + 1
                    _str.AppendLine("<tr>")
                    _str.AppendLine("<td style='vertical-align:top;text-align: left;' >")
                    _str.AppendLine(_slno.ToString)
                    _str.AppendLine("</td>")
                    _str.AppendLine("<td style='text-align: left; vertical-align:top; line-height: 1.4; word-wrap:break-word;width:200px;white-space:normal;'>")
                    If Not IsDBNull(_dt.Rows(i).Item("ITC_DESC")) Then
                        ' Item descriptions get the same ampersand spacing and proper-case
                        ' treatment as supplier text. A null description leaves an empty cell.
                        _str.AppendLine(StrConv(_dt.Rows(i).Item("ITC_DESC").ToString.Replace("&", " & "), VbStrConv.ProperCase))
                    End If
                    _str.AppendLine("</td>")
                    _str.AppendLine("<td style='text-align: left;vertical-align:top;'>")
                    If Not IsDBNull(_dt.Rows(i).Item("ITC_BATCHNO")) Then
                        _str.AppendLine(StrConv(_dt.Rows(i).Item("ITC_BATCHNO"), VbStrConv.ProperCase))
                    End If
                    _str.AppendLine("</td>")
                    _str.AppendLine("<td style='text-align: left;vertical-align:top;text-wrap:none;'>")
                    If Not IsDBNull(_dt.Rows(i).Item("ITD_EXPDATE")) Then
                        _str.AppendLine(StrConv((New GenFunction).GetDateString(_dt.Rows(i).Item("ITD_EXPDATE"), "dd/MM/yyyy"), VbStrConv.ProperCase))
                    End If
                    _str.AppendLine("</td>")
                    _str.AppendLine("<td style='text-align: left;vertical-align:top;text-wrap:none;'>")
                    If Not IsDBNull(_dt.Rows(i).Item("PRC_RETTYPE")) Then
                        ' The return type code is turned into a display name by RtnTypeName and
                        ' then proper-cased.
                        _str.AppendLine(StrConv(RtnTypeName(CStr(_dt.Rows(i).Item("PRC_RETTYPE"))), VbStrConv.ProperCase))

                    End If
                    _str.AppendLine("</td>")
                    _str.AppendLine("<td style='text-align: right;vertical-align:top;'>")
                    If Not IsDBNull(_dt.Rows(i).Item("PRN_QTY")) Then
                        _str.AppendLine(FormatNumber(CDbl(_dt.Rows(i).Item("PRN_QTY")), QtyDecimal, , , TriState.False))
                    End If
                    _str.AppendLine("</td>")
                    _str.AppendLine("<td style='text-align: right;vertical-align:top;'>")
                    If Not IsDBNull(_dt.Rows(i).Item("PRN_FREE")) Then

                        _str.AppendLine(FormatNumber(CDbl(_dt.Rows(i).Item("PRN_FREE")), QtyDecimal, , , TriState.False))
                    End If
                    _str.AppendLine("</td>")
                    _str.AppendLine("<td style='text-align: left;padding-left:10px;vertical-align:top;'>")
                    If Not IsDBNull(_dt.Rows(i).Item("ITC_PURTYPE")) Then
                        ' Maps the purchase unit code: "B" is Box, "N" is No, and any other
                        ' non-null code is Pack.
                        If _dt.Rows(i).Item("ITC_PURTYPE") = "B" Then
                            itemtype = "Box"
                        ElseIf _dt.Rows(i).Item("ITC_PURTYPE") = "N" Then
                            itemtype = "No"
                        Else
                            itemtype = "Pack"
                        End If
                        _str.AppendLine(StrConv(itemtype, VbStrConv.ProperCase))
                    End If
                    _str.AppendLine("</td>")

                    _str.AppendLine("<td style='text-align: right;vertical-align:top;'>")
                    If Not IsDBNull(_dt.Rows(i).Item("ITN_PRATE")) Then
                        _str.AppendLine(FormatNumber(CDbl(_dt.Rows(i).Item("ITN_PRATE")), InveDecimal, , , TriState.False))
                    End If
                    _str.AppendLine("</td>")
                    _str.AppendLine("<td style='text-align: right;vertical-align:top;'>")
                    If Not IsDBNull(_dt.Rows(i).Item("PRN_TAXPER")) Then
                        ' The tax percentage is printed as stored, without FormatNumber, so its
                        ' decimal places follow the data.
                        _str.AppendLine(StrConv(CStr(_dt.Rows(i).Item("PRN_TAXPER")), VbStrConv.ProperCase))
                    End If
                    _str.AppendLine("</td>")


                    If ConsiderGST = True AndAlso ISigst <> False Then

                        _str.AppendLine("<td style='text-align: right;vertical-align:top;'>")

                        ' Unlike the other numeric cells, a null GST amount prints as a formatted
                        ' zero. For example, with ADecimal "2" it shows 0.00, so the GST columns
                        ' never contain a blank cell.
                        If Not IsDBNull(_dt.Rows(i).Item("PRN_CGSTAMT")) Then

                            ' As in the master summary, the IGST column shows the PRN_CGSTAMT
                            ' value.
                            _str.AppendLine(FormatNumber(CDbl(_dt.Rows(i).Item("PRN_CGSTAMT")), ADecimal, , , TriState.False))

                        Else


                            _str.AppendLine(FormatNumber(0, ADecimal, , , TriState.False))

                        End If

                        _str.AppendLine("</td>")
                    ElseIf ConsiderGST = True AndAlso ISigst = False Then

                        _str.AppendLine("<td style='text-align: right;vertical-align:top;'>")

                        If Not IsDBNull(_dt.Rows(i).Item("PRN_CGSTAMT")) Then

                            _str.AppendLine(FormatNumber(CDbl(_dt.Rows(i).Item("PRN_CGSTAMT")), ADecimal, , , TriState.False))

                        Else


                            _str.AppendLine(FormatNumber(0, ADecimal, , , TriState.False))

                        End If

                        _str.AppendLine("</td>")
                        _str.AppendLine("<td style='text-align: right;vertical-align:top;'>")

                        If Not IsDBNull(_dt.Rows(i).Item("PRN_SGSTAMT")) Then

                            _str.AppendLine(FormatNumber(CDbl(_dt.Rows(i).Item("PRN_SGSTAMT")), ADecimal, , , TriState.False))

                        Else


                            _str.AppendLine(FormatNumber(0, ADecimal, , , TriState.False))

                        End If

                        _str.AppendLine("</td>")
                    End If


                    _str.AppendLine("<td style='text-align: right;vertical-align:top;'>")
                    ' Tax amount and line amount cells stay blank when their values are null.
                    If Not IsDBNull(_dt.Rows(i).Item("PRN_TAXAMT")) Then
                        _str.AppendLine(FormatNumber(CDbl(_dt.Rows(i).Item("PRN_TAXAMT")), ADecimal, , , TriState.False))
                    End If
                    _str.AppendLine("</td>")


                    _str.AppendLine("<td style='text-align: right;vertical-align:top;    padding-right: 2px;'>")
                    If Not IsDBNull(_dt.Rows(i).Item("PRN_AMOUNT")) Then
                        _str.AppendLine(FormatNumber(CDbl(_dt.Rows(i).Item("PRN_AMOUNT")), ADecimal, , , TriState.False))
                    End If
                    _str.AppendLine("</td>")
                    _str.AppendLine("</tr>")
                Next
                ' The closing border row spans 15 columns. The widest layout, with CGST and SGST,
                ' has 14 header cells, so the line covers the whole table.
                _str.AppendLine("<tr><td colspan='15' style='border-bottom:1px solid black;'></td></tr>")
                _str.AppendLine("</table>")
                If _slno > 0 Then
                    _FileData = _FileData.Replace("[ItemDetails]", _str.ToString)
                Else
                    _FileData = _FileData.Replace("[ItemDetails]", "")
                End If

            Else
                ' With no detail rows the placeholder is removed, so no empty table with only
                ' headers is printed.
                _FileData = _FileData.Replace("[ItemDetails]", "")
            End If


        Catch ex As Exception
            ' The template is changed only after the table is complete. An exception therefore
            ' leaves [ItemDetails] in the template unreplaced, while the error is logged and
            ' ShowError is shown.
            objGenFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            Call objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try

    End Sub


End Class
