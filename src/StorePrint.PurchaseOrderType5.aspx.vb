' Builds the printable HTML for one purchase order by reading an HTML template from disk and
' replacing its bracketed placeholders in turn. The steps run in a fixed order: order header,
' hospital GST and decimal settings, supplier block, item table with a total, the hospital header
' hand-off, and the store name. Any exception is logged and the function then returns Nothing
' instead of markup.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web.HttpContext
Imports Cylaza.Sysatro.PdfGenerator

Partial Class Store_StorePrint
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' POrderSno selects the order. SupAddress "Y" prints the supplier's four address lines, and
    ''' any other value prints only the supplier name.
    ''' </summary>
    Function PurchaseOrderPrinting5(ByVal POrderSno As String, Optional ByVal RateType As String = "", Optional ByVal SupAddress As String = "") As String
        Dim StrMain, result As String
        Dim ds, dtMaster, dtDetails, dtSupplier, dt As New DataTable
        Dim sb As New StringBuilder
        Dim chk As String = ""
        Dim objGenFunction As New GenFunction
        Dim objStoreBLL As New PharmacyStoreBLL
        Dim loopIndex As Integer
        Dim total As Decimal
        Dim totalQty As Decimal
        Dim OriginalTotal As Decimal

        total = 0
        totalQty = 0
        OriginalTotal = 0

        Try
            StrMain = ""
            Dim HonDecimal As Integer = 2
            Dim dtGRNParameter As DataTable
            Dim lblGSTtax, strGSTtaxPrintHTML As String
            Dim checkUseGST As Boolean = False
            strGSTtaxPrintHTML = ""

            lblGSTtax = ""

            Dim pydir3 As String = Server.MapPath("~") + "/PharmacyStore/html/"


            Dim physicalPath5 As New FileInfo(pydir3 + "POPrintType5.html")
            Dim strRead5 As StreamReader = physicalPath5.OpenText()
            ' The template is HTML-decoded after reading, so entity-encoded text in the file
            ' becomes literal characters before the placeholders are replaced.
            Dim strTemplateHtml As String = Server.HtmlDecode(strRead5.ReadToEnd())
            strRead5.Close()
            'need to replace all the options and formate the Html


            ' purchase order id
            dtMaster = objStoreBLL.GetPurchaseOrderMasterData(POrderSno.Trim())

            ' Only the first master row is used. If the order lookup returns no rows, Rows(0)
            ' throws and control jumps to the catch block.
            strTemplateHtml = strTemplateHtml.Replace("[POID]", dtMaster.Rows(0)("po_no"))
            If Not IsDBNull(dtMaster.Rows(0)("pod_date")) Then
                ' The invariant culture keeps "/" as the date separator and day-month-year order,
                ' whatever the server culture is.
                strTemplateHtml = strTemplateHtml.Replace("[PODATE]", CDate(dtMaster.Rows(0)("pod_date")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            Else
                ' A missing date becomes a single space, so the raw [PODATE] token never reaches
                ' the printout.
                strTemplateHtml = strTemplateHtml.Replace("[PODATE]", " ")
            End If


            Dim IsLogo As Boolean
            dtGRNParameter = New DataTable
            Dim chkGST As String = ""
            ' GST settings come from the store counter held in session. Only a trimmed value of
            ' exactly "Y" turns GST printing on; null or any other value leaves it off.
            dtGRNParameter = New PharmacyStoreBLL().GetGRNbasedParameters(Trim(System.Web.HttpContext.Current.Session("StoreCounter")))
            If Not IsDBNull(dtGRNParameter.Rows(0)("MHC_GST")) Then
                chkGST = Trim(dtGRNParameter.Rows(0)("MHC_GST"))
            End If
            If chkGST = "Y" Then
                checkUseGST = True
            Else
                checkUseGST = False
            End If
            '-----------------------------------------------------------------------------------
            'need to replace in the inventory settings by hospital decimal code
            '-----------------------------------------------------------------------------------
            Dim dtSettings As DataTable
            dtSettings = New PharmacyStoreBLL().GetInventorySettingsForHospital
            Dim amtPayable As Double = 0
            Dim cgstAmt As Double = 0
            Dim sgstAmt As Double = 0
            ' The default of 2 decimals is replaced only by a positive setting. Val returns 0 for
            ' non-numeric text, so such text keeps 2, while "3" gives amounts like 125.500.
            If Not IsDBNull(dtSettings.Rows(0)("HON_DECIMAL")) AndAlso Val(dtSettings.Rows(0)("HON_DECIMAL")) > 0 Then
                HonDecimal = Val(dtSettings.Rows(0)("HON_DECIMAL"))

            End If


            If checkUseGST = True Then
                ' An IGST bill prints only the IGST amount. Otherwise CGST and SGST are read
                ' separately and printed as a pair.
                If Not IsDBNull(dtMaster.Rows(0)("POC_IGSTBILL")) AndAlso dtMaster.Rows(0)("POC_IGSTBILL").ToString() = "Y" Then
                    If Not IsDBNull(dtMaster.Rows(0)("PON_IGSTAMT")) Then
                        amtPayable = Val(dtMaster.Rows(0)("PON_IGSTAMT"))
                    End If
                Else
                    If Not IsDBNull(dtMaster.Rows(0)("PON_CGSTAMT")) Then
                        cgstAmt = Val(dtMaster.Rows(0)("PON_CGSTAMT"))
                    End If
                    If Not IsDBNull(dtMaster.Rows(0)("PON_SGSTAMT")) Then
                        sgstAmt = Val(dtMaster.Rows(0)("PON_SGSTAMT"))
                    End If
                End If

                ' The tax block is built only when IGST or CGST is positive. A bill with CGST 0
                ' and SGST 12.5 therefore prints no tax block at all.
                If amtPayable > 0 OrElse cgstAmt > 0 Then
                    'GST details are not replacing in the report by using formatnumber, it replacing 
                    'only lblGSTtax this .net label. Hence replacing the values as html controls

                    strGSTtaxPrintHTML = strGSTtaxPrintHTML & "<div id='divGSTtaxPrint' class='classGSTtaxPrint'><table><tr>"
                    If amtPayable > 0 Then
                        ' The arguments mean HonDecimal places, a leading zero, no parentheses and
                        ' no digit grouping, so 1234.5 at 2 places prints as "1234.50".
                        strGSTtaxPrintHTML = strGSTtaxPrintHTML & "<td>IGST&nbsp;:&nbsp;</td><td>" & FormatNumber(amtPayable, HonDecimal, TriState.True, TriState.False, TriState.False) & "</td>"
                    Else
                        strGSTtaxPrintHTML = strGSTtaxPrintHTML & "<td>CGST&nbsp;:&nbsp;</td><td>" & FormatNumber(cgstAmt, HonDecimal, TriState.True, TriState.False, TriState.False) & "</td>"
                        strGSTtaxPrintHTML = strGSTtaxPrintHTML & "<td>SGST&nbsp;:&nbsp;</td><td>" & FormatNumber(sgstAmt, HonDecimal, TriState.True, TriState.False, TriState.False) & "</td>"
                    End If
                    strGSTtaxPrintHTML = strGSTtaxPrintHTML & "</tr></table></div>"
                End If
            End If
            ' [GSTTAX] is always replaced, with an empty string when GST is off or no qualifying
            ' amount exists.
            strTemplateHtml = strTemplateHtml.Replace("[GSTTAX]", strGSTtaxPrintHTML)

            If SupAddress = "Y" Then
                If Not IsDBNull(dtMaster.Rows(0)("SUC_NAME")) Then
                    ' The supplier is looked up by the order's supplier name, and only its first
                    ' row is read. A lookup with no rows throws into the catch block.
                    dtSupplier = objStoreBLL.GetSupplier(Session("StoreCounter"), dtMaster.Rows(0)("SUC_NAME"), "")
                    ' Ampersands are padded with spaces before the text is passed to HtmlText.
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTNAME]", HtmlText(dtMaster.Rows(0)("SUC_NAME").ToString().Replace("&", " & ")))
                    ' Each null address line becomes a single space, so unused lines print blank
                    ' instead of showing the placeholder.
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS1]", If(IsDBNull(dtSupplier.Rows(0)("SUC_ADD1")) = True, " ", HtmlText(dtSupplier.Rows(0)("SUC_ADD1").ToString().Replace("&", " & "))))
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS2]", If(IsDBNull(dtSupplier.Rows(0)("SUC_ADD2")) = True, " ", HtmlText(dtSupplier.Rows(0)("SUC_ADD2").ToString().Replace("&", " & "))))
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS3]", If(IsDBNull(dtSupplier.Rows(0)("SUC_ADD3")) = True, " ", HtmlText(dtSupplier.Rows(0)("SUC_ADD3").ToString().Replace("&", " & "))))
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS4]", If(IsDBNull(dtSupplier.Rows(0)("SUC_ADD4")) = True, " ", HtmlText(dtSupplier.Rows(0)("SUC_ADD4").ToString().Replace("&", " & "))))
                Else
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTNAME]", " ")

                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS1]", " ")
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS2]", " ")
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS3]", " ")
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS4]", " ")
                End If
            Else
                If Not IsDBNull(dtMaster.Rows(0)("SUC_NAME")) Then
                    dtSupplier = objStoreBLL.GetSupplier(Session("StoreCounter"), dtMaster.Rows(0)("SUC_NAME"), "")
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTNAME]", HtmlText(dtMaster.Rows(0)("SUC_NAME").ToString().Replace("&", " & ")))
                Else
                    ' The supplier address section is hidden only in name-only mode when the order
                    ' has no supplier name. In the other cases [displaySupAdd] is left in the
                    ' output.
                    strTemplateHtml = strTemplateHtml.Replace("[displaySupAdd]", "display:none;")
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTNAME]", " ")
                End If
                ' In name-only mode all four address placeholders are blanked, whether or not a
                ' supplier exists.
                strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS1]", " ")
                strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS2]", " ")
                strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS3]", " ")
                strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS4]", " ")
            End If

            dtDetails = objStoreBLL.GetPurchaseOrderDetailData(POrderSno, "E"c, False)

            ' One table row is emitted per detail record. With no details, only the TOTAL row is
            ' produced, showing 0.
            For loopIndex = 0 To dtDetails.Rows.Count - 1

                sb.AppendLine("<tr>")

                sb.AppendLine("<td style='text-align:right;width:3%;'>" & dtDetails.Rows(loopIndex)("Sl") & "</td><td style='text-align:left;width:10%;'>" & HtmlText(dtDetails.Rows(loopIndex)("ITC_DESC").ToString().Replace("&", " & ")) & "</td>")

                ' Quantity, free quantity, rate, MRP and value always use 2 decimals with default
                ' grouping, independent of HonDecimal. A null prints an empty cell.
                sb.AppendLine("<td style='text-align:right;width:5%;'>" & If(IsDBNull(dtDetails.Rows(loopIndex)("pdn_qty")), "", FormatNumber(CType(dtDetails.Rows(loopIndex)("pdn_qty"), Double), 2, , , TriState.False)) & "</td>")
                sb.AppendLine("<td style='text-align:right;width:5%;'>" & If(IsDBNull(dtDetails.Rows(loopIndex)("pdn_free")), "", FormatNumber(CType(dtDetails.Rows(loopIndex)("pdn_free"), Double), 2, , , TriState.False)) & "</td>")


                sb.AppendLine("<td style='text-align:right;width:5%;'>" & If(IsDBNull(dtDetails.Rows(loopIndex)("pdn_rate")), "", FormatNumber(CType(dtDetails.Rows(loopIndex)("pdn_rate"), Double), 2, , , TriState.False)) & "</td>")
                sb.AppendLine("<td style='text-align:right;width:5%;'>" & If(IsDBNull(dtDetails.Rows(loopIndex)("pdn_originalmrp")), "", FormatNumber(CType(dtDetails.Rows(loopIndex)("pdn_originalmrp"), Double), 2, , , TriState.False)) & "</td>")

                sb.AppendLine("<td style='text-align:right;width:5%;'>" & If(IsDBNull(dtDetails.Rows(loopIndex)("pdn_value")), "", FormatNumber(CType(dtDetails.Rows(loopIndex)("pdn_value"), Double), 2, , , TriState.False)) & "</td>")


                sb.AppendLine("</tr>")

                ' The total sums pdn_value across all rows and treats null as 0.
                total = total + If(IsDBNull(dtDetails.Rows(loopIndex)("pdn_value")), 0, dtDetails.Rows(loopIndex)("pdn_value"))

            Next


            ' FormatNumber produces a 2-decimal string that is converted back to Decimal. This
            ' rounds the total, so 1234.567 becomes 1234.57 and then prints without group
            ' separators.
            total = FormatNumber(total)
            sb.AppendLine("<tr>")
            ' The colspan of 6 covers the serial, description, quantity, free, rate and MRP
            ' columns, which lines the total up under the value column.
            sb.AppendLine("<td colspan='6' style='text-align:right;font-weight:bold;'>TOTAL</td>")
            sb.AppendLine("<td style='text-align:right;font-weight:bold;'>" & total & "</td>")

            sb.AppendLine("</tr>")

            strTemplateHtml = strTemplateHtml.Replace("[TBLDATA]", sb.ToString())


            IsLogo = HospitalInformationIncReport(strTemplateHtml, "P")

            ' The store name comes from the session's CounterName and is filled in last.
            strTemplateHtml = strTemplateHtml.Replace("[Store]", Session("CounterName"))

            result = strTemplateHtml
        Catch ex As Exception
            ' The log entry records the method name, the exception message and the requested URL.
            ' No partial HTML is kept.
            objGenFunction.AddToLogFile("Method : " & MethodInfo.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
        ' result is assigned only at the end of the try block, so it is Nothing whenever an
        ' exception occurred.
        Return result
    End Function

End Class
