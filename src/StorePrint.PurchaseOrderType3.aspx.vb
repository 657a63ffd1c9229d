' Builds the printable HTML for one purchase order by reading the POPrintType3.html template and
' replacing its bracketed placeholders with values from the order's master row, its supplier, its
' detail lines, GST settings and hospital settings. Header fields come from row 0 of the master
' table; the supplier is then looked up by the master's supplier name. Detail rows become table
' rows collected in a StringBuilder, and their values are summed into a grand total that is also
' written in words. The session values StoreCounter, CounterName and HoCode must be set. Any
' exception is logged and the function returns Nothing.
#Region "Imports "
Imports System.Text
Imports Cylaza.Mediware.CAS.Domain
Imports System.IO
Imports System.Data.SqlClient
Imports System.Globalization
Imports Cylaza.Mediware.PdfGenerator
Imports Cylaza.Mediware.CAS.Core
#End Region

Partial Class Store_StorePrint
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' POrderSno is trimmed for the master lookup but passed as given to the detail lookup; the
    ''' result is the template text with every handled placeholder replaced.
    ''' </summary>
    Public Function PurchaseOrderPrint3(ByVal POrderSno As String, Optional ByVal RateType As String = "", Optional ByVal SupAddress As String = "", Optional ByVal sendEmail As String = "N", Optional ByVal suppEmail As String = "") As String
        Dim dtMaster, dtDetailed As New DataTable()
        Dim dtSuplier As New DataTable()
        Dim dtOrderData As New DataTable()
        Dim str As StringBuilder = New StringBuilder()
        Dim attachment_name As String = ""
        Dim GF As New GenFunction
        Dim PharmStoreTrans As New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL
        ' Sum of pdn_value over all detail rows, with null values counted as zero.
        Dim grandtotal As Decimal = 0.0
        Dim totcessvalue As Decimal = 0.0
        Dim tax As Decimal = 0.0
        Dim lFname As String = ""
        Dim uni_cls = "Y"
        Dim objPdf As New Cylaza.Mediware.PdfGenerator.PDFGenerator

        Dim strBody As String
        Dim m_VirtualPath As String
        Dim m_VPFileInfo As System.IO.FileInfo
        Dim m_VPFileReader As System.IO.StreamReader

        Dim GSTTax As String
        Try
            strBody = ""
            Dim PONO As String = ""
            ' The template lives under the site root in PharmacyStore/html, and its text is
            ' HTML-decoded before any placeholder is replaced.
            m_VirtualPath = Server.MapPath("~") + "/PharmacyStore/html/"
            m_VPFileInfo = New System.IO.FileInfo(m_VirtualPath & "POPrintType3.html")
            m_VPFileReader = m_VPFileInfo.OpenText()
            strBody = Server.HtmlDecode(m_VPFileReader.ReadToEnd())
            m_VPFileReader.Close()
            ' Every later master read uses row 0, so an order with no master row raises an
            ' exception here that the Catch block handles.
            dtMaster = PharmStoreTrans.GetPurchaseOrderMasterData(POrderSno.Trim)
            strBody = strBody.Replace("[POID]", dtMaster.Rows(0)("po_no"))
            If Not (IsDBNull(dtMaster.Rows(0)("pod_date"))) Then
                ' The date is printed day first with two-digit fields, whatever the server
                ' culture; cess and tax amounts are read only when the date is present.
                strBody = strBody.Replace("[DATE]", CDate(dtMaster.Rows(0)("pod_date")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                totcessvalue = dtMaster.Rows(0)("PON_CESS")
                tax = dtMaster.Rows(0)("pon_taxamt")
            Else
                strBody = strBody.Replace("[DATE]", " ")
            End If
            If Not (IsDBNull(dtMaster.Rows(0)("POC_BUDGET"))) Then
                strBody = strBody.Replace("[REF]", HtmlText(dtMaster.Rows(0)("POC_BUDGET")))
            Else
                strBody = strBody.Replace("[REF]", "")
            End If

            'GST
            Dim decLimit As Integer = 2
            Dim dtGstParams As DataTable
            Dim boolGST As Boolean = False
            GSTTax = ""
            ' GST printing depends on the store counter's parameters, and only an MHC_GST value of
            ' exactly "Y" after trimming turns it on.
            dtGstParams = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetGRNbasedParameters(Trim(HttpContext.Current.Session("StoreCounter")))
            If Not IsDBNull(dtGstParams.Rows(0)("MHC_GST")) Then
                If Trim(dtGstParams.Rows(0)("MHC_GST")) = "Y" Then boolGST = True
            End If

            'Settings Decimal limit
            Dim hoSettingsValue As DataTable
            Dim dblSgst As Double
            Dim dblCgst As Double
            Dim dblIgst As Double
            hoSettingsValue = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetInventorySettingsForHospital()
            ' Decimal places for GST amounts start at 2 and are overridden only by a positive
            ' HON_DECIMAL; Val gives 0 for non-numeric text, so 2 is kept in that case.
            If Not IsDBNull(hoSettingsValue.Rows(0)("HON_DECIMAL")) Then
                If Val(hoSettingsValue.Rows(0)("HON_DECIMAL")) > 0 Then
                    decLimit = Val(hoSettingsValue.Rows(0)("HON_DECIMAL"))
                End If
            End If
            dblIgst = 0.0
            dblCgst = 0.0
            dblSgst = 0.0
            If boolGST = True Then
                'For Central Store GST
                If Not IsDBNull(dtMaster.Rows(0)("POC_IGSTBILL")) AndAlso dtMaster.Rows(0)("POC_IGSTBILL").ToString() = "Y" Then
                    If Not IsDBNull(dtMaster.Rows(0)("PON_IGSTAMT")) Then
                        dblIgst = Val(dtMaster.Rows(0)("PON_IGSTAMT"))
                    End If
                Else
                    If Not IsDBNull(dtMaster.Rows(0)("PON_CGSTAMT")) Then
                        dblCgst = Val(dtMaster.Rows(0)("PON_CGSTAMT"))
                    End If
                    If Not IsDBNull(dtMaster.Rows(0)("PON_SGSTAMT")) Then
                        dblSgst = Val(dtMaster.Rows(0)("PON_SGSTAMT"))
                    End If
                End If
                ' The block is shown only if IGST or CGST is positive, so CGST 0 with SGST 12.5
                ' leaves [GSTTAX] empty.
                If dblIgst > 0 OrElse dblCgst > 0 Then
                    GSTTax = GSTTax & "<div id='divGSTtaxPrint' class='classGSTtaxPrint'><table><tr>"
                    If dblIgst > 0 Then
                        ' Uses decLimit digits, a leading zero, no parentheses and no digit
                        ' grouping: 1234.5 with 2 places gives "1234.50".
                        GSTTax = GSTTax & "<td>IGST&nbsp;:&nbsp;</td><td>" & FormatNumber(dblIgst, decLimit, TriState.True, TriState.False, TriState.False) & "</td>"
                    Else
                        GSTTax = GSTTax & "<td>CGST&nbsp;:&nbsp;</td><td>" & FormatNumber(dblCgst, decLimit, TriState.True, TriState.False, TriState.False) & "</td>"
                        GSTTax = GSTTax & "<td>SGST&nbsp;:&nbsp;</td><td>" & FormatNumber(dblSgst, decLimit, TriState.True, TriState.False, TriState.False) & "</td>"
                    End If
                    GSTTax = GSTTax & "</tr></table></div>"
                End If
            End If
            ' The placeholder is replaced even when GST is off or zero, so it never stays in the
            ' output.
            strBody = strBody.Replace("[GSTTAX]", GSTTax)
            If Not (IsDBNull(dtMaster.Rows(0)("SUC_NAME"))) Then
                ' Supplier details come from row 0 of a lookup by store counter and supplier name;
                ' each null field becomes a single space.
                dtSuplier = PharmStoreTrans.GetSupplier(Session("StoreCounter"), dtMaster.Rows(0)("SUC_NAME"), "")
                ' Each ampersand gets a space on both sides, so "A&B" prints as "A & B".
                strBody = strBody.Replace("[CLIENTNAME]", HtmlText(dtMaster.Rows(0)("SUC_NAME").ToString.Replace("&", " & ")))
                strBody = strBody.Replace("[CLIENTADDRESS1]", If(IsDBNull(dtSuplier.Rows(0)("SUC_ADD1")), " ", HtmlText(dtSuplier.Rows(0)("SUC_ADD1").ToString.Replace("&", " & "))))
                strBody = strBody.Replace("[CLIENTADDRESS2]", If(IsDBNull(dtSuplier.Rows(0)("SUC_ADD2")), " ", HtmlText(dtSuplier.Rows(0)("SUC_ADD2").ToString.Replace("&", " & "))))
                strBody = strBody.Replace("[CLIENTADDRESS3]", If(IsDBNull(dtSuplier.Rows(0)("SUC_ADD3")), " ", HtmlText(dtSuplier.Rows(0)("SUC_ADD3").ToString.Replace("&", " & "))))
                strBody = strBody.Replace("[CLIENTADDRESS4]", If(IsDBNull(dtSuplier.Rows(0)("SUC_ADD4")), " ", HtmlText(dtSuplier.Rows(0)("SUC_ADD4").ToString.Replace("&", " & "))))
                strBody = strBody.Replace("[emailid]", If(IsDBNull(dtSuplier.Rows(0)("SUC_EMAIL")), " ", HtmlText(dtSuplier.Rows(0)("SUC_EMAIL").ToString.ToLower())))
                strBody = strBody.Replace("[Telephone]", If(IsDBNull(dtSuplier.Rows(0)("SUC_MOBILE")), " ", HtmlText(dtSuplier.Rows(0)("SUC_MOBILE"))))
                strBody = strBody.Replace("[Fax]", If(IsDBNull(dtSuplier.Rows(0)("SUC_FAX")), " ", HtmlText(dtSuplier.Rows(0)("SUC_FAX"))))

                strBody = strBody.Replace("[ContactPerson]", If(IsDBNull(dtSuplier.Rows(0)("SUC_PERSON")), " ", HtmlText(dtSuplier.Rows(0)("SUC_PERSON"))))
            Else
                ' Without a supplier name, all nine supplier placeholders are blanked so none
                ' remain in the printed page.
                strBody = strBody.Replace("[CLIENTNAME]", " ")
                strBody = strBody.Replace("[CLIENTADDRESS1]", " ")
                strBody = strBody.Replace("[CLIENTADDRESS2]", " ")
                strBody = strBody.Replace("[CLIENTADDRESS3]", " ")
                strBody = strBody.Replace("[CLIENTADDRESS4]", " ")
                strBody = strBody.Replace("[emailid]", " ")
                strBody = strBody.Replace("[Telephone]", " ")
                strBody = strBody.Replace("[Fax]", " ")
                strBody = strBody.Replace("[ContactPerson]", " ")
            End If
            dtDetailed = PharmStoreTrans.GetPurchaseOrderDetailData(POrderSno, "E"c, False)

            ' Each detail row becomes one table row of ten cells, in the column order the
            ' template's table header expects.
            For i = 0 To dtDetailed.Rows.Count - 1
                str.AppendLine("<tr>")
                str.AppendLine("<td style='text-align:right' >" & dtDetailed.Rows(i)("Sl") & "</td>")
                str.AppendLine("<td style='text-align:left;width:25%;'>" & HtmlText(dtDetailed.Rows(i)("ITC_DESC").ToString.Replace("&", " & ")))
                ' When present, the specification is added in parentheses inside the description
                ' cell, and this line closes that cell.
                str.AppendLine(If(IsDBNull(dtDetailed.Rows(i)("PDN_SPECIFICATION")), " ", "(" & HtmlText(dtDetailed.Rows(i)("PDN_SPECIFICATION")) & ")") & "</td>")
                str.AppendLine("<td style='text-align:left'>" & HtmlText(dtDetailed.Rows(i)("ITC_ALIAS")) & "</td>")
                str.AppendLine("<td style='text-align:left'>" & HtmlText(dtDetailed.Rows(i)("UNC_ALIAS")) & "</td>")
                ' Quantities, free quantities, rates and values show two decimals without digit
                ' grouping, and a null gives an empty cell.
                str.AppendLine("<td style='text-align:right'>" & If(IsDBNull(dtDetailed.Rows(i)("pdn_qty")), "", FormatNumber(CDbl(dtDetailed.Rows(i)("pdn_qty")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)) & "</td>")
                str.AppendLine("<td>" & dtDetailed.Rows(i)("qtyType") & "</td>")
                str.AppendLine("<td style='text-align:right'>" & If(IsDBNull(dtDetailed.Rows(i)("pdn_free")), "", FormatNumber(CDbl(dtDetailed.Rows(i)("pdn_free")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)) & "</td>")
                str.AppendLine("<td>" & dtDetailed.Rows(i)("FreeType") & "</td>")
                str.AppendLine("<td style='text-align:right'>" & If(IsDBNull(dtDetailed.Rows(i)("pdn_rate")), "", FormatNumber(CDbl(dtDetailed.Rows(i)("pdn_rate")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)) & "</td>")
                str.AppendLine("<td style='text-align:right'>" & If(IsDBNull(dtDetailed.Rows(i)("pdn_value")), "", FormatNumber(CDbl(dtDetailed.Rows(i)("pdn_value")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)) & "</td>")

                str.AppendLine("</tr>")
                grandtotal = grandtotal + If(IsDBNull(dtDetailed.Rows(i)("pdn_value")), 0, dtDetailed.Rows(i)("pdn_value"))

            Next
            grandtotal = FormatNumber(grandtotal)

            ' The grand total goes into the page after the loop, so it covers every detail row.
            strBody = strBody.Replace("[GrandTotal]", grandtotal)
            Dim word As String
            Dim RegType As String
            RegType = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetRegType()
            ' For registration type "U", the total is split at the decimal point and the whole and
            ' fractional parts are passed separately: 1500.25 gives "1500" and "25". Other types
            ' use the page's own NumberToWords on the whole value.
            If RegType = "U" Then
                Dim cn As String = grandtotal.ToString()
                Dim parts() As String = cn.Split(New Char() {"."c})
                word = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().NumberToWords(parts(0), parts(1), RegType)
                strBody = strBody.Replace("[GrandTotalWords]", word)
            Else
                strBody = strBody.Replace("[GrandTotalWords]", NumberToWords(grandtotal))
            End If
            strBody = strBody.Replace("[delivery]", If(IsDBNull(dtMaster.Rows(0)("POC_DELIVERY")), " ", HtmlText(dtMaster.Rows(0)("POC_DELIVERY"))))
            strBody = strBody.Replace("[paymenterms]", If(IsDBNull(dtMaster.Rows(0)("POC_PAYMENT")), " ", HtmlText(dtMaster.Rows(0)("POC_PAYMENT"))))
            strBody = strBody.Replace("[remarks]", If(IsDBNull(dtMaster.Rows(0)("POC_REMARK")), " ", HtmlText(dtMaster.Rows(0)("POC_REMARK"))))
            ' The origin placeholder is always cleared.
            strBody = strBody.Replace("[origin]", "")
            Dim isCentralStore As Boolean = False
            ' The central-store flag stays False when no hospital settings are returned.
            Dim HOSystemSettings As HospitalSettingsDto = New SettingsBLL().GetHospitalSettings()
            If Not IsNothing(HOSystemSettings) Then
                isCentralStore = HOSystemSettings.CentralStore
            End If
            Dim objMultiHospitalBLL As MultiHospitalBLL
            Dim ctrCriteria As Criteria
            objMultiHospitalBLL = New MultiHospitalBLL
            ctrCriteria = New Criteria

            ' With isCentralStore set, the delivery location is the hospital name looked up by
            ' POC_MHCODE; otherwise the poc_dispatch text is printed as is. In both cases a null
            ' poc_dispatch leaves the location blank.
            If isCentralStore Then

                If Not IsDBNull(dtMaster.Rows(0)("poc_dispatch")) Then

                    ' For a central store, the location is the MultiHospitalName of the first
                    ' hospital whose MH_Code matches POC_MHCODE; this runs only when poc_dispatch
                    ' is not null.
                    ctrCriteria.Add("MH_Code", "=", dtMaster.Rows(0)("POC_MHCODE").ToString(), "")
                    Dim ctrDT As DataTable = objMultiHospitalBLL.RetrieveAsDt(ctrCriteria)
                    strBody = strBody.Replace("[DeliveryLocation]", ctrDT.Rows(0)("MultiHospitalName"))
                Else
                    strBody = strBody.Replace("[DeliveryLocation]", "")
                End If
            Else
                If Not IsDBNull(dtMaster.Rows(0)("poc_dispatch")) Then
                    strBody = strBody.Replace("[DeliveryLocation]", HtmlText(dtMaster.Rows(0)("poc_dispatch")))
                Else
                    strBody = strBody.Replace("[DeliveryLocation]", "")
                End If
            End If

            ' The detail rows are inserted only after all header placeholders have been filled.
            strBody = strBody.Replace("[TBLDATA]", str.ToString())

            ' Hospital header information for report type "P" is applied to the page text after
            ' the table is in place.
            HospitalInformationIncReport(strBody, "P")

            strBody = strBody.Replace("[Store]", Session("CounterName"))

            ' The criteria object is reused, so its MH_Code condition from the delivery lookup is
            ' cleared before filtering by the session's HoCode.
            ctrCriteria.Clear()
            ctrCriteria.Add("MH_Code", "=", Session("HoCode").ToString, "")
            Dim dts As DataTable = objMultiHospitalBLL.RetrieveAsDt(ctrCriteria)
            ' The hospital name is converted to proper case, so "CITY GENERAL" prints as "City
            ' General".
            strBody = strBody.Replace("[HospName]", StrConv(dts.Rows(0)("MultiHospitalName").ToString, VbStrConv.ProperCase, 0))
            ' The return value is set only here, so any exception above leaves the function
            ' returning Nothing.
            PurchaseOrderPrint3 = strBody
        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL.
            GF.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Function

End Class
