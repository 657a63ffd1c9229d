' Builds the printable HTML for one purchase order by loading the POPrintType6.html template and
' replacing its bracketed placeholders with the order's header fields, an optional GST summary,
' the supplier block, one table row per order line, the total in figures and in words, and
' hospital details. PurchaseOrderPrinting6 drives the whole flow and returns the finished string.
' HtmlText encodes each database value before it is put into the markup.
' HospitalInformationForpotype4 fills the hospital name and address placeholders in a template
' string passed by reference.
Imports System.IO
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System
Imports System.Data
Imports System.Drawing
Imports System.Web
Imports System.Web.Configuration
Imports System.Net.Mail
Imports System.Reflection
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls.HtmlControl
Imports System.Web.SessionState
Imports System.Linq
Imports Cylaza.Mediware.PdfGenerator

Partial Class Store_StorePrint
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState


#Region " method : PurchaseOrderPrinting6() "

    ''' <summary>
    ''' POrderSno keys both the master query and the detail query. SupAddress set to "Y" fills the
    ''' four supplier address lines from a supplier lookup; any other value leaves them blank. The
    ''' result is the filled HTML, or Nothing when any step throws, because the catch only logs the
    ''' error.
    ''' </summary>
    Public Function PurchaseOrderPrinting6(ByVal POrderSno As String, Optional ByVal RateType As String = "", Optional ByVal SupAddress As String = "") As String
        Dim objDs As New DataTable
        Dim subTable As New DataTable
        Dim supDs As New DataTable
        Dim objHelp As New GenFunction
        Dim obj As New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL
        Dim dtpod As New DataTable
        Dim dtSupDt As New DataTable
        Dim strHTMLStringB As New StringBuilder()
        Dim strHTMLString As String = ""
        Dim totalvalue As Decimal = 0
        Dim grandTotal As Decimal = 0
        Dim netValue As Decimal = 0
        Dim FormatedWordDec As String = ""
        Dim strFileData As String
        Dim strTemplateHtml As String
        Try
            Dim strGSTtax As String
            strTemplateHtml = ""
            Dim decimalPlaces As Integer
            Dim IsGstNumICondition As Boolean

            Dim strGstNum As String
            strGstNum = ""

            ' The template path is built from the application root. The file is read whole and
            ' HTML-decoded first. Values inserted later are encoded by HtmlText after this step,
            ' so the decoding only affects the template's own text.
            Dim strPathNew As String = Server.MapPath("~") & "/PharmacyStore/html/"
            Dim fi As New System.IO.FileInfo(strPathNew & "POPrintType6.html")
            Dim sr As System.IO.StreamReader = fi.OpenText
            strTemplateHtml = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()

            ' Only the first row of the master data is used. An empty result makes Rows(0) throw,
            ' and the catch below takes over.
            objDs = obj.GetPurchaseOrderMasterData(POrderSno.Trim())

            ' po_no gets no DBNull check, unlike the fields after it, so a null order number
            ' throws inside CStr.
            strTemplateHtml = strTemplateHtml.Replace("[POID]", HtmlText(CStr(objDs.Rows(0)("po_no"))))

            ' The date uses the invariant culture, so it always prints as two-digit day and month
            ' and a four-digit year separated by slashes, whatever the server culture is.
            If Not IsDBNull(objDs.Rows(0)("pod_date")) Then
                strTemplateHtml = strTemplateHtml.Replace("[PODATE]", CDate(objDs.Rows(0)("pod_date")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            Else
                strTemplateHtml = strTemplateHtml.Replace("[PODATE]", " ")
            End If

            ' Each optional header field follows the same pattern: the encoded value when present,
            ' otherwise a single space, so the bracketed placeholder never reaches the printout.
            If Not IsDBNull(objDs.Rows(0)("POC_REFNO")) Then
                strTemplateHtml = strTemplateHtml.Replace("[REF]", HtmlText(CStr(objDs.Rows(0)("POC_REFNO"))))
            Else
                strTemplateHtml = strTemplateHtml.Replace("[REF]", " ")
            End If

            If Not IsDBNull(objDs.Rows(0)("poc_delivery")) Then
                strTemplateHtml = strTemplateHtml.Replace("[Delivery]", HtmlText(CStr(objDs.Rows(0)("poc_delivery"))))
            Else
                strTemplateHtml = strTemplateHtml.Replace("[Delivery]", " ")
            End If

            If Not IsDBNull(objDs.Rows(0)("poc_payment")) Then
                strTemplateHtml = strTemplateHtml.Replace("[Payment]", HtmlText(CStr(objDs.Rows(0)("poc_payment"))))
            Else
                strTemplateHtml = strTemplateHtml.Replace("[Payment]", " ")
            End If

            If Not IsDBNull(objDs.Rows(0)("poc_remark")) Then
                strTemplateHtml = strTemplateHtml.Replace("[Remarks]", HtmlText(CStr(objDs.Rows(0)("poc_remark"))))
            Else
                strTemplateHtml = strTemplateHtml.Replace("[Remarks]", " ")
            End If


            If Not IsDBNull(objDs.Rows(0)("MFC_DESC")) Then
                strTemplateHtml = strTemplateHtml.Replace("[MFG]", HtmlText(CStr(objDs.Rows(0)("MFC_DESC"))))
            Else
                strTemplateHtml = strTemplateHtml.Replace("[MFG]", " ")
            End If

            If Not IsDBNull(objDs.Rows(0)("USC_NAME")) Then
                strTemplateHtml = strTemplateHtml.Replace("[PRPDBY]", HtmlText(CStr(objDs.Rows(0)("USC_NAME"))))
            Else
                strTemplateHtml = strTemplateHtml.Replace("[PRPDBY]", " ")
            End If

            'Hospital Information Region
            'Start
            decimalPlaces = 2
            Dim dts As New DataTable
            ' The GST summary is off unless the store's parameters turn it on. decimalPlaces
            ' starts at 2 just above.
            IsGstNumICondition = False
            strGSTtax = ""
            ' The store is taken from the session's StoreCounter. Only an MHC_GST value of "Y"
            ' after trimming turns GST on; null or any other value leaves it off.
            dts = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetGRNbasedParameters(Trim(Web.HttpContext.Current.Session("StoreCounter")))
            If (Not IsDBNull(dts.Rows(0).Item("MHC_GST"))) Then
                If (Trim(CStr(dts.Rows(0).Item("MHC_GST"))) = "Y") Then
                    IsGstNumICondition = True
                End If
            End If


            Dim dtHosInfo As DataTable
            ' HON_DECIMAL replaces the default of 2 only when Val gives a number above zero. For
            ' example, "3" gives 3 places, while zero, a negative value or non-numeric text (Val
            ' returns 0) keeps 2.
            dtHosInfo = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetInventorySettingsForHospital()
            If Not IsDBNull(dtHosInfo.Rows(0).Item("HON_DECIMAL")) Then
                If Val(dtHosInfo.Rows(0).Item("HON_DECIMAL")) > 0 Then
                    decimalPlaces = Val(dtHosInfo.Rows(0).Item("HON_DECIMAL"))
                End If
            End If

            Dim iTaxAmount As Double = 0
            Dim iCgstAmount As Double = 0
            Dim iSgstAmount As Double = 0
            ' POC_IGSTBILL = "Y" selects the single IGST amount. Otherwise the CGST and SGST
            ' amounts are read separately. Null amounts stay 0.
            If IsGstNumICondition Then
                If (Not IsDBNull(objDs.Rows(0).Item("POC_IGSTBILL")) AndAlso objDs.Rows(0).Item("POC_IGSTBILL").ToString = "Y") Then
                    If (Not IsDBNull(objDs.Rows(0).Item("PON_IGSTAMT"))) Then
                        iTaxAmount = Val(objDs.Rows(0).Item("PON_IGSTAMT"))
                    End If
                Else
                    If (Not IsDBNull(objDs.Rows(0).Item("PON_CGSTAMT"))) Then
                        iCgstAmount = Val(objDs.Rows(0).Item("PON_CGSTAMT"))
                    End If
                    If (Not IsDBNull(objDs.Rows(0).Item("PON_SGSTAMT"))) Then
                        iSgstAmount = Val(objDs.Rows(0).Item("PON_SGSTAMT"))
                    End If
                End If
                ' The block is built only when IGST or CGST is above zero. An SGST amount on its
                ' own does not produce it.
                If iTaxAmount > 0 OrElse iCgstAmount > 0 Then
                    strGSTtax &= "<div id='divGSTtaxPrint' class='classGSTtaxPrint'>" & _
                             "<table>" & _
                             "<tr>"
                    ' FormatNumber takes the configured decimal places, forces a leading zero, and
                    ' uses no parentheses and no digit grouping. With 2 places, 1234.5 prints as
                    ' "1234.50" and 0.5 as "0.50".
                    If iTaxAmount > 0 Then
                        strGSTtax &= "<td>IGST&nbsp;:&nbsp;</td>" & _
                             "<td>" & FormatNumber(iTaxAmount, decimalPlaces, TriState.True, TriState.False, TriState.False) & "</td>"
                    Else
                        strGSTtax &= "<td>CGST&nbsp;:&nbsp;</td>" & _
                             "<td>" & FormatNumber(iCgstAmount, decimalPlaces, TriState.True, TriState.False, TriState.False) & "</td>"
                        strGSTtax &= "<td>SGST&nbsp;:&nbsp;</td>" & _
                             "<td>" & FormatNumber(iSgstAmount, decimalPlaces, TriState.True, TriState.False, TriState.False) & "</td>"
                    End If
                    strGSTtax &= "</tr>" & _
                             "</table></div>"
                End If
            End If

            ' The placeholder is always replaced, with an empty string when GST is off or both
            ' amounts are zero.
            strTemplateHtml = strTemplateHtml.Replace("[GSTTAX]", strGSTtax)


            GetLicNumAndTinNum(strTemplateHtml)
            'End

            If SupAddress = "Y" Then
                If (Not IsDBNull(objDs.Rows(0).Item("SUC_NAME"))) Then
                    ' The supplier is looked up by the name stored on the order, within the
                    ' session's store. The address columns are read from its first row, so a name
                    ' with no match throws there.
                    supDs = obj.GetSupplier(CStr(Session("StoreCounter")), CStr(objDs.Rows(0).Item("SUC_NAME")), "")

                    ' Spacing out "&" before encoding turns "A&B" into "A &amp; B" in the output.
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTNAME]", HtmlText(CStr(objDs.Rows(0).Item("SUC_NAME").ToString.Replace("&", " & "))))
                    ' Each address line falls back to a single space when null. The same ampersand
                    ' spacing used for the name is applied before encoding.
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS1]", If(IsDBNull(supDs.Rows(0).Item("SUC_ADD1")), " ", HtmlText(CStr(supDs.Rows(0).Item("SUC_ADD1").ToString.Replace("&", " & ")))))
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS2]", If(IsDBNull(supDs.Rows(0).Item("SUC_ADD2")), " ", HtmlText(CStr(supDs.Rows(0).Item("SUC_ADD2").ToString.Replace("&", " & ")))))
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS3]", If(IsDBNull(supDs.Rows(0).Item("SUC_ADD3")), " ", HtmlText(CStr(supDs.Rows(0).Item("SUC_ADD3").ToString.Replace("&", " & ")))))
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS4]", If(IsDBNull(supDs.Rows(0).Item("SUC_ADD4")), " ", HtmlText(CStr(supDs.Rows(0).Item("SUC_ADD4").ToString.Replace("&", " & ")))))

                Else
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTNAME]", " ")
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS1]", " ")
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS2]", " ")
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS3]", " ")
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS4]", " ")
                End If
            Else
                ' Without SupAddress "Y", only the supplier name is printed. The address
                ' placeholders are blanked below in every case.
                If (Not IsDBNull(objDs.Rows(0).Item("SUC_NAME"))) Then
                    supDs = obj.GetSupplier(CStr(Session("StoreCounter")), CStr(objDs.Rows(0).Item("SUC_NAME")), "")
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTNAME]", HtmlText(CStr(objDs.Rows(0).Item("SUC_NAME").ToString.Replace("&", " & "))))
                Else
                    ' [displaySupAdd] is replaced only when the order has no supplier name; the
                    ' inline style then hides the supplier block.
                    strTemplateHtml = strTemplateHtml.Replace("[displaySupAdd]", "display:none;")
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTNAME]", " ")
                End If
                strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS1]", " ")
                strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS2]", " ")
                strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS3]", " ")
                strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS4]", " ")
            End If

            ' Detail rows for the same order number. Their column names drive the cells built
            ' below.
            dtpod = obj.GetPurchaseOrderDetailData(POrderSno, "E"c, False)

            ' Each line adds 11 cells. This matches the total row below, which uses colspan 10
            ' plus one value cell.
            For i As Integer = 0 To dtpod.Rows.Count - 1
                strHTMLStringB.AppendLine("<tr>")
                ' Sl and ITC_DESC get no DBNull check. HtmlText turns DBNull into an empty string
                ' through Convert.ToString, and ToString on ITC_DESC does the same.
                strHTMLStringB.AppendLine("<td style='text-align:right;width:5%;'>" & HtmlText(dtpod.Rows(i)("Sl")) & "</td><td class='pdesc' style='text-align:left;width:40% !important;'>" & HtmlText(dtpod.Rows(i)("ITC_DESC").ToString.Replace("&", " & ")) & "</td>")
                strHTMLStringB.AppendLine("<td style='text-align:left;width:10%;'>" & If(IsDBNull(dtpod.Rows(i)("ITC_ALIAS")), "", HtmlText(dtpod.Rows(i)("ITC_ALIAS"))) & "</td>")
                ' Quantities use 2 fixed places with no grouping, so 1500 prints as "1500.00". The
                ' unit type follows after two non-breaking spaces, and a null in either part
                ' prints nothing for that part.
                strHTMLStringB.AppendLine("<td style='text-align:right;width:10%;'>" & If(IsDBNull(dtpod.Rows(i)("pdn_qty")), "", FormatNumber(CDbl(dtpod.Rows(i)("pdn_qty")), 2, , , TriState.False)) & "&nbsp;&nbsp;" & If(IsDBNull(dtpod.Rows(i)("qtyType")), "", HtmlText(dtpod.Rows(i)("qtyType"))) & "</td>")
                strHTMLStringB.AppendLine("<td style='text-align:right;width:5%;'>" & If(IsDBNull(dtpod.Rows(i)("pdn_free")), "", FormatNumber(CDbl(dtpod.Rows(i)("pdn_free")), 2, , , TriState.False)) & "&nbsp;&nbsp;" & If(IsDBNull(dtpod.Rows(i)("FreeType")), "", HtmlText(dtpod.Rows(i)("FreeType"))) & "</td>")
                strHTMLStringB.AppendLine("<td style='text-align:right;width:5%;'>" & If(IsDBNull(dtpod.Rows(i)("pdn_rate")), "", FormatNumber(CDbl(dtpod.Rows(i)("pdn_rate")), 2, , , TriState.False)) & "</td>")
                strHTMLStringB.AppendLine("<td style='text-align:right;width:5%;'>" & If(IsDBNull(dtpod.Rows(i)("pdn_disamt")), "", FormatNumber(CDbl(dtpod.Rows(i)("pdn_disamt")), 2, , , TriState.False)) & "</td>")

                strHTMLStringB.AppendLine("<td style='text-align:right;width:5%;'>" & If(IsDBNull(dtpod.Rows(i)("taxper")), "", FormatNumber(CDbl(dtpod.Rows(i)("taxper")), 2, , , TriState.False)) & "</td>")
                strHTMLStringB.AppendLine("<td style='text-align:right;width:5%;'>" & If(IsDBNull(dtpod.Rows(i)("taxAmount")), "", FormatNumber(CDbl(dtpod.Rows(i)("taxAmount")), 2, , , TriState.False)) & "</td>")
                strHTMLStringB.AppendLine("<td style='text-align:right;width:5%;'>" & If(IsDBNull(dtpod.Rows(i)("CeszAmount")), "", FormatNumber(CDbl(dtpod.Rows(i)("CeszAmount")), 2, , , TriState.False)) & "</td>")

                strHTMLStringB.AppendLine("<td style='text-align:right;width:5%;'>" & If(IsDBNull(dtpod.Rows(i)("pdn_value")), "", FormatNumber(CDbl(dtpod.Rows(i)("pdn_value")), 2, , , TriState.False)) & "</td>")
                strHTMLStringB.AppendLine("</tr>")
                ' The running total adds pdn_value as a Decimal. Null values count as 0, and the
                ' other columns do not enter the total.
                totalvalue = totalvalue + If(IsDBNull(dtpod.Rows(i)("pdn_value")), 0, dtpod.Rows(i)("pdn_value"))
            Next

            ' FormatNumber with -1 digits formats using the regional default number of decimals.
            ' Assigning the result back to the Decimal parses that string again, so the total is
            ' rounded to that many places.
            totalvalue = FormatNumber(totalvalue, -1, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
            strHTMLStringB.AppendLine("<tr>")
            strHTMLStringB.AppendLine("<td colspan='10' style='text-align:right;font-weight:bold;'>TOTAL</td>")
            ' The total cell and [grdtotal] use the Decimal's default string form, not
            ' decimalPlaces.
            strHTMLStringB.AppendLine("<td style='text-align:right;font-weight:bold;'>" & totalvalue & "</td>")
            strHTMLStringB.AppendLine("</tr>")
            strTemplateHtml = strTemplateHtml.Replace("[TBLDATA]", strHTMLStringB.ToString())

            strTemplateHtml = strTemplateHtml.Replace("[grdtotal]", CStr(totalvalue))

            Dim regtype As String = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetRegType()
            ' For regtype "U" the total is split at the "." into whole and fraction strings, for
            ' example 1234.50 gives "1234" and "50". A total whose string has no "." makes
            ' spiltArray(1) throw, and the catch takes over.
            If regtype = "U" Then
                Dim spiltArray() As String
                spiltArray = totalvalue.ToString().Split("."c)
                strTemplateHtml = strTemplateHtml.Replace("[GrandTotalWords]", New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().NumberToWords(spiltArray(0), spiltArray(1), regtype))
            Else
                ' For any other regtype, the page's own NumberToWords result is wrapped as
                ' "(Rupees …)".
                strTemplateHtml = strTemplateHtml.Replace("[GrandTotalWords]", "(Rupees " & NumberToWords(totalvalue) & ")")
            End If

            ' Hospital details are filled last, after every order-specific placeholder, with
            ' process type "P".
            HospitalInformationIncReport(strTemplateHtml, "P")

            ' strFileData is assigned only here, so an exception at any earlier step leaves the
            ' function returning Nothing.
            strFileData = strTemplateHtml

        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL, along with the exception itself.
            objHelp.AddToLogFile("Method : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
        Return strFileData
    End Function

    Private Function HospitalInformationForpotype4(ByRef _FileData As String, ByVal processType As String) As Boolean
        Dim HospitalDt As DataTable
        Dim objHosBll As New Cylaza.Mediware.CAS.Domain.HospitalBLL
        HospitalDt = objHosBll.RetrieveAsDt
        Dim strHospitalName As String = ""
        ' HospitalName is read from the first row without a DBNull check; HtmlText turns a null
        ' into an empty name.
        _FileData = _FileData.Replace("[HospitalName]", HtmlText(CType(HospitalDt.Rows(0)("HospitalName"), String)))
        'Address
        If Not IsDBNull(HospitalDt.Rows(0).Item("HospitalAddress1")) Then
            ' Each present part ends with a clearing div, so it prints on its own line. Later
            ' address parts are joined with a leading space.
            strHospitalName = HtmlText(HospitalDt.Rows(0).Item("HospitalAddress1")) & "<div class='clear'></div>"
        End If
        If Not IsDBNull(HospitalDt.Rows(0).Item("HospitalAddress2")) Then
            If strHospitalName.Trim.Length > 0 Then
                strHospitalName = strHospitalName & " " & HtmlText(HospitalDt.Rows(0).Item("HospitalAddress2")) & "<div class='clear'></div>"
            Else
                strHospitalName = HtmlText(HospitalDt.Rows(0).Item("HospitalAddress2")) & "<div class='clear'></div>"
            End If
        End If

        If processType.Length > 0 Then
            If Not IsDBNull(HospitalDt.Rows(0).Item("HospitalAddress3")) Then
                If strHospitalName.Trim.Length > 0 Then
                    strHospitalName = strHospitalName & " " & HtmlText(HospitalDt.Rows(0).Item("HospitalAddress3")) & "<div class='clear'></div>"
                Else
                    strHospitalName = HtmlText(HospitalDt.Rows(0).Item("HospitalAddress3")) & "<div class='clear'></div>"
                End If
            End If
            If Not IsDBNull(HospitalDt.Rows(0).Item("HospitalAddress4")) Then
                If strHospitalName.Trim.Length > 0 Then
                    strHospitalName = strHospitalName & " " & HtmlText(HospitalDt.Rows(0).Item("HospitalAddress4")) & "<div class='clear'></div>"
                Else
                    strHospitalName = HtmlText(HospitalDt.Rows(0).Item("HospitalAddress4")) & "<div class='clear'></div>"
                End If
            End If
        End If
        If Not IsDBNull(HospitalDt.Rows(0).Item("HospitalPhone")) Then
            If strHospitalName.Trim.Length > 0 Then
                ' The label spacing depends on what came before. With only phone "123" and email
                ' "a@b" present, the result is "Telephone: 123<div class='clear'></div> Email :
                ' a@b<div class='clear'></div>".
                strHospitalName = strHospitalName & "Telephone : " & HtmlText(HospitalDt.Rows(0).Item("HospitalPhone")) & "<div class='clear'></div>"
            Else
                strHospitalName = "Telephone: " & HtmlText(HospitalDt.Rows(0).Item("HospitalPhone")) & "<div class='clear'></div>"
            End If
        End If
        If Not IsDBNull(HospitalDt.Rows(0).Item("HospitalEmail")) Then
            If strHospitalName.Trim.Length > 0 Then
                strHospitalName = strHospitalName & " Email : " & HtmlText(HospitalDt.Rows(0).Item("HospitalEmail")) & "<div class='clear'></div>"
            Else
                strHospitalName = "Email : " & HtmlText(HospitalDt.Rows(0).Item("HospitalEmail")) & "<div class='clear'></div>"
            End If
        End If

        ' The placeholder becomes empty when every address, phone and email column is null.
        _FileData = _FileData.Replace("[HospitalAddress]", strHospitalName)
        Return True
    End Function

    ''' <summary>
    ''' Convert.ToString turns Nothing and DBNull into an empty string before encoding, so callers
    ''' can pass raw cell values. Encoding turns "A&amp;B" into "A&amp;amp;B" and escapes angle
    ''' brackets and quotes.
    ''' </summary>
    Private Shared Function HtmlText(ByVal value As Object) As String
        Return HttpUtility.HtmlEncode(Convert.ToString(value))
    End Function
#End Region


End Class
