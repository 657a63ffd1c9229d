' Builds the printable HTML for one purchase order by reading the POPrintType1.html template and
' replacing its bracketed placeholders. The order's master row supplies the number, priority,
' date, tax figures and supplier name. Store settings from the StoreCounter session value decide
' whether a GST block appears and how many decimals it uses. Detail rows become table rows and are
' summed into a grand total, which is written in figures and in words. The page is finished with
' the hospital header and the counter name; any exception is logged and yields an empty string.
Imports CylazaFx40.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.PdfGeneratorDomain
Imports Cylaza.Mediware.CAS.DomainFacade.CASModule.PharmacyModule

Imports System.Drawing.Printing
Imports System.Data.SqlClient
Imports System.IO

Imports System.Data
Imports System.Text

Partial Class Store_StorePrint

    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Returns the filled HTML, or an empty string when any step throws. POrderSno is trimmed for
    ''' the master lookup but passed as given to the detail lookup. SupAddress "Y" prints the
    ''' supplier's four address lines; any other value blanks them.
    ''' </summary>
    Function PurchaseOrderPrinting(ByVal POrderSno As String, Optional ByVal RateType As String = "", Optional ByVal SupAddress As String = "") As String
        Dim dtCompany As System.Data.DataTable = New System.Data.DataTable
        Dim dtBody As System.Data.DataTable, dtAddress As System.Data.DataTable, dtDetail As System.Data.DataTable

        Dim objGen As GenFunction
        Dim objSt As Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL

        Dim strPurchaseOrder As New Text.StringBuilder
        Dim GrandTotal As Decimal = 0
        Dim strHtmlString As String = ""
        objGen = New GenFunction
        objSt = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL
        dtBody = New System.Data.DataTable
        dtAddress = New System.Data.DataTable
        GrandTotal = 0.0
        Dim POC_CESS As Decimal = 0.0
        Dim pon_taxamt As Decimal = 0.0
        Dim walink As String = ""
        Try

            Dim strBody As String = ""
            Dim regtype As String = ""

            ' The template is read from the application root; if the file is missing, OpenText
            ' throws and the catch returns an empty string.
            Dim path As String = Server.MapPath("~") + "/PharmacyStore/html/"
            Dim dr As System.IO.FileInfo = New System.IO.FileInfo(path + "POPrintType1.html")

            Dim sr As System.IO.StreamReader = dr.OpenText()
            ' The template text is HTML-decoded before any placeholder is replaced, so the
            ' substituted values are not decoded again.
            strBody = (Server.HtmlDecode(sr.ReadToEnd()))
            sr.Close()

            ' Only the first master row is used; an empty result makes Rows(0) throw, which ends
            ' in the catch.
            dtBody = objSt.GetPurchaseOrderMasterData(POrderSno.Trim())
            strBody = strBody.Replace("[POID]", dtBody.Rows(0)("po_no"))
            strBody = strBody.Replace("[Pryo]", If(IsDBNull(dtBody.Rows(0)("POC_PRIORTYPE")), "", dtBody.Rows(0)("POC_PRIORTYPE")))
            ' The date is formatted with the invariant culture as two-digit day and month and a
            ' four-digit year, so the slashes do not depend on server culture; a null date prints
            ' a single space.
            If Not IsDBNull(dtBody.Rows(0)("pod_date")) Then
                strBody = strBody.Replace("[DATE]", CDate(dtBody.Rows(0)("pod_date")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                POC_CESS = CDec(dtBody.Rows(0)("PON_CESS"))
                pon_taxamt = CDec(dtBody.Rows(0)("pon_taxamt"))
            Else
                strBody = strBody.Replace("[DATE]", " ")
            End If
            'Code to add GST and its Rate
            Dim objHTab As New Data.DataTable
            ' Two decimals is the default for GST amounts and is overridden only by a positive
            ' HON_DECIMAL.
            Dim getDecimalv As Integer = 2
            Dim GSTBill As Boolean = False
            Dim GSTTaxDiv As String = ""
            Dim IGST As Double = 0.0
            Dim CGST As Double = 0.0
            Dim SGST As Double = 0.0
            Dim dtDecimal As New DataTable
            ' GST output is enabled only when the counter's MHC_GST, once trimmed, is exactly "Y";
            ' a null value leaves it off.
            objHTab = objSt.GetGRNbasedParameters(Trim(System.Web.HttpContext.Current.Session("StoreCounter")))
            If Not IsDBNull(objHTab.Rows(0)("MHC_GST")) Then
                If Trim(objHTab.Rows(0)("MHC_GST")) = "Y" Then
                    GSTBill = True
                End If
            End If

            dtDecimal = objSt.GetInventorySettingsForHospital()
            If Not IsDBNull(dtDecimal.Rows(0)("HON_DECIMAL")) Then
                ' Val reads the leading number of the value, so zero, negative or non-numeric text
                ' keeps the default of two.
                If Val(dtDecimal.Rows(0)("HON_DECIMAL")) > 0 Then
                    getDecimalv = Val(dtDecimal.Rows(0)("HON_DECIMAL"))
                End If
            End If

            IGST = 0.0
            CGST = 0.0
            SGST = 0.0

            If GSTBill = True Then
                ' An IGST bill shows only the IGST amount; any other bill uses the CGST and SGST
                ' amounts, and a null amount stays 0.
                If Not IsDBNull(dtBody.Rows(0)("POC_IGSTBILL")) AndAlso dtBody.Rows(0)("POC_IGSTBILL").ToString = "Y" Then
                    If Not IsDBNull(dtBody.Rows(0)("PON_IGSTAMT")) Then
                        IGST = Val(dtBody.Rows(0)("PON_IGSTAMT"))
                    End If
                Else
                    If Not IsDBNull(dtBody.Rows(0)("PON_CGSTAMT")) Then
                        CGST = Val(dtBody.Rows(0)("PON_CGSTAMT"))
                    End If
                    If Not IsDBNull(dtBody.Rows(0)("PON_SGSTAMT")) Then
                        SGST = Val(dtBody.Rows(0)("PON_SGSTAMT"))
                    End If
                End If

                ' The block is emitted only when IGST or CGST is positive, so an order with CGST 0
                ' and SGST 5 gets no GST block. The amounts have no digit grouping: IGST 1234.5
                ' with two decimals prints as "1234.50".
                If IGST > 0 OrElse CGST > 0 Then
                    GSTTaxDiv &= "<div id='divGSTtaxPrint' class='classGSTtaxPrint'><table><tr>"
                    If IGST > 0 Then
                        GSTTaxDiv &= "<td>IGST&nbsp;:&nbsp;</td><td>" & FormatNumber(IGST, getDecimalv, TriState.True, TriState.False, TriState.False) & "</td>"
                    Else
                        GSTTaxDiv &= "<td>CGST&nbsp;:&nbsp;</td><td>" & FormatNumber(CGST, getDecimalv, TriState.True, TriState.False, TriState.False) & "</td>"
                        GSTTaxDiv &= "<td>SGST&nbsp;:&nbsp;</td><td>" & FormatNumber(SGST, getDecimalv, TriState.True, TriState.False, TriState.False) & "</td>"
                    End If
                    GSTTaxDiv &= "</tr></table></div>"
                End If

            End If
            ' The placeholder is always replaced, with an empty string when GST is off or there is
            ' no amount.
            strBody = strBody.Replace("[GSTTAX]", GSTTaxDiv)

            ' The supplier is looked up by name for the current counter, and only the first
            ' returned row is read. Ampersands are padded with spaces before HtmlText, and a null
            ' address line prints a single space.
            If SupAddress = "Y" Then


                If Not IsDBNull(dtBody.Rows(0)("SUC_NAME")) Then
                    dtAddress = objSt.GetSupplier(Session("StoreCounter"), dtBody.Rows(0)("SUC_NAME"), "")
                    strBody = strBody.Replace("[CLIENTNAME]", HtmlText(dtBody.Rows(0)("SUC_NAME").ToString().Replace("&", " & ")))
                    strBody = strBody.Replace("[CLIENTADDRESS1]", If(IsDBNull(dtAddress.Rows(0)("SUC_ADD1")), " ", HtmlText(dtAddress.Rows(0)("SUC_ADD1").ToString().Replace("&", " & "))))
                    strBody = strBody.Replace("[CLIENTADDRESS2]", If(IsDBNull(dtAddress.Rows(0)("SUC_ADD2")), " ", HtmlText(dtAddress.Rows(0)("SUC_ADD2").ToString().Replace("&", " & "))))
                    strBody = strBody.Replace("[CLIENTADDRESS3]", If(IsDBNull(dtAddress.Rows(0)("SUC_ADD3")), " ", HtmlText(dtAddress.Rows(0)("SUC_ADD3").ToString().Replace("&", " & "))))
                    strBody = strBody.Replace("[CLIENTADDRESS4]", If(IsDBNull(dtAddress.Rows(0)("SUC_ADD4")), " ", HtmlText(dtAddress.Rows(0)("SUC_ADD4").ToString().Replace("&", " & "))))
                Else
                    strBody = strBody.Replace("[CLIENTNAME]", " ")
                    strBody = strBody.Replace("[CLIENTADDRESS1]", " ")
                    strBody = strBody.Replace("[CLIENTADDRESS2]", " ")
                    strBody = strBody.Replace("[CLIENTADDRESS3]", " ")
                    strBody = strBody.Replace("[CLIENTADDRESS4]", " ")
                End If
            Else

                ' Without address printing the supplier name is still shown. [displaySupAdd] is
                ' set to display:none only when the name is null.
                If Not IsDBNull(dtBody.Rows(0)("SUC_NAME")) Then
                    dtAddress = objSt.GetSupplier(Session("StoreCounter"), dtBody.Rows(0)("SUC_NAME"), "")
                    strBody = strBody.Replace("[CLIENTNAME]", HtmlText(dtBody.Rows(0)("SUC_NAME").ToString().Replace("&", " & ")))

                Else
                    strBody = strBody.Replace("[displaySupAdd]", "display:none;")
                    strBody = strBody.Replace("[CLIENTNAME]", " ")

                End If


                ' All four address placeholders are blanked in this branch, whether or not a
                ' supplier name exists.
                strBody = strBody.Replace("[CLIENTADDRESS1]", " ")
                strBody = strBody.Replace("[CLIENTADDRESS2]", " ")
                strBody = strBody.Replace("[CLIENTADDRESS3]", " ")
                strBody = strBody.Replace("[CLIENTADDRESS4]", " ")

            End If


            ' Each detail row adds one table row whose cells follow a fixed column order. That
            ' order must match the header columns in the template.
            dtDetail = objSt.GetPurchaseOrderDetailData(POrderSno, "E"c, False)
            For count = 0 To dtDetail.Rows.Count - 1

                strPurchaseOrder.AppendLine("<tr>")
                strPurchaseOrder.AppendLine("<td style='text-align:right'>" & dtDetail.Rows(count)("Sl") & "</td><td style='width:15%;text-align:left;word-break:break-all;'>" & dtDetail.Rows(count)("ITC_DESC").ToString().Replace("&", " & "))

                ' Numeric cells print empty when null and otherwise show two decimals. Grouping
                ' and leading zero follow regional settings and negatives are never put in
                ' parentheses; this pattern repeats for each numeric column below.
                strPurchaseOrder.AppendLine("</td><td style='text-align:left'>" & HtmlText(dtDetail.Rows(count)("MCC_ALIAS")) & "</td><td style='text-align:right'>" & If(IsDBNull(dtDetail.Rows(count)("ITN_QOH")), "", FormatNumber(CDbl(dtDetail.Rows(count)("ITN_QOH")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)))

                strPurchaseOrder.AppendLine("</td><td style='text-align:left'> " & HtmlText(dtDetail.Rows(count)("qtyType")) & "</td><td style='text-align:right'>" & If(IsDBNull(dtDetail.Rows(count)("pdn_qty")), "", FormatNumber(CDbl(dtDetail.Rows(count)("pdn_qty")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)))

                strPurchaseOrder.AppendLine("</td><td style='text-align:left'> " & HtmlText(dtDetail.Rows(count)("FreeType")) & "</td><td style='text-align:right'>" & If(IsDBNull(dtDetail.Rows(count)("pdn_free")), "", FormatNumber(CDbl(dtDetail.Rows(count)("pdn_free")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)) & "</td>")

                strPurchaseOrder.AppendLine("<td style='text-align:right'>" & If(IsDBNull(dtDetail.Rows(count)("pdn_rate")), "", FormatNumber(CDbl(dtDetail.Rows(count)("pdn_rate")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)) & "</td>")

                strPurchaseOrder.AppendLine("<td style='text-align:left'>" & HtmlText(dtDetail.Rows(count)("TXC_DESC")))
                strPurchaseOrder.AppendLine("</td><td style='text-align:right'>" & If(IsDBNull(dtDetail.Rows(count)("taxAmount")), "", FormatNumber(CDbl(dtDetail.Rows(count)("taxAmount")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)))
                strPurchaseOrder.AppendLine("</td><td style='text-align:right'>" & If(IsDBNull(dtDetail.Rows(count)("pdn_disper")), "", FormatNumber(CDbl(dtDetail.Rows(count)("pdn_disper")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)))
                strPurchaseOrder.AppendLine("</td><td style='text-align:right'>" & If(IsDBNull(dtDetail.Rows(count)("pdn_disamt")), "", FormatNumber(CDbl(dtDetail.Rows(count)("pdn_disamt")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)))

                strPurchaseOrder.AppendLine("</td><td style='text-align:right'>" & If(IsDBNull(dtDetail.Rows(count)("pdn_value")), "", FormatNumber(CDbl(dtDetail.Rows(count)("pdn_value")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)))

                strPurchaseOrder.AppendLine("</td><td style='text-align:right'>" & If(IsDBNull(dtDetail.Rows(count)("pdn_originalmrp")), "", FormatNumber(CDbl(dtDetail.Rows(count)("pdn_originalmrp")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)))

                strPurchaseOrder.AppendLine("</td><td style='text-align:right'>" & If(IsDBNull(dtDetail.Rows(count)("pdn_exvalue")), "", FormatNumber(CDbl(dtDetail.Rows(count)("pdn_exvalue")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)))

                ' Delivery date and the serial number cell are written exactly as the query
                ' returns them.
                strPurchaseOrder.AppendLine("</td><td style='text-align:left'>" & dtDetail.Rows(count)("t_dlydate") & "</td><td style='text-align:left'  >" & HtmlText(dtDetail.Rows(count)("UNC_ALIAS")) & "</td>")
                strPurchaseOrder.AppendLine("</tr>")
                ' The running total sums pdn_value and counts a null as zero. For example, rows of
                ' 100.50, null and 49.50 give 150.00.
                GrandTotal = CDec(GrandTotal + If(IsDBNull(dtDetail.Rows(count)("pdn_value")), 0, dtDetail.Rows(count)("pdn_value")))
            Next
            ' FormatNumber rounds to the regional-settings decimal count and returns text, which
            ' is converted back to Decimal. With two decimals, 150.456 becomes 150.46 and its text
            ' keeps the trailing digits, for example "150.00".
            GrandTotal = FormatNumber(GrandTotal)
            Dim GrandTotalWord As String = GrandTotal.ToString
            strBody = strBody.Replace("[GrandTotal]", GrandTotal)

            ' For registration type "U" the total text is split at the period into whole and
            ' fraction parts for objSt.NumberToWords. A total with no period would leave no second
            ' part and throw into the catch. Other types pass the Decimal to the page's
            ' NumberToWords.
            regtype = objSt.GetRegType()
            If regtype = "U" Then
                Dim strsplit As String()
                strsplit = GrandTotalWord.Split("."c)
                strBody = strBody.Replace("[GrandTotalWords]", objSt.NumberToWords(strsplit(0), strsplit(1), regtype))
            Else
                strBody = strBody.Replace("[GrandTotalWords]", NumberToWords(GrandTotal))
            End If

            ' The accumulated rows are inserted only after both total placeholders have been
            ' filled.
            strBody = strBody.Replace("[TBLDATA]", strPurchaseOrder.ToString())


            ' The hospital header is applied with the "P" flag, then [Store] takes the CounterName
            ' session value.
            HospitalInformationIncReport(strBody, "P")
            strBody = strBody.Replace("[Store]", CType(Session("CounterName"), String))
            strHtmlString = strBody

            Return strHtmlString
        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL; the caller then receives an empty string.
            objGen.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & "Exception: " + ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            strHtmlString = ""

        End Try
        Return strHtmlString

    End Function
End Class
