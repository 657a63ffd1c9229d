' Builds the printable HTML for one purchase order by filling a page template read from disk with
' supplier details and a generated item table. The method reads the template and loads the order
' header and its item lines through PharmacyStoreBLL. It can also load the supplier record, then
' writes a twelve-column table of items, taxes and totals into a StringBuilder. Square-bracket
' placeholders are filled in two passes: first those inside the generated table, then those in the
' template. The table is dropped into [DrawInformation] before [ContactPerson] is replaced.
' Request state comes from the session keys StoreCounter and CounterName and from the hidCIN page
' control.
Imports System.Data
Imports System.IO
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports System.Drawing.Bitmap
Imports System.Drawing.Graphics
Partial Class Store_StorePrint
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns the finished page for the order identified by POrderSno. SupAddress "Y" adds the
    ''' supplier's address, phone, fax, GSTIN and contact person; any other value prints only the
    ''' supplier name. Any exception is logged in the Catch block, and the function then ends
    ''' without a Return, so the caller gets Nothing instead of HTML.
    ''' </summary>
    Public Function PurchaseOrderPrint7(POrderSno As String, Optional ByVal RateType As String = "", Optional ByVal SupAddress As String = "") As String
        Dim POrderPrint8 As New DataTable
        Dim dtPrint As New DataTable
        Dim strPurchasePrint1 As String
        strPurchasePrint1 = ""
        Dim objval As New GenFunction
        Dim PharmBal As New PharmacyStoreBLL
        Dim dtPurchaseOrderData As New DataTable
        Dim dtPurchaseOrderDetailData As New DataTable
        Dim dtSupplier As New DataTable
        Dim rndOff As Decimal = 0
        Dim netAmt As Decimal = 0
        Dim TotalDisPerc As Decimal = 0
        Dim totalnetAmt As Double = 0
        Dim sSupplierPhone As String = ""
        Dim Supplier_contact As String = ""
        Dim strHtml As New StringBuilder
        Dim decimalPlaces As Integer = 2
        Dim dtPOparam As New DataTable
        Dim prtPaper As Boolean = False
        Dim AllowPrint As String = ""
        Try
            Dim strTemplateHtml As String

            strTemplateHtml = ""
            ' The template path is built from the application root. A missing file makes OpenText
            ' throw, which lands in the Catch block. The whole template is HTML-decoded once after
            ' reading, before any placeholder is replaced.
            Dim HFileName As String = Server.MapPath("~") & "/PharmacyStore/html/" & "POPrintType7.html"
            Dim hfile As New FileInfo(HFileName)
            Dim hsr As StreamReader
            hsr = hfile.OpenText()
            strTemplateHtml = Server.HtmlDecode(hsr.ReadToEnd())
            hsr.Close()
            Dim blnheader As Boolean = HospitalInformationIncReport(strTemplateHtml, "P")
            ' Only the first header row is ever read. An order number that matches no row makes
            ' Rows(0) throw, so the method logs the error and yields Nothing.
            dtPurchaseOrderData = PharmBal.GetPurchaseOrderMasterData(POrderSno.Trim)
            dtPOparam = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetGRNbasedParameters(Trim(HttpContext.Current.Session("StoreCounter")))
            '17Nov2015 (Software usage)
            Dim dtInventory = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetInventorySettingsForHospital()
            ' With SupAddress "Y" and a supplier name present, the supplier is looked up here by
            ' name. It is looked up again further down with ampersands spaced out, and that second
            ' result is the one used for the address fields.
            If SupAddress = "Y" Then
                If Not IsDBNull(dtPurchaseOrderData.Rows(0)("SUC_NAME")) Then
                    dtSupplier = PharmBal.GetSupplier(Session("StoreCounter"), dtPurchaseOrderData.Rows(0)("SUC_NAME"), "")
                End If
            End If
            dtPurchaseOrderDetailData = PharmBal.GetPurchaseOrderDetailData(POrderSno, "E", True)
            ' The item table is assembled as a separate fragment. Its bracketed tokens
            ' ([ContactPerson], [CinNo], [PONO], [Date], [REF]) are plain text at this point and
            ' are swapped for encoded values only after the fragment is turned into a string.
            strHtml.Append("<table cellpadding='2' cellspacing='0' style='margin-top:10px;' class='style1'>")
            strHtml.Append("<tr>")

            ' [ContactPerson] is not replaced with the other fragment tokens. It survives until
            ' the fragment has been inserted into the template, and only then is it filled from
            ' the supplier contact.
            strHtml.Append("<td colspan='3' class='style2' style='text-align: left'>")
            strHtml.Append("Contact Person : [ContactPerson]")
            strHtml.Append("</td>")

            strHtml.Append("<td class='style2' colspan='4'>")
            strHtml.Append("&nbsp;")
            strHtml.Append("</td>")
            strHtml.Append("<td colspan='5' class='style2' style='text-align: right'>")
            strHtml.Append("CIN# : [CinNo]")
            strHtml.Append("</td>")
            strHtml.Append("</tr>")

            strHtml.Append("<tr>")
            strHtml.Append("<td class='style3' colspan='2'>")
            strHtml.Append("P.O. NO.")
            strHtml.Append("</td>")
            strHtml.Append("<td class='style2'>")
            strHtml.Append("&nbsp;")
            strHtml.Append("</td>")
            strHtml.Append("<td class='style3' colspan='4'>")
            strHtml.Append("Date")
            strHtml.Append("</td>")
            strHtml.Append("<td class='style3' colspan='4'>")
            strHtml.Append("REF")
            strHtml.Append("</td>")
            strHtml.Append("<td class='style2'>")
            strHtml.Append(" &nbsp;")
            strHtml.Append("</td>")
            strHtml.Append("</tr>")

            strHtml.Append("<tr>")
            strHtml.Append("<td class='style3' colspan='2'>")
            strHtml.Append("[PONO]")
            strHtml.Append("</td>")
            strHtml.Append("<td>")
            strHtml.Append("&nbsp;")
            strHtml.Append("</td>")
            strHtml.Append("<td class='style3' colspan='4'>")
            strHtml.Append("[Date]")
            strHtml.Append("</td>")
            strHtml.Append("<td class='style3' colspan='4'>")
            strHtml.Append("[REF]")
            strHtml.Append("</td>")
            strHtml.Append("<td class='style2'>")
            strHtml.Append("&nbsp;")
            strHtml.Append("</td>")
            strHtml.Append("</tr>")

            ' Column header row with twelve cells. The summary rows below rely on this count: 11+1
            ' for the charge and total rows, 2+10 for the text rows, and 12 for the amount in
            ' words.
            strHtml.Append("<tr>")
            strHtml.Append("<td class='style3' style='text-align: center' valign='top'>")
            strHtml.Append("Sl No")
            strHtml.Append("</td>")
            strHtml.Append("<td class='style3' style='line-height: 18px;' valign='top'>")
            strHtml.Append("Product Description")
            strHtml.Append("</td>")
            strHtml.Append("<td class='style3' style='line-height: 18px;' valign='top'>")
            strHtml.Append("HSN Code<br />Item Code")
            strHtml.Append("</td>")
            strHtml.Append("<td class='style3' style='line-height: 18px;' valign='top'>")
            strHtml.Append("UOM")
            strHtml.Append("</td>")
            strHtml.Append("<td class='style2' valign='top'>")
            strHtml.Append(" Qty<br />Free")
            strHtml.Append("</td>")
            strHtml.Append("<td class='style2' valign='top'>")
            strHtml.Append("Unit Price")
            strHtml.Append("</td>")
            strHtml.Append("<td class='style2' valign='top'>")
            strHtml.Append("Amount")
            strHtml.Append("</td>")
            strHtml.Append("<td class='style2' valign='top'>")
            strHtml.Append("Disc.")
            strHtml.Append("</td>")
            strHtml.Append("<td class='style2' valign='top'>")
            strHtml.Append("CGST<br />%")
            strHtml.Append("</td>")
            strHtml.Append("<td class='style2' valign='top'>")
            strHtml.Append("SGST<br />%")
            strHtml.Append("</td>")
            strHtml.Append("<td class='style2' valign='top'>")
            strHtml.Append("IGST<br />%")
            strHtml.Append("</td>")
            strHtml.Append("<td class='style2' valign='top'>")
            strHtml.Append("Tax Incl.<br />Amount")
            strHtml.Append("</td>")
            strHtml.Append("</tr>")

            Dim PQty As Double
            Dim srno As Integer
            Dim rate As Double
            Dim slNo As Integer
            Dim hsn As String
            ' One table row per item line, with the loop index driving both the row lookup and the
            ' printed serial number. With no detail rows, only the headers and summary rows
            ' appear, and the grand total then comes from the other charge alone.
            For slNo = 0 To (dtPurchaseOrderDetailData.Rows.Count - 1)
                ' These are reset for every row so that a DBNull quantity or rate leaves 0 in the
                ' Amount calculation and does not carry over the previous row's value.
                PQty = 0
                srno = 0
                rate = 0
                strHtml.Append("<tr>")
                strHtml.Append("<td style='text-align: center' class='style4' valign='top'>")
                ' The printed serial number is 1-based: the first row (index 0) prints 1.
                strHtml.Append(slNo + 1)
                strHtml.Append("</td>")

                strHtml.Append("<td class='style3' style='font-weight:normal;' valign='top'>")
                ' Ampersands get spaces around them before encoding, so "A&B" prints as "A & B"
                ' (encoded as "A &amp; B").
                strHtml.Append(Server.HtmlEncode(dtPurchaseOrderDetailData.Rows(slNo)("ITC_DESC").ToString.Replace("&", " & ")))
                strHtml.Append("</td>")
                strHtml.Append("<td class='style3' style='font-weight:normal;' valign='top'>")
                hsn = ""
                If Not IsDBNull(dtPurchaseOrderDetailData.Rows(slNo)("HSNCode")) Then
                    ' The HSN code and the item alias share one cell, separated by a line break,
                    ' and both are upper-cased and encoded. A DBNull in either prints as an empty
                    ' line.
                    hsn = UCase(dtPurchaseOrderDetailData.Rows(slNo)("HSNCode").ToString)
                End If
                strHtml.Append(Server.HtmlEncode(hsn) & "<br />" & Server.HtmlEncode(UCase(If(IsDBNull(dtPurchaseOrderDetailData.Rows(slNo)("ITC_ALIAS")), "", dtPurchaseOrderDetailData.Rows(slNo)("ITC_ALIAS")))))
                strHtml.Append("</td>")
                strHtml.Append("<td class='style3' style='font-weight:normal;' valign='top'>")
                strHtml.Append(Server.HtmlEncode(CStr(If(IsDBNull(dtPurchaseOrderDetailData.Rows(slNo)("UNC_ALIAS")), "", dtPurchaseOrderDetailData.Rows(slNo)("UNC_ALIAS")))))
                strHtml.Append("</td>")
                strHtml.Append("<td align='right' class='style4' valign='top'>")
                ' A DBNull quantity counts as 0 in the Amount column, while the displayed cell
                ' stays blank instead of showing 0.00.
                PQty = If(IsDBNull(dtPurchaseOrderDetailData.Rows(slNo)("pdn_qty")), 0, dtPurchaseOrderDetailData.Rows(slNo)("pdn_qty"))
                ' FormatNumber with two decimals and grouping turned off prints 1234.5 as
                ' "1234.50", with no thousands separator. The same format is used for every
                ' numeric cell in the table.
                strHtml.Append(If(IsDBNull(dtPurchaseOrderDetailData.Rows(slNo)("pdn_qty")), "", FormatNumber(CDbl(dtPurchaseOrderDetailData.Rows(slNo)("pdn_qty")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)))
                strHtml.Append("<br/>")
                ' The free quantity is shown under the ordered quantity but takes no part in the
                ' Amount calculation.
                strHtml.Append(If(IsDBNull(dtPurchaseOrderDetailData.Rows(slNo)("pdn_free")), "", FormatNumber(CDbl(dtPurchaseOrderDetailData.Rows(slNo)("pdn_free")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)))
                strHtml.Append("</td>")
                strHtml.Append("<td class='style4' valign='top'>")
                rate = If(IsDBNull(dtPurchaseOrderDetailData.Rows(slNo)("pdn_rate")), 0, dtPurchaseOrderDetailData.Rows(slNo)("pdn_rate"))
                strHtml.Append(If(IsDBNull(dtPurchaseOrderDetailData.Rows(slNo)("pdn_rate")), "", FormatNumber(CDbl(dtPurchaseOrderDetailData.Rows(slNo)("pdn_rate")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)))
                strHtml.Append("</td>")
                strHtml.Append("<td class='style4' valign='top'>")
                ' Amount is the gross value of the ordered quantity, before discount and tax. For
                ' example, 10 units at 12.50 print 125.00.
                strHtml.Append(FormatNumber(PQty * rate, 2, TriState.UseDefault, TriState.UseDefault, TriState.False))
                strHtml.Append("</td>")
                strHtml.Append("<td class='style4' valign='top'>")
                strHtml.Append(If(IsDBNull(dtPurchaseOrderDetailData.Rows(slNo)("pdn_disamt")), "", FormatNumber(CDbl(dtPurchaseOrderDetailData.Rows(slNo)("pdn_disamt")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)))
                strHtml.Append("</td>")
                ' The CGST cell shows amount over percentage only when the order header's IGST
                ' flag is "N". Otherwise it shows 0.00 over 0.00.
                strHtml.Append("<td class='style4' valign='top'>") 'CGST - percentage
                If (dtPurchaseOrderData.Rows(0)("POC_IGSTBILL").ToString = "N") Then
                    strHtml.Append(If(IsDBNull(dtPurchaseOrderDetailData.Rows(slNo)("CGSTamount")), "", FormatNumber(CDbl(dtPurchaseOrderDetailData.Rows(slNo)("CGSTamount")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)))
                    strHtml.Append("<br />")
                    strHtml.Append(If(IsDBNull(dtPurchaseOrderDetailData.Rows(slNo)("CGSTper")), "", FormatNumber(CDbl(dtPurchaseOrderDetailData.Rows(slNo)("CGSTper")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)))
                Else
                    strHtml.Append("0.00")
                    strHtml.Append("<br />")
                    strHtml.Append("0.00")
                End If
                strHtml.Append("</td>")
                strHtml.Append("<td class='style4' valign='top'>") 'SGST
                ' The SGST cell is filled from the SGST fields for every row, whatever the IGST
                ' flag says.
                strHtml.Append(If(IsDBNull(dtPurchaseOrderDetailData.Rows(slNo)("SGSTamount")), "", FormatNumber(CDbl(dtPurchaseOrderDetailData.Rows(slNo)("SGSTamount")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)))
                strHtml.Append("<br />")
                strHtml.Append(If(IsDBNull(dtPurchaseOrderDetailData.Rows(slNo)("SGSTper")), "", FormatNumber(CDbl(dtPurchaseOrderDetailData.Rows(slNo)("SGSTper")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)))
                strHtml.Append("</td>")
                strHtml.Append("<td class='style4' valign='top'>")
                ' The IGST cell is filled only when the flag is "Y", and it takes its values from
                ' the CGSTamount and CGSTper fields. A flag that is neither "N" nor "Y" leaves
                ' both the CGST and IGST cells at 0.00.
                If (dtPurchaseOrderData.Rows(0)("POC_IGSTBILL").ToString = "Y") Then
                    strHtml.Append(If(IsDBNull(dtPurchaseOrderDetailData.Rows(slNo)("CGSTamount")), "", FormatNumber(CDbl(dtPurchaseOrderDetailData.Rows(slNo)("CGSTamount")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)))
                    strHtml.Append("<br />")
                    strHtml.Append(If(IsDBNull(dtPurchaseOrderDetailData.Rows(slNo)("CGSTper")), "", FormatNumber(CDbl(dtPurchaseOrderDetailData.Rows(slNo)("CGSTper")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)))
                Else
                    strHtml.Append("0.00")
                    strHtml.Append("<br />")
                    strHtml.Append("0.00")
                End If
                strHtml.Append("</td>")
                strHtml.Append("<td class='style4' valign='top'>")
                ' The grand total is the sum of each row's tax-inclusive pdn_value. A DBNull value
                ' adds nothing and prints as a blank cell.
                If Not IsDBNull(dtPurchaseOrderDetailData.Rows(slNo)("pdn_value")) Then
                    totalnetAmt += Val(dtPurchaseOrderDetailData.Rows(slNo)("pdn_value"))
                End If
                strHtml.Append(If(IsDBNull(dtPurchaseOrderDetailData.Rows(slNo)("pdn_value")), "", FormatNumber(CDbl(dtPurchaseOrderDetailData.Rows(slNo)("pdn_value")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)))
                strHtml.Append("</td>")

                strHtml.Append("</tr>")

            Next slNo
            strHtml.Append("<tr>")
            strHtml.Append("<td colspan='11' class='style4' valign='top'>")
            strHtml.Append("Other Charge")
            strHtml.Append("</td>")
            strHtml.Append("<td class='style4' valign='top'>")
            ' The header's other charge is added to the same running total after all item rows.
            ' For example, lines of 118.00 and 59.00 plus a charge of 10.00 give a Grand Total of
            ' 187.00.
            If Not IsDBNull(dtPurchaseOrderData.Rows(0)("PON_OTHRAMT")) Then
                totalnetAmt += Val(dtPurchaseOrderData.Rows(0)("PON_OTHRAMT"))
            End If
            strHtml.Append(If(IsDBNull(dtPurchaseOrderData.Rows(0)("PON_OTHRAMT")), "", FormatNumber(CDbl(dtPurchaseOrderData.Rows(0)("PON_OTHRAMT")), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)))
            strHtml.Append("</td>")
            strHtml.Append("</tr>")

            strHtml.Append("<tr style='background-color: #f1f0f0;'>")
            strHtml.Append("<td colspan='11' class='style4' valign='top'>")
            strHtml.Append("<b>Grand Total</b>")
            strHtml.Append("</td>")
            strHtml.Append("<td class='style4' valign='top'><b>")
            strHtml.Append(FormatNumber(totalnetAmt, 2, TriState.UseDefault, TriState.UseDefault, TriState.False))
            strHtml.Append("</b></td>")
            strHtml.Append("</tr>")

            strHtml.Append("<tr>")
            strHtml.Append("<td colspan='12' class='style3' valign='top'>")
            ' The amount in words is produced from the same running total, so it always matches
            ' the Grand Total figure printed above it.
            strHtml.Append("(" & NumberToWords(totalnetAmt) & ")")
            strHtml.Append("</td>")
            strHtml.Append("</tr>")

            strHtml.Append("<tr>")
            strHtml.Append("<td colspan='2' class='style3' valign='top'>")
            strHtml.Append("Mfg. / Origin")
            strHtml.Append("</td>")
            strHtml.Append("<td colspan='10' class='style3' valign='top'>")
            ' The manufacturer, remarks, payment terms and delivery rows each span the full width
            ' as a 2+10 label and value pair. A DBNull value prints as an empty cell.
            strHtml.Append(Server.HtmlEncode(CStr(If(IsDBNull(dtPurchaseOrderData.Rows(0)("MFC_DESC")), "", dtPurchaseOrderData.Rows(0)("MFC_DESC")))))
            strHtml.Append("</td>")
            strHtml.Append("</tr>")

            strHtml.Append("<tr>")
            strHtml.Append("<td colspan='2' class='style3' valign='top'>")
            strHtml.Append("Remarks")
            strHtml.Append("</td>")
            strHtml.Append("<td colspan='10' class='style3' valign='top'>")
            strHtml.Append(Server.HtmlEncode(CStr(If(IsDBNull(dtPurchaseOrderData.Rows(0)("POC_REMARK")), "", dtPurchaseOrderData.Rows(0)("POC_REMARK")))))
            strHtml.Append("</td>")
            strHtml.Append("</tr>")

            strHtml.Append("<tr>")
            strHtml.Append("<td colspan='2' class='style3' valign='top'>")
            strHtml.Append("Payment Terms")
            strHtml.Append("</td>")
            strHtml.Append("<td colspan='10' class='style3' valign='top'>")
            strHtml.Append(Server.HtmlEncode(CStr(If(IsDBNull(dtPurchaseOrderData.Rows(0)("POC_PAYMENT")), "", dtPurchaseOrderData.Rows(0)("POC_PAYMENT")))))
            strHtml.Append("</td>")
            strHtml.Append("</tr>")

            strHtml.Append("<tr>")
            strHtml.Append("<td colspan='2' class='style3' valign='top'>")
            strHtml.Append("Delivery")
            strHtml.Append("</td>")
            strHtml.Append("<td colspan='10' class='style3' valign='top'>")
            strHtml.Append(Server.HtmlEncode(CStr(If(IsDBNull(dtPurchaseOrderData.Rows(0)("POC_DELIVERY")), "", dtPurchaseOrderData.Rows(0)("POC_DELIVERY")))))
            strHtml.Append("</td>")
            strHtml.Append("</tr>")
            strHtml.Append("</table>")
            ' The fragment is turned into a string here so that its own tokens can be replaced.
            ' This has to happen before it is inserted into the template at [DrawInformation].
            strPurchasePrint1 = strHtml.ToString()

            If Not IsDBNull(dtPurchaseOrderData.Rows(0)("po_no")) Then
                strPurchasePrint1 = strPurchasePrint1.Replace("[PONO]", Server.HtmlEncode(CStr(dtPurchaseOrderData.Rows(0)("po_no"))))
            Else
                strPurchasePrint1 = strPurchasePrint1.Replace("[PONO]", "")
            End If
            ' The order date is turned into text with CStr, so its format follows the current
            ' culture's date settings.
            If Not IsDBNull(dtPurchaseOrderData.Rows(0)("pod_date")) Then
                strPurchasePrint1 = strPurchasePrint1.Replace("[Date]", Server.HtmlEncode(CStr(dtPurchaseOrderData.Rows(0)("pod_date"))))
            Else
                strPurchasePrint1 = strPurchasePrint1.Replace("[Date]", "")
            End If
            If Not IsDBNull(dtPurchaseOrderData.Rows(0)("POC_REFNO")) Then
                strPurchasePrint1 = strPurchasePrint1.Replace("[REF]", Server.HtmlEncode(CStr(dtPurchaseOrderData.Rows(0)("POC_REFNO"))))
            Else
                strPurchasePrint1 = strPurchasePrint1.Replace("[REF]", "")
            End If
            ' The CIN comes from the hidCIN page control, trimmed and upper-cased. A blank or
            ' whitespace-only value removes the token.
            If Len(Trim(hidCIN.Value)) > 0 Then
                strPurchasePrint1 = strPurchasePrint1.Replace("[CinNo]", Server.HtmlEncode(UCase(Trim(hidCIN.Value))))
            Else
                strPurchasePrint1 = strPurchasePrint1.Replace("[CinNo]", "")
            End If
            ' Fills the supplier part of the template, and only in this branch is the supplier's
            ' contact person picked up for [ContactPerson].
            If SupAddress = "Y" Then
                If Not IsDBNull(dtPurchaseOrderData.Rows(0)("SUC_NAME")) Then
                    dtSupplier = PharmBal.GetSupplier(Session("StoreCounter"), dtPurchaseOrderData.Rows(0)("SUC_NAME").ToString.Replace("&", " & "), "")
                    strTemplateHtml = strTemplateHtml.Replace("[displaySupAdd]", "")
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTNAME]", Server.HtmlEncode(CStr(dtPurchaseOrderData.Rows(0)("SUC_NAME"))))
                    ' Each DBNull address line becomes a single space. Filled lines get their
                    ' ampersands spaced out and are then encoded.
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS1]", If(IsDBNull(dtSupplier.Rows(0)("SUC_ADD1")), " ", Server.HtmlEncode(dtSupplier.Rows(0)("SUC_ADD1").ToString.Replace("&", " & "))))
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS2]", If(IsDBNull(dtSupplier.Rows(0)("SUC_ADD2")), " ", Server.HtmlEncode(dtSupplier.Rows(0)("SUC_ADD2").ToString.Replace("&", " & "))))
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS3]", If(IsDBNull(dtSupplier.Rows(0)("SUC_ADD3")), " ", Server.HtmlEncode(dtSupplier.Rows(0)("SUC_ADD3").ToString.Replace("&", " & "))))
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS4]", If(IsDBNull(dtSupplier.Rows(0)("SUC_ADD4")), " ", Server.HtmlEncode(dtSupplier.Rows(0)("SUC_ADD4").ToString.Replace("&", " & "))))
                    ' Phone and mobile are joined with ", ", and then a leading comma and the
                    ' outer spaces are removed. For example, an empty phone with mobile "98"
                    ' becomes ", 98" and then "98". If both are empty the result is blank, and the
                    ' Telephone token is removed entirely.
                    sSupplierPhone = If(IsDBNull(dtSupplier.Rows(0)("SUC_PHONE")), "", dtSupplier.Rows(0)("SUC_PHONE"))
                    sSupplierPhone += ", " + If(IsDBNull(dtSupplier.Rows(0)("SUC_MOBILE")), "", dtSupplier.Rows(0)("SUC_MOBILE"))
                    sSupplierPhone = Trim(sSupplierPhone.TrimStart(","c))
                    If Len(sSupplierPhone) > 0 Then
                        strTemplateHtml = strTemplateHtml.Replace("[Telephone]", "<b>Telephone&nbsp;:&nbsp;</b>" & Server.HtmlEncode(sSupplierPhone))
                    Else
                        strTemplateHtml = strTemplateHtml.Replace("[Telephone]", "")
                    End If
                    ' Fax and GSTIN get a bold label only when the field has a value. A DBNull
                    ' leaves a single space.
                    strTemplateHtml = strTemplateHtml.Replace("[Fax]", If(IsDBNull(dtSupplier.Rows(0)("SUC_FAX")), " ", "<b>Fax&nbsp;:&nbsp;</b>" & Server.HtmlEncode(dtSupplier.Rows(0)("SUC_FAX").ToString)))
                    strTemplateHtml = strTemplateHtml.Replace("[SUPPLIERGSTIN]", If(IsDBNull(dtSupplier.Rows(0)("SUC_GSTIN")), " ", "<b>GSTIN&nbsp;:&nbsp;</b>" & Server.HtmlEncode(dtSupplier.Rows(0)("SUC_GSTIN").ToString)))
                    Supplier_contact = If(IsDBNull(dtSupplier.Rows(0)("SUC_PERSON")), " ", dtSupplier.Rows(0)("SUC_PERSON"))
                Else
                    ' With no supplier name on the order, the name and address tokens become
                    ' single spaces, and the phone, fax and GSTIN tokens are removed.
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTNAME]", " ")
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS1]", " ")
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS2]", " ")
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS3]", " ")
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS4]", " ")
                    strTemplateHtml = strTemplateHtml.Replace("[Telephone]", "")
                    strTemplateHtml = strTemplateHtml.Replace("[Fax]", "")
                    strTemplateHtml = strTemplateHtml.Replace("[SUPPLIERGSTIN]", "")
                End If
            Else
                ' Without SupAddress "Y", only the supplier name is printed and every
                ' address-related token is blanked.
                If Not IsDBNull(dtPurchaseOrderData.Rows(0)("SUC_NAME")) Then
                    dtSupplier = PharmBal.GetSupplier(Session("StoreCounter"), dtPurchaseOrderData.Rows(0)("SUC_NAME"), "")
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTNAME]", Server.HtmlEncode(dtPurchaseOrderData.Rows(0)("SUC_NAME").ToString.Replace("&", " & ")))
                Else
                    ' The supplier address block is hidden with display:none only when SupAddress
                    ' is not "Y" and the order has no supplier name.
                    strTemplateHtml = strTemplateHtml.Replace("[displaySupAdd]", "display:none;")
                    strTemplateHtml = strTemplateHtml.Replace("[CLIENTNAME]", " ")
                End If
                strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS1]", " ")
                strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS2]", " ")
                strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS3]", " ")
                strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS4]", " ")
                strTemplateHtml = strTemplateHtml.Replace("[Telephone]", "")
                strTemplateHtml = strTemplateHtml.Replace("[Fax]", "")
                strTemplateHtml = strTemplateHtml.Replace("[SUPPLIERGSTIN]", "")
            End If
            ' The store name comes from the CounterName session value.
            strTemplateHtml = strTemplateHtml.Replace("[Store]", Server.HtmlEncode(CStr(Session("CounterName"))))
            ' Inserting the fragment brings its remaining [ContactPerson] token into the template.
            ' That is why the contact replacement must follow this line.
            strTemplateHtml = strTemplateHtml.Replace("[DrawInformation]", strPurchasePrint1)
            ' Supplier_contact is set only on the SupAddress "Y" path with a supplier found.
            ' Otherwise it keeps its empty initial value and the token is cleared.
            strTemplateHtml = strTemplateHtml.Replace("[ContactPerson]", Server.HtmlEncode(Supplier_contact))
            Return strTemplateHtml
        Catch ex As Exception
            ' Records the method name, the exception message and the request URL. Nothing is
            ' rethrown, so the failure reaches the caller only as a Nothing result.
            objval.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Function

End Class
