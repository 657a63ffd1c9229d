' Fills an HTML purchase-order template with one order's header, supplier, line items, charge
' columns, tax figures and totals, and returns the finished HTML string. PurchaseOrderPrint reads
' POPrintType2.html and then replaces bracketed placeholders in a fixed sequence: charge headings,
' order header, GST block, supplier block, item rows, totals, hospital heading and, last, the
' display toggles. The generated heading and row cells themselves contain the [vatdisplay]
' placeholder, so the toggle pass must run after they are inserted. Data comes from
' PharmacyStoreBLL queries, and the session keys StoreCounter and CounterName supply the store
' context.
Imports System.Web
Imports Cylaza.Mediware.PdfGenerator
Imports Cylaza.Mediware.CAS.Domain

Partial Class Store_StorePrint
    Inherits System.Web.UI.Page

#Region "Purchase Order"
    ''' <summary>
    ''' RateType "Y" adds rate, gross and value cells and fills the grand total; any other value
    ''' hides those columns through [display] and blanks the totals. SupAddress "Y" prints the
    ''' supplier's four address lines looked up by supplier name.
    ''' </summary>
    Public Function PurchaseOrderPrint(ByVal POrderSno As String, Optional ByVal RateType As String = "", Optional ByVal SupAddress As String = "", Optional ByVal sendEmail As String = "N", Optional ByVal suppEmail As String = "") As String
        Dim gridData As New DataTable
        Dim tempData As New DataTable
        Dim dtOthCharges As New DataTable
        Dim rowCount As Integer = 0
        Dim StrString As New System.Text.StringBuilder
        Dim StrHtml As String = String.Empty
        Dim GenFun As New GenFunction
        Dim objBLL As New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL

        Dim pdfString As String

        Try

            Dim achtml = ""
            Dim str As String = ""
            Dim nPurOrd As Decimal = Decimal.Zero
            Dim nCessAmt As Decimal = Decimal.Zero
            Dim sqty As Double = 0
            Dim dbldiscamt As Double = 0.0
            Dim nTotVatamt As Decimal = Decimal.Zero
            Dim nPOC_PRIORTYPE As String = ""
            Dim sgrossamt As Double = 0.0
            Dim svatamt As Double = 0.0
            Dim spdnrate As Double = 0.0
            Dim lyn As String = "Y"

            Dim objPdf As New PDFGenerator

            'Read Html Content
            Dim strPath As String = Server.MapPath("~") + "/PharmacyStore/html/"

            Dim PrintTypehtml As New System.IO.FileInfo(strPath + "POPrintType2.html")

            ' The whole template is read as one string and HTML-decoded once, so every later
            ' Replace works on plain text.
            Dim readhtml As System.IO.StreamReader = PrintTypehtml.OpenText()
            achtml = Server.HtmlDecode(readhtml.ReadToEnd)
            readhtml.Close()

            dtOthCharges = objBLL.GetpoOtherCharges()

            ' One heading cell is built per other-charge row, in dtOthCharges row order. The
            ' per-item loops below walk the same table in the same order, so each row gets exactly
            ' one cell under each heading. A null charge name gives a heading of just "(Rs)".
            For intOthChrg As Integer = 0 To dtOthCharges.Rows.Count - 1
                StrString.AppendLine("<th style ='text-align: right;[vatdisplay]'>" & If(IsDBNull(dtOthCharges.Rows(intOthChrg)("charges")), "", dtOthCharges.Rows(intOthChrg)("charges")) & "(Rs)" & "</th>")
            Next

            achtml = achtml.Replace("[otherchargesamt]", StrString.ToString)
            ' StrString is reused as a scratch buffer for every block, so it must be cleared
            ' before the next block is built or the earlier cells would be carried into it.
            StrString.Clear()

            ' This is the second heading set, for charge percentages. It is built in the same row
            ' order as the amount headings.
            For intOthChrg As Integer = 0 To dtOthCharges.Rows.Count - 1
                StrString.AppendLine("<th style ='text-align: right;[vatdisplay]'>" & If(IsDBNull(dtOthCharges.Rows(intOthChrg)("charges")), "", dtOthCharges.Rows(intOthChrg)("charges")) & "%" & "</th>")
            Next

            achtml = achtml.Replace("[otherchargesper]", StrString.ToString)
            StrString.Clear()

            ' Every header value is taken from Rows(0). An order with no master row throws here
            ' and ends in the Catch block.
            gridData = objBLL.GetPurchaseOrderMasterData(POrderSno.Trim())
            achtml = achtml.Replace("[POID]", gridData.Rows(0)("po_no"))
            achtml = achtml.Replace("[Pryo]", If(IsDBNull(gridData.Rows(0)("POC_PRIORTYPE")), "", gridData.Rows(0)("POC_PRIORTYPE")))

            ' The date is formatted with the invariant culture as dd/MM/yyyy, so the fifth day of
            ' the third month prints as 05/03 followed by the year. A null date leaves a single
            ' space.
            If Not IsDBNull(gridData.Rows(0)("pod_date")) Then
                achtml = achtml.Replace("[DATE]", CDate(gridData.Rows(0)("pod_date")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))

                nCessAmt = gridData.Rows(0)("PON_CESS")
                nTotVatamt = gridData.Rows(0)("pon_taxamt")
            Else
                achtml = achtml.Replace("[DATE]", " ")
            End If

            Dim nTotGrossAmt As Double = 0.0
            Dim nTotDiscAmt As Double = 0.0

            Dim dtSupplier As New DataTable

            Dim dtHosGstDetails As New DataTable
            Dim isHosGstEnabled As Boolean = False
            Dim intHOSDecimal As Integer = 2
            Dim dtInvSettings As DataTable

            ' GST mode is on only when MHC_GST for the current StoreCounter, after trimming, is
            ' exactly "Y". A null value or any other value leaves it off.
            dtHosGstDetails = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetGRNbasedParameters(Trim(HttpContext.Current.Session("StoreCounter")))
            If Not IsDBNull(dtHosGstDetails.Rows(0)("MHC_GST")) Then
                If Trim(dtHosGstDetails.Rows(0)("MHC_GST")) = "Y" Then
                    isHosGstEnabled = True
                End If
            End If

            dtInvSettings = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetInventorySettingsForHospital()
            ' Sets the number of decimal places for the GST figures. It stays 2 unless HON_DECIMAL
            ' is positive. With 3, an amount of 1234.5 prints as 1234.500, because digit grouping
            ' is turned off.
            If (Not IsDBNull(dtInvSettings.Rows(0)("HON_DECIMAL")) AndAlso Val(dtInvSettings.Rows(0)("HON_DECIMAL")) > 0) Then
                intHOSDecimal = Val(dtInvSettings.Rows(0)("HON_DECIMAL"))
            End If

            Dim sHtmlTax As String = ""
            Dim nCGSTAmount As Double = 0.0
            Dim nSGSTAmount As Double = 0.0
            Dim nIGSTAmount As Double = 0.0

            ' For orders flagged POC_IGSTBILL "Y", only IGST is read. Otherwise CGST and SGST are
            ' read. The tax block is produced only when IGST or CGST is above zero, so an order
            ' with only SGST gets an empty [GSTTAX].
            If isHosGstEnabled = True Then
                If Not IsDBNull(gridData.Rows(0)("POC_IGSTBILL")) AndAlso gridData.Rows(0)("POC_IGSTBILL").ToString = "Y" Then
                    If Not IsDBNull(gridData.Rows(0)("PON_IGSTAMT")) Then
                        nIGSTAmount = Val(gridData.Rows(0)("PON_IGSTAMT"))
                    End If
                Else
                    If Not IsDBNull(gridData.Rows(0)("PON_CGSTAMT")) Then
                        nCGSTAmount = Val(gridData.Rows(0)("PON_CGSTAMT"))
                    End If

                    If Not IsDBNull(gridData.Rows(0)("PON_SGSTAMT")) Then
                        nSGSTAmount = Val(gridData.Rows(0)("PON_SGSTAMT"))
                    End If
                End If

                If nIGSTAmount > 0 OrElse nCGSTAmount > 0 Then
                    sHtmlTax += "<div id='divGSTtaxPrint' class='classGSTtaxPrint'>"
                    sHtmlTax += "<table align='right' style='border:none;'>"
                    sHtmlTax += "<tr>"
                    If nIGSTAmount > 0 Then
                        sHtmlTax += "<td style='border:none;font-weight:bold;'>IGST&nbsp;:&nbsp;</td><td style='border:none;'>" & FormatNumber(nIGSTAmount, intHOSDecimal, TriState.True, TriState.False, TriState.False) & "</td>"
                    Else
                        sHtmlTax += "<td style='border:none;font-weight:bold;'>CGST&nbsp;:&nbsp;</td><td style='border:none;'>" & FormatNumber(nCGSTAmount, intHOSDecimal, TriState.True, TriState.False, TriState.False) & "</td>"
                        sHtmlTax += "<td style='border:none;border-left:1px solid #ccc;font-weight:bold;'>SGST&nbsp;:&nbsp;</td><td style='border:none;'>" & FormatNumber(nSGSTAmount, intHOSDecimal, TriState.True, TriState.False, TriState.False) & "</td>"
                    End If
                    sHtmlTax += "</tr>"
                    sHtmlTax += "</table>"
                    sHtmlTax += "</div>"
                End If
            End If
            achtml = achtml.Replace("[GSTTAX]", sHtmlTax)

            ' With SupAddress "Y" and a supplier name present, the address comes from the first
            ' row GetSupplier returns for that name. A null address field becomes a single space.
            ' Each "&" is widened to " & " before HtmlText is applied.
            If SupAddress = "Y" Then
                If Not IsDBNull(gridData.Rows(0)("SUC_NAME")) Then

                    dtSupplier = objBLL.GetSupplier(Session("StoreCounter"), gridData.Rows(0)("SUC_NAME"), "")

                    achtml = achtml.Replace("[CLIENTNAME]", HtmlText(gridData.Rows(0)("SUC_NAME").ToString.Replace("&", " & ")))

                    achtml = achtml.Replace("[CLIENTADDRESS1]", If(IsDBNull(dtSupplier.Rows(0)("SUC_ADD1")), " ", HtmlText(dtSupplier.Rows(0)("SUC_ADD1").ToString.Replace("&", " & "))))
                    achtml = achtml.Replace("[CLIENTADDRESS2]", If(IsDBNull(dtSupplier.Rows(0)("SUC_ADD2")), " ", HtmlText(dtSupplier.Rows(0)("SUC_ADD2").ToString.Replace("&", " & "))))
                    achtml = achtml.Replace("[CLIENTADDRESS3]", If(IsDBNull(dtSupplier.Rows(0)("SUC_ADD3")), " ", HtmlText(dtSupplier.Rows(0)("SUC_ADD3").ToString.Replace("&", " & "))))
                    achtml = achtml.Replace("[CLIENTADDRESS4]", If(IsDBNull(dtSupplier.Rows(0)("SUC_ADD4")), " ", HtmlText(dtSupplier.Rows(0)("SUC_ADD4").ToString.Replace("&", " & "))))

                Else

                    achtml = achtml.Replace("[CLIENTNAME]", " ")
                    achtml = achtml.Replace("[CLIENTADDRESS1]", " ")
                    achtml = achtml.Replace("[CLIENTADDRESS2]", " ")
                    achtml = achtml.Replace("[CLIENTADDRESS3]", " ")
                    achtml = achtml.Replace("[CLIENTADDRESS4]", " ")

                End If
            Else
                ' Without the address option the name is still printed and all four address lines
                ' are blanked. The supplier section is hidden through [displaySupAdd] only when
                ' the order has no supplier name.
                If Not IsDBNull(gridData.Rows(0)("SUC_NAME")) Then
                    dtSupplier = objBLL.GetSupplier(Session("StoreCounter"), gridData.Rows(0)("SUC_NAME"), "")
                    achtml = achtml.Replace("[CLIENTNAME]", HtmlText(gridData.Rows(0)("SUC_NAME").ToString.Replace("&", " & ")))
                Else
                    achtml = achtml.Replace("[displaySupAdd]", "display:none;")
                    achtml = achtml.Replace("[CLIENTNAME]", " ")
                End If

                achtml = achtml.Replace("[CLIENTADDRESS1]", " ")
                achtml = achtml.Replace("[CLIENTADDRESS2]", " ")
                achtml = achtml.Replace("[CLIENTADDRESS3]", " ")
                achtml = achtml.Replace("[CLIENTADDRESS4]", " ")
            End If

            ' The "E"c detail rows drive the table. dtPOCharges holds the per-item charge values,
            ' which are matched by IT_CODE plus CH_CODE.
            tempData = objBLL.GetPurchaseOrderDetailData(POrderSno, "E"c, False)
            Dim dtPOCharges As New DataTable
            dtPOCharges = objBLL.GetPOCharges(POrderSno)

            ' Each item row emits cells in this order: serial, description, quantity, unit, then
            ' rate (RateType "Y" only), charge percentages, tax %, free quantity, discount %,
            ' discount amount, charge amounts, tax amount, then gross and value (RateType "Y"
            ' only). This order must match the template headings.
            For rowCount = 0 To tempData.Rows.Count - 1

                StrString.AppendLine("<tr>")

                StrString.AppendLine("<td style='text-align:right;padding-right:2px;'>" & tempData.Rows(rowCount)("Sl") & "</td>")
                StrString.AppendLine("<td style='text-align:left;word-break:break-all;width:20%;'>" & tempData.Rows(rowCount)("ITC_DESC").ToString.Replace("&", " & ") & "</td>")
                StrString.AppendLine("<td style='text-align:right'>" & If(IsDBNull(tempData.Rows(rowCount)("pdn_qty")), "", FormatNumber(CDbl(tempData.Rows(rowCount)("pdn_qty")), 2, , , TriState.False)) & "</td>")
                StrString.AppendLine("<td style='text-align:left'> " & HtmlText(tempData.Rows(rowCount)("qtyType")) & "</td>")
                If RateType = "Y" Then
                    StrString.AppendLine("<td style='text-align:right'>" & If(IsDBNull(tempData.Rows(rowCount)("pdn_rate")), "", FormatNumber(CDbl(tempData.Rows(rowCount)("pdn_rate")), 2, , , TriState.False)) & "</td>")
                Else
                    achtml = achtml.Replace("[display]", "display:none;")
                    achtml = achtml.Replace("[Rate]", "")
                End If

                For i = 0 To dtOthCharges.Rows.Count - 1

                    ' Only the first matching charge row is used. An item with no entry for a
                    ' charge code still gets a 0.00 cell, which keeps the row width equal to the
                    ' heading count.
                    Dim chargeRows() As DataRow = dtPOCharges.Select("IT_CODE='" & tempData.Rows(rowCount)("it_code") & "' AND CH_CODE='" & dtOthCharges.Rows(i)("CH_CODE") & "'")

                    If chargeRows.Length > 0 Then
                        Dim dtCharge As DataTable = chargeRows.CopyToDataTable()
                        If dtCharge.Rows.Count > 0 Then
                            StrString.AppendLine("<td style ='text-align: right;[vatdisplay]'>" & If(IsDBNull(dtCharge.Rows(0)("PON_PER")), "0.00", FormatNumber(CDbl(dtCharge.Rows(0)("PON_PER")), 2, , , TriState.False)) & "</td>")
                        End If
                    Else
                        StrString.AppendLine("<td style ='text-align: right;[vatdisplay]'>" & "0.00</td>")
                    End If
                Next

                ' Tax %, free quantity and the discount fields are formatted to 2 decimals with no
                ' digit grouping. A null value prints an empty cell instead of 0.
                StrString.AppendLine("<td style='text-align:right;[vatdisplay]'>" & If(IsDBNull(tempData.Rows(rowCount)("taxper")), "", FormatNumber(CDbl(tempData.Rows(rowCount)("taxper")), 2, , , TriState.False)) & "</td>")
                StrString.AppendLine("<td style='text-align:right'>" & If(IsDBNull(tempData.Rows(rowCount)("pdn_free")), "", FormatNumber(CDbl(tempData.Rows(rowCount)("pdn_free")), 2, , , TriState.False)) & "</td>")
                StrString.AppendLine("<td style='text-align:right'>" & If(IsDBNull(tempData.Rows(rowCount)("pdn_disper")), "", FormatNumber(CDbl(tempData.Rows(rowCount)("pdn_disper")), 2, , , TriState.False)) & "</td>")
                StrString.AppendLine("<td style='text-align:right'>" & If(IsDBNull(tempData.Rows(rowCount)("pdn_disamt")), "", FormatNumber(CDbl(tempData.Rows(rowCount)("pdn_disamt")), 2, , , TriState.False)) & "</td>")

                For i = 0 To dtOthCharges.Rows.Count - 1
                    ' This pass repeats the charge lookup, this time for PON_AMOUNT. It mirrors
                    ' the percentage pass column for column.
                    Dim chargeRows() As DataRow = dtPOCharges.Select("IT_CODE='" & tempData.Rows(rowCount)("it_code") & "' AND CH_CODE='" & dtOthCharges.Rows(i)("CH_CODE") & "'")

                    If chargeRows.Length > 0 Then
                        Dim dtCharge As DataTable = chargeRows.CopyToDataTable()
                        If dtCharge.Rows.Count > 0 Then
                            StrString.AppendLine("<td style ='text-align: right;[vatdisplay]'>" & If(IsDBNull(dtCharge.Rows(0)("PON_AMOUNT")), "0.00", FormatNumber(CDbl(dtCharge.Rows(0)("PON_AMOUNT")), 2, , , TriState.False)) & "</td>")

                        End If
                    Else
                        StrString.AppendLine("<td style ='text-align: right;[vatdisplay]'>" & "0.00</td>")

                    End If

                Next
                StrString.AppendLine("<td style='text-align:right;[vatdisplay]'>" & If(IsDBNull(tempData.Rows(rowCount)("taxAmount")), "", FormatNumber(CDbl(tempData.Rows(rowCount)("taxAmount")), 2, , , TriState.False)) & "</td>")
                ' Null rate, tax or quantity counts as zero. The gross is rate × quantity + tax,
                ' so rate 10, quantity 5 and tax 6 give 56. Gross is summed only when RateType is
                ' "Y".
                If RateType = "Y" Then
                    If Not IsDBNull(tempData.Rows(rowCount)("pdn_rate")) Then
                        spdnrate = tempData.Rows(rowCount)("pdn_rate")
                    Else
                        spdnrate = 0.0
                    End If

                    If Not IsDBNull(tempData.Rows(rowCount)("taxAmount")) Then
                        svatamt = tempData.Rows(rowCount)("taxAmount")
                    Else
                        svatamt = 0.0
                    End If

                    If Not IsDBNull(tempData.Rows(rowCount)("pdn_qty")) Then
                        sqty = tempData.Rows(rowCount)("pdn_qty")
                    Else
                        sqty = 0
                    End If

                    sgrossamt = (spdnrate * sqty) + svatamt
                    StrString.AppendLine("<td style='text-align:right'>" & sgrossamt & "</td>")
                    nTotGrossAmt += sgrossamt
                Else
                    achtml = achtml.Replace("[display]", "display:none;")
                End If

                If RateType = "Y" Then
                    StrString.AppendLine("<td style='text-align:right'>" & If(IsDBNull(tempData.Rows(rowCount)("pdn_value")), "", FormatNumber(CDbl(tempData.Rows(rowCount)("pdn_value")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)) & "</td>")
                Else
                    achtml = achtml.Replace("[display]", "display:none;")
                End If

                StrString.AppendLine("</tr>")

                ' The discount is rounded to 2 places with FormatNumber, converted back to Double,
                ' and then added to the order total. A null discount adds 0.
                If IsDBNull(tempData.Rows(rowCount)("pdn_disamt")) = True Then
                    dbldiscamt = 0
                Else
                    dbldiscamt = FormatNumber(CDbl(tempData.Rows(rowCount)("pdn_disamt")), 2, , , TriState.False)
                End If
                nTotDiscAmt += dbldiscamt
                ' nPurOrd accumulates each line's pdn_value as a Decimal.
                nPurOrd += tempData.Rows(rowCount)("pdn_value")

            Next


            ' The overall discount % is total discount ÷ total gross × 100. For example, 5.6 ÷ 56
            ' × 100 gives 10. When gross is zero, as always happens when RateType is not "Y", the
            ' result stays 0.
            Dim ndDiscountPer As Double = 0.0
            If nTotGrossAmt <> 0 Then
                ndDiscountPer = nTotDiscAmt / nTotGrossAmt * 100
            End If
            ndDiscountPer = FormatNumber(ndDiscountPer, 2, , , TriState.False)

            Dim ngrandtot As Double = 0.0

            ' The grand total is the header PON_AMOUNT rounded to 2 places, not a sum of the
            ' printed rows. A null amount leaves it at 0.
            If Not IsDBNull(gridData.Rows(0)("PON_AMOUNT")) Then
                ngrandtot = FormatNumber(CDbl(gridData.Rows(0)("PON_AMOUNT")), 2, , , TriState.False)
            End If


            nPurOrd = FormatNumber(nPurOrd)


            If RateType = "Y" Then
                achtml = achtml.Replace("[GrandTotal]", ngrandtot)

                ' For RegType "U", the total is split at "." into whole and fractional text, so
                ' 1234.5 becomes "1234" and "5", and a whole number passes "0". Any other RegType
                ' converts the full value with the page's own NumberToWords.
                Dim RegType As String = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetRegType()
                If RegType = "U" Then
                    Dim ntotamt() As String = ngrandtot.ToString().Split("."c)
                    achtml = achtml.Replace("[GrandTotalWords]", New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().NumberToWords(ntotamt(0), If(ntotamt.Length > 1, ntotamt(1), "0"), RegType))
                Else
                    achtml = achtml.Replace("[GrandTotalWords]", NumberToWords(ngrandtot))
                End If

            Else
                achtml = achtml.Replace("[display]", "display:none;")
                achtml = achtml.Replace("[GrandTotal]", "")
                achtml = achtml.Replace("[GrandTotalWords]", "")

            End If

            ' [totalamt] shows the grand total less the other charges, so 1000 and 50 give 950. A
            ' null PON_OTHRAMT leaves the grand total unchanged.
            If IsDBNull(gridData.Rows(0)("PON_OTHRAMT")) = True Then
                achtml = achtml.Replace("[totalamt]", ngrandtot)
            Else
                Dim ntotalamt As Double = 0.0
                ntotalamt = ngrandtot - FormatNumber(CDbl(gridData.Rows(0)("PON_OTHRAMT")), 2, , , TriState.False)
                achtml = achtml.Replace("[totalamt]", ntotalamt)

            End If

            ' A zero discount prints as "0.00 %". Any other value prints as the rounded number
            ' directly followed by "%", for example "10%".
            If ndDiscountPer = 0 Then
                achtml = achtml.Replace("[discountper]", "0.00 %")
            Else
                achtml = achtml.Replace("[discountper]", ndDiscountPer & "%")
            End If

            If nTotDiscAmt = 0 Then
                achtml = achtml.Replace("[discountamt]", "0.00")
            Else
                achtml = achtml.Replace("[discountamt]", FormatNumber(nTotDiscAmt, 2, , , TriState.False))

            End If
            ' A null PON_OTHRAMT prints an empty string here, not 0.00.
            achtml = achtml.Replace("[otheramt]", If(IsDBNull(gridData.Rows(0)("PON_OTHRAMT")), "", FormatNumber(CDbl(gridData.Rows(0)("PON_OTHRAMT")), 2, , , TriState.False)))

            ' The item rows are inserted only after the loop has finished, so they still contain
            ' unresolved [vatdisplay] markers.
            achtml = achtml.Replace("[TBLDATA]", StrString.ToString)

            ' The assembled HTML is passed with mode "P", and the Boolean result is stored in
            ' hasHeadings. The store name is then taken from the CounterName session key.
            Dim hasHeadings As Boolean = HospitalInformationIncReport(achtml, "P")
            achtml = achtml.Replace("[Store]", Session("CounterName"))

            ' This runs after both the headings and the rows are inserted so it reaches every
            ' [vatdisplay] marker. In GST mode the VAT and charge columns are hidden and the GST
            ' section is shown. In non-GST mode the reverse applies.
            If isHosGstEnabled = True Then
                achtml = achtml.Replace("[vatdisplay]", "display:none;")
                achtml = achtml.Replace("[GSTdisplay]", "")
            Else
                achtml = achtml.Replace("[vatdisplay]", "")
                achtml = achtml.Replace("[GSTdisplay]", "display:none;")
            End If

            pdfString = achtml
        Catch ex As Exception
            GenFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
        Return pdfString
    End Function

#End Region

End Class
