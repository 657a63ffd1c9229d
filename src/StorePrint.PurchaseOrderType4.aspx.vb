' Builds the printable HTML of one purchase order by reading an HTML template from the web
' application's PharmacyStore/html folder and replacing its bracketed placeholders with data. The
' master row drives the header: number, priority, date and supplier. The supplier row, GST
' settings and hospital decimal settings shape the address and tax block. The detail rows become
' table rows and a running total, shown in figures and words. Delivery and payment terms, the
' request reference and the store address are then filled in. Session values StoreCounter,
' CounterName and HoCode select the store data, so a live web session is required.
Imports System
Imports System.Data
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Interfaces
Imports System.IO
Imports System.Data.SqlClient
Imports System.Text
Imports Cylaza.Mediware.Repositories
Imports System.Globalization

Partial Class Store_StorePrint

    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns the finished HTML for the order whose serial is POrderSno. SupAddress "Y" shows the
    ''' supplier address block and any other value hides it. RateType is not read in the body.
    ''' Because the result is assigned only on the last step of the Try, any exception leaves the
    ''' function returning Nothing after it is logged.
    ''' </summary>
    Public Function PurchaseOrderPrint4(ByVal POrderSno As String, Optional ByVal RateType As String = "", Optional ByVal SupAddress As String = "") As String
        Dim dt As New DataTable
        Dim sbpo As New StringBuilder
        Dim dept As String = ""
        Dim objGenFunction As GenFunction = New GenFunction()
        Dim objPharmacyStoreBLL As PharmacyStoreBLL = New PharmacyStoreBLL()
        Dim dataTable1 As DataTable = New DataTable()
        Dim detailData As DataTable = New DataTable()
        Dim supDt As DataTable = New DataTable()
        Dim subTotal As Decimal = 0
        Dim cess As Decimal = 0
        Dim taxAmount As Decimal = 0
        Dim Vat As String = ""
        Dim poType4 As String
        Dim Payterms As String
        Dim ST As DataTable
        Dim hsBLL As HospitalBLL
        Dim storeparameters As StoreParameterDto
        Dim storeBLL As PharmacyStoreBLL
        Dim fil As IO.FileInfo
        Dim FilePath As String
        Dim sr As IO.StreamReader
        Dim sStoreAddress As String
        Dim dtGstParams As DataTable
        Dim strGSTdis As String
        Dim Decimalpoints As Integer
        Dim fiIGst As Double
        Dim fiCGst As Double
        Dim fiSGst As Double
        Dim bGSTAplicable As Boolean
        Dim dtHos As DataTable
        Dim Clientaddress As String
        Dim iLoop As Integer
        Dim sAddress As String
        Dim aryTokens() As String
        Dim RegistrationType As String
        Dim aryVatwrdtokens() As String
        Try
            ' The template is read fully and HTML-decoded before any replacement, so
            ' entity-encoded placeholders in the file become plain bracketed tokens that Replace
            ' can match.
            poType4 = ""
            '-----------------hospitalheading------------
            FilePath = Server.MapPath("~") + "/PharmacyStore/html/"
            ''The FileInfo class exposes information about and provides access to the file itself.
            fil = New IO.FileInfo(FilePath & "POPrintType4.html")
            ''StreamReader class implements a TextReader that reads characters from a byte stream in a particular encoding.
            sr = fil.OpenText()
            ''read the file from beginning to end by using this method 
            poType4 = Server.HtmlDecode(sr.ReadToEnd())
            '3.Close stream
            sr.Close()

            ' Every later header lookup reads Rows(0), so at least one master row is required. An
            ' empty result throws, which is handled by the Catch.
            dt = objPharmacyStoreBLL.GetPurchaseOrderMasterData(POrderSno.Trim)

            poType4 = poType4.Replace("[POID]", dt.Rows(0)("po_no"))
            ' Maps the stored priority code to a word. A code outside SM, MJ, SP, HI and NL leaves
            ' the [Pryo] token in the output unchanged, while a null priority blanks it.
            If Not IsDBNull(dt.Rows(0)("POC_PRIORTYPE")) Then
                If dt.Rows(0)("POC_PRIORTYPE") = "SM" Then
                    poType4 = poType4.Replace("[Pryo]", "Small")
                ElseIf dt.Rows(0)("POC_PRIORTYPE") = "MJ" Then
                    poType4 = poType4.Replace("[Pryo]", "Major")
                ElseIf dt.Rows(0)("POC_PRIORTYPE") = "SP" Then
                    poType4 = poType4.Replace("[Pryo]", "Special")
                ElseIf dt.Rows(0)("POC_PRIORTYPE") = "HI" Then
                    poType4 = poType4.Replace("[Pryo]", "High")
                ElseIf dt.Rows(0)("POC_PRIORTYPE") = "NL" Then
                    poType4 = poType4.Replace("[Pryo]", "Nil")
                End If
            Else
                poType4 = poType4.Replace("[Pryo]", "")
            End If

            If Not IsDBNull(dt.Rows(0)("pod_date")) Then

                ' Formatted with the invariant culture as two-digit day, two-digit month and
                ' four-digit year, so the separator stays "/" whatever the server locale is.
                poType4 = poType4.Replace("[DATE]", CType(dt.Rows(0)("pod_date"), DateTime).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                cess = CType(dt.Rows(0)("PON_CESS"), Decimal)
                taxAmount = CType(dt.Rows(0)("pon_taxamt"), Decimal)
            Else
                poType4 = poType4.Replace("[DATE]", " ")
            End If


            If Not IsDBNull(dt.Rows(0)("SUC_NAME")) Then

                ' Looks up the supplier by the session store counter and the supplier name. The
                ' address fields below all read its first row.
                supDt = objPharmacyStoreBLL.GetSupplier(Session("StoreCounter"), dt.Rows(0)("SUC_NAME"), "")
                ' Spaces are put around "&" before encoding, so the name prints as " &amp; " with
                ' gaps on both sides.
                poType4 = poType4.Replace("[CLIENTNAME]", HtmlText(dt.Rows(0)("SUC_NAME").ToString.Replace("&", " & ")))
                ' Each present address field is followed by a clearing div, so it prints on its
                ' own line. Null fields are skipped entirely, with no empty line.
                Clientaddress = ""
                If Not IsDBNull(supDt.Rows(0)("SUC_ADD1")) Then
                    Clientaddress = HtmlText(supDt.Rows(0)("SUC_ADD1")) & "<div class='clear'></div>"
                End If
                If Not IsDBNull(supDt.Rows(0)("SUC_ADD2")) Then
                    If Clientaddress.Trim.Length > 0 Then
                        Clientaddress = Clientaddress & " " & HtmlText(supDt.Rows(0)("SUC_ADD2")) & "<div class='clear'></div>"
                    Else
                        Clientaddress = HtmlText(supDt.Rows(0)("SUC_ADD2")) & "<div class='clear'></div>"
                    End If
                End If
                If Not IsDBNull(supDt.Rows(0)("SUC_ADD3")) Then
                    If Clientaddress.Trim.Length > 0 Then
                        Clientaddress = Clientaddress & " " & HtmlText(supDt.Rows(0)("SUC_ADD3")) & "<div class='clear'></div>"
                    Else
                        Clientaddress = HtmlText(supDt.Rows(0)("SUC_ADD3")) & "<div class='clear'></div>"
                    End If
                End If
                If Not IsDBNull(supDt.Rows(0)("SUC_ADD4")) Then
                    If Clientaddress.Trim.Length > 0 Then
                        Clientaddress = Clientaddress & " " & HtmlText(supDt.Rows(0)("SUC_ADD4")) & "<div class='clear'></div>"
                    Else
                        Clientaddress = HtmlText(supDt.Rows(0)("SUC_ADD4")) & "<div class='clear'></div>"
                    End If
                End If
                If Not IsDBNull(supDt.Rows(0)("SUC_FAX")) Then
                    If Clientaddress.Trim.Length > 0 Then
                        Clientaddress = Clientaddress & "Fax : " & HtmlText(supDt.Rows(0)("SUC_FAX")) & "<div class='clear'></div>"
                    Else
                        Clientaddress = "Fax : " & HtmlText(supDt.Rows(0)("SUC_FAX")) & "<div class='clear'></div>"
                    End If
                End If
                If Not IsDBNull(supDt.Rows(0)("SUC_PERSON")) Then
                    If Clientaddress.Trim.Length > 0 Then
                        Clientaddress = Clientaddress & "Sales Person :" & HtmlText(supDt.Rows(0)("SUC_PERSON")) & "<div class='clear'></div>"
                    Else
                        Clientaddress = "Sales Person : " & HtmlText(supDt.Rows(0)("SUC_PERSON")) & "<div class='clear'></div>"
                    End If
                End If
                If Not IsDBNull(supDt.Rows(0)("SUC_EMAIL")) Then
                    If Clientaddress.Trim.Length > 0 Then
                        Clientaddress = Clientaddress & " Email : " & HtmlText(supDt.Rows(0)("SUC_EMAIL")) & "<div class='clear'></div>"
                    Else
                        Clientaddress = "Email : " & HtmlText(supDt.Rows(0)("SUC_EMAIL")) & "<div class='clear'></div>"
                    End If
                End If
                If Not IsDBNull(supDt.Rows(0)("SUC_PHONE")) Then
                    If Clientaddress.Trim.Length > 0 Then
                        Clientaddress = Clientaddress & "Phone : " & HtmlText(supDt.Rows(0)("SUC_PHONE")) & "<div class='clear'></div>"
                    Else
                        Clientaddress = "Phone: " & HtmlText(supDt.Rows(0)("SUC_PHONE")) & "<div class='clear'></div>"
                    End If
                End If

                ' Two decimal places are used for the GST figures unless the hospital inventory
                ' settings give a positive HON_DECIMAL. A null, zero or negative setting keeps the
                ' value 2.
                Decimalpoints = 2
                bGSTAplicable = False
                strGSTdis = ""
                ' GST is shown only when the store's MHC_GST flag, after trimming, is exactly "Y".
                ' A null or any other value turns the whole tax block off.
                dtGstParams = New PharmacyStoreBLL().GetGRNbasedParameters(Trim(System.Web.HttpContext.Current.Session.Item("StoreCounter")))
                If Not IsDBNull(dtGstParams.Rows(0)("MHC_GST")) Then
                    If Trim(dtGstParams.Rows(0)("MHC_GST")) = "Y" Then
                        bGSTAplicable = True
                    End If
                End If

                dtHos = New PharmacyStoreBLL().GetInventorySettingsForHospital()

                If Not IsDBNull(dtHos.Rows(0)("HON_DECIMAL")) Then
                    If Val(dtHos.Rows(0)("HON_DECIMAL")) > 0 Then
                        Decimalpoints = Val(dtHos.Rows(0)("HON_DECIMAL"))
                    End If
                End If

                ' When the order is billed as IGST, only the IGST amount is read. Otherwise CGST
                ' and SGST are read. The unused kind stays 0, and that 0 decides which table cells
                ' are written below.
                fiIGst = 0
                fiCGst = 0
                fiSGst = 0
                If bGSTAplicable Then
                    If Not IsDBNull(dt.Rows(0)("POC_IGSTBILL")) AndAlso dt.Rows(0)("POC_IGSTBILL").ToString = "Y" Then
                        If Not IsDBNull(dt.Rows(0)("PON_IGSTAMT")) Then
                            fiIGst = Val(dt.Rows(0)("PON_IGSTAMT"))
                        End If
                    Else
                        If Not IsDBNull(dt.Rows(0)("PON_CGSTAMT")) Then
                            fiCGst = Val(dt.Rows(0)("PON_CGSTAMT"))
                        End If
                        If Not IsDBNull(dt.Rows(0)("PON_SGSTAMT")) Then
                            fiSGst = Val(dt.Rows(0)("PON_SGSTAMT"))
                        End If
                    End If
                    ' The tax table appears only when IGST or CGST is positive, so an order whose
                    ' only positive figure is SGST gets no block. The arguments keep a leading
                    ' zero and turn off grouping. For example, with HON_DECIMAL 3, an IGST of
                    ' 1234.5 prints as "1234.500".
                    If fiIGst > 0 OrElse fiCGst > 0 Then
                        strGSTdis = strGSTdis + "<div id='divGSTtaxPrint' class='classGSTtaxPrint'><table><tr>"
                        If fiIGst > 0 Then
                            strGSTdis = strGSTdis + "<td>IGST&nbsp;:&nbsp;</td><td>" + (FormatNumber(fiIGst, Decimalpoints, TriState.True, TriState.False, TriState.False)) + "</td>"
                        Else
                            strGSTdis = strGSTdis + "<td>CGST&nbsp;:&nbsp;</td><td>" + (FormatNumber(fiCGst, Decimalpoints, TriState.True, TriState.False, TriState.False)) + "</td>"
                            strGSTdis = strGSTdis + "<td>SGST&nbsp;:&nbsp;</td><td>" + (FormatNumber(fiSGst, Decimalpoints, TriState.True, TriState.False, TriState.False)) + "</td>"
                        End If
                        strGSTdis = strGSTdis + "</tr></table></div>"
                    End If
                End If

                poType4 = poType4.Replace("[GSTTAX]", strGSTdis)
                ' With SupAddress other than "Y", the address is blanked and [display] becomes
                ' "display:none;", which hides whatever template element carries that style token.
                If SupAddress = "Y" Then
                    poType4 = poType4.Replace("[CLIENTADDRESS]", Clientaddress)
                Else
                    poType4 = poType4.Replace("[CLIENTADDRESS]", " ")
                    poType4 = poType4.Replace("[display]", "display:none;")
                End If
            Else
                ' Without a supplier name, the name and address are blanked and the GST and
                ' decimal lookups above are skipped.
                poType4 = poType4.Replace("[CLIENTNAME]", " ")
                poType4 = poType4.Replace("[CLIENTADDRESS]", " ")
            End If
            detailData = objPharmacyStoreBLL.GetPurchaseOrderDetailData(POrderSno, "E"c, False)
            For iLoop = 0 To detailData.Rows.Count - 1

                sbpo.AppendLine("<tr>")
                ' Ampersands in the item description get spaces around them before encoding,
                ' matching the supplier-name treatment. A null specification leaves a single space
                ' instead of the bracketed text.
                sbpo.AppendLine("<td style='text-align:right;vertical-align: top;'>" & detailData.Rows(iLoop)("Sl") & "</td><td style='text-align:left'><span style='width:100%; line-height: 15px;'>" & HtmlText(detailData.Rows(iLoop)("ITC_DESC").ToString.Replace("&", " & ")))
                sbpo.AppendLine("<div class='clear'></div>" & If(IsDBNull(detailData.Rows(iLoop)("PDN_SPECIFICATION")), " ", "(" & HtmlText(detailData.Rows(iLoop)("PDN_SPECIFICATION")) & ")") & "</span>")
                sbpo.AppendLine("</td><td style='text-align:left'>" & HtmlText(detailData.Rows(iLoop)("MCC_ALIAS")) & "</td>")
                '3.row property is pdn_qty
                sbpo.AppendLine("<td style='text-align:right'>" & If(IsDBNull(detailData.Rows(iLoop)("pdn_qty")), "", FormatNumber(CDbl(detailData.Rows(iLoop)("pdn_qty")), 2, , , False)))
                sbpo.AppendLine("</td><td style='text-align:left'> " & HtmlText(detailData.Rows(iLoop)("FreeType")) & "</td><td style='text-align:right'>" & If(IsDBNull(detailData.Rows(iLoop)("pdn_free")), "", FormatNumber(CDbl(detailData.Rows(iLoop)("pdn_free")), 2, , , False)) & "</td>")
                sbpo.AppendLine("<td style='text-align:right'>" & If(IsDBNull(detailData.Rows(iLoop)("pdn_rate")), "", FormatNumber(CDbl(detailData.Rows(iLoop)("pdn_rate")), 2, , , False)) & "</td>")
                sbpo.AppendLine("<td style='text-align:right'>" & If(IsDBNull(detailData.Rows(iLoop)("pdn_disper")), "", FormatNumber(CDbl(detailData.Rows(iLoop)("pdn_disper")), 2, , , False)))
                sbpo.AppendLine("</td><td style='text-align:right'>" & If(IsDBNull(detailData.Rows(iLoop)("pdn_disamt")), "", FormatNumber(CDbl(detailData.Rows(iLoop)("pdn_disamt")), 2, , , False)))
                sbpo.AppendLine("</td><td style='text-align:right'>" & If(IsDBNull(detailData.Rows(iLoop)("pdn_value")), "", FormatNumber(CDbl(detailData.Rows(iLoop)("pdn_value")), 2, , , False)))
                sbpo.AppendLine("</td>")

                sbpo.AppendLine("</tr>")
                ' Null line values count as 0, so the total is the sum of the non-null pdn_value
                ' fields only.
                subTotal = subTotal + If(IsDBNull(detailData.Rows(iLoop)("pdn_value")), 0, detailData.Rows(iLoop)("pdn_value"))
            Next

            ' The total is passed through FormatNumber and converted back to Decimal before it is
            ' used in the figure and word placeholders.
            subTotal = FormatNumber(subTotal)
            Dim hs As New HospitalBLL()
            Dim Hostdt1 As DataTable = hs.getcurrency("")
            ' When a currency row exists, its notation prefixes the figure total and its name
            ' prefixes the total in words, each followed by two spaces. A null notation or name
            ' becomes a single space. Without a currency row, bare numbers are used.
            If Hostdt1.Rows.Count > 0 Then
                poType4 = poType4.Replace("[GrandTotal]", If(IsDBNull(Hostdt1.Rows(0)("CURRENCYNOTATION")), " ", Hostdt1.Rows(0)("CURRENCYNOTATION")) & "  " & subTotal)
                poType4 = poType4.Replace("[GrandTotals]", subTotal)
                Dim objPharmacyStore As PharmacyStoreBLL = New PharmacyStoreBLL()
                RegistrationType = objPharmacyStore.GetRegType()
                ' For registration type "U", the total's text is split at the decimal point and
                ' the whole and fractional parts are passed separately. For example, 1234.50 gives
                ' "1234" and "50". Other types pass the whole total to the page's own
                ' NumberToWords.
                If RegistrationType = "U" Then
                    aryVatwrdtokens = subTotal.ToString().Split(".")
                    poType4 = poType4.Replace("[GrandTotalWords]", If(IsDBNull(Hostdt1.Rows(0)("CURRANCY")), " ", Hostdt1.Rows(0)("CURRANCY")) & "  " & (New PharmacyStoreBLL().NumberToWords(aryVatwrdtokens(0), aryVatwrdtokens(1), RegistrationType)))
                Else
                    poType4 = poType4.Replace("[GrandTotalWords]", If(IsDBNull(Hostdt1.Rows(0)("CURRANCY")), " ", Hostdt1.Rows(0)("CURRANCY")) & "  " & NumberToWords(subTotal))
                End If
            Else
                poType4 = poType4.Replace("[GrandTotal]", subTotal)
                poType4 = poType4.Replace("[GrandTotals]", subTotal)
                Dim objPharmacyStore As PharmacyStoreBLL = New PharmacyStoreBLL()
                RegistrationType = objPharmacyStore.GetRegType()
                If RegistrationType = "U" Then
                    aryVatwrdtokens = subTotal.ToString().Split(".")
                    poType4 = poType4.Replace("[GrandTotalWords]", (New PharmacyStoreBLL().NumberToWords(aryVatwrdtokens(0), aryVatwrdtokens(1), RegistrationType)))
                Else
                    poType4 = poType4.Replace("[GrandTotalWords]", NumberToWords(subTotal))
                End If
            End If
            poType4 = poType4.Replace("[deliverydate]", If(IsDBNull(dt.Rows(0)("poc_delivery")), " ", HtmlText(dt.Rows(0)("poc_delivery"))))
            ' The bold "Delivery Location" label is written only when a dispatch location exists,
            ' so a null location leaves no stray label.
            poType4 = poType4.Replace("[deliverylocation]", If(IsDBNull(dt.Rows(0)("poc_dispatch")), " ", "<b>Delivery Location : </b>" & HtmlText(dt.Rows(0)("poc_dispatch"))))
            poType4 = poType4.Replace("[paymentterms]", If(IsDBNull(dt.Rows(0)("poc_payment")), " ", HtmlText(dt.Rows(0)("poc_payment"))))
            Dim PRNo As String = ""
            ' The reference number comes from the first detail row only and is left-padded with
            ' zeros to six characters. For example, "42" becomes "000042", while longer values are
            ' kept as they are. With no detail rows, it stays empty.
            If detailData.Rows.Count > 0 Then
                If Not IsDBNull(detailData.Rows(0)("IN_NO")) Then
                    PRNo = detailData.Rows(0)("IN_NO").ToString.Trim

                    PRNo = PRNo.ToString.PadLeft(6, "0"c)
                Else
                    PRNo = ""
                End If
            End If
            poType4 = poType4.Replace("[refno]", PRNo)

            ' The rows gathered in the loop go into [TBLDATA] in one replacement, so the template
            ' supplies the table's opening tag and column headers.
            poType4 = poType4.Replace("[TBLDATA]", sbpo.ToString)

            ' This runs after the order placeholders are replaced and before the store
            ' placeholders, passing the current template text with the argument "P".
            HospitalInformationForpotype4(poType4, "P")

            poType4 = poType4.Replace("[Store]", Session("CounterName"))

            storeBLL = New PharmacyStoreBLL()
            storeparameters = storeBLL.LoadCommonParameters(Session("StoreCounter"), Session("HoCode"))
            sStoreAddress = ""
            With storeparameters
                poType4 = poType4.Replace("[storename]", "&nbsp;&nbsp;&nbsp;" & HtmlText(.PSN_ADDRESS1))


                ''display in sections. if section values are null or empty, it will not show 
                If .PSN_ADDRESS2 <> "" Then
                    sStoreAddress = "&nbsp;&nbsp;&nbsp;" & HtmlText(.PSN_ADDRESS2) & "<div class='clear'></div>"
                End If
                If .PSN_ADDRESS3 <> "" Then
                    If sStoreAddress.Trim.Length > 0 Then
                        sStoreAddress = sStoreAddress & "&nbsp;&nbsp;&nbsp;" & HtmlText(.PSN_ADDRESS3) & "<div class='clear'></div>"
                    Else
                        sStoreAddress = "&nbsp;&nbsp;&nbsp;" & HtmlText(.PSN_ADDRESS3) & "<div class='clear'></div>"
                    End If
                End If
                If .PSN_ADDRESS4 <> "" Then
                    If sStoreAddress.Trim.Length > 0 Then
                        sStoreAddress = sStoreAddress & "&nbsp;&nbsp;&nbsp;" & HtmlText(.PSN_ADDRESS4) & "<div class='clear'></div>"
                    Else
                        sStoreAddress = "&nbsp;&nbsp;&nbsp;" & HtmlText(.PSN_ADDRESS4) & "<div class='clear'></div>"
                    End If
                End If
            End With
            poType4 = poType4.Replace("[storeaddress]", sStoreAddress)
            PurchaseOrderPrint4 = poType4
        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL, and passes the exception itself for the log to use.
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Function


End Class
