' Builds printable HTML for two pharmacy store reports and puts it into PrintAreaDiv: an item
' master enquiry for one item and store, and a quotation enquiry for one quotation ID. Each report
' starts from an HTML template read from the PharmacyStore/html folder under the application root.
' The template is HTML-decoded, and its bracketed placeholders are then replaced with values from
' the data layer or the session. Both methods log any exception through GenFunction.AddToLogFile
' instead of rethrowing it. When an exception is logged, the print area is left unchanged.
Imports System.Text
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.StringWriter
Imports Microsoft.VisualBasic
Imports System.Net.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext
Imports System.Reflection.MethodBase
Imports System.Linq

Partial Class Store_StorePrint
    Inherits System.Web.UI.Page

#Region "ReportMethodsForPharmacy"
    ''' <summary>
    ''' Fills the ItemMasterEnquiry.htm template with three things: the hospital name, a combined
    ''' address line, and a four-column table of the item's master data. Only the first row returned
    ''' for ItemCode and StoreCode is shown.
    ''' </summary>
    Private Sub ItemMasterEnquiry(ByVal ItemCode As String, ByVal StoreCode As String)
        Dim storeContent As String = ""
        Try
            ' The title span is emptied, and the script on the next lines hides the .TitleDisplay
            ' elements, so this report shows only the template's own heading.
            spTitle.InnerText = ""
            Dim PrintPath As String
            PrintPath = Server.MapPath("~") + "/PharmacyStore/html/"

            Dim AppFile As FileInfo = New FileInfo(PrintPath + "ItemMasterEnquiry.htm")
            Dim HTMLReader As StreamReader = AppFile.OpenText()
            ' The template is HTML-decoded before any Replace call, so placeholders stored with
            ' encoded characters still match the literal bracket tokens searched for below.
            storeContent = Server.HtmlDecode(HTMLReader.ReadToEnd())
            HTMLReader.Close()

            Dim dtbl As New DataTable
            Dim objHospital As New Cylaza.Mediware.CAS.Domain.HospitalBLL
            Dim Address As String = ""
            Dim ItemMasterEnq As New DataTable
            Dim htmlTbl As New StringBuilder
            Dim objfunc As New GenFunction
            objfunc.RunScript(Me, "$('.TitleDisplay').hide();", True)
            dtbl = objHospital.RetrieveAsDt()
            ' Row 0 of the hospital table is read with no row check. An empty result throws here,
            ' and the Catch logs it. InvDecimal sets the number of decimal places for the sell and
            ' purchase prices.
            Dim InvDecimal As Integer = dtbl.Rows(0).Item("HON_INVENTORYDECIMAL")
            storeContent = storeContent.Replace("[HospitalName]", HtmlText(dtbl.Rows(0).Item("HospitalName")))
            ' The address is built from up to five optional columns. A part is joined with ", "
            ' only when Address already has text. Example: Address1 "A", Address2 null, Address4
            ' "C" and Phone "9" give "A, C<br/>Phone : 9".
            If Not (IsDBNull(dtbl.Rows(0).Item("HospitalAddress1"))) Then Address = HtmlText(dtbl.Rows(0).Item("HospitalAddress1"))
            If Not (IsDBNull(dtbl.Rows(0).Item("HospitalAddress2"))) Then
                If Address.Trim.Length > 0 Then
                    Address = Address & ", " & HtmlText(dtbl.Rows(0).Item("HospitalAddress2"))
                Else
                    Address = HtmlText(dtbl.Rows(0).Item("HospitalAddress2"))
                End If
            End If
            If Not IsDBNull(dtbl.Rows(0).Item("HospitalAddress4")) Then
                If Address.Trim.Length > 0 Then
                    Address = Address & ", " & HtmlText(dtbl.Rows(0).Item("HospitalAddress4"))
                Else
                    Address = HtmlText(dtbl.Rows(0).Item("HospitalAddress4"))
                End If
            End If
            If Not IsDBNull(dtbl.Rows(0).Item("HospitalPhone")) Then
                If Address.Trim.Length > 0 Then
                    Address = Address & "<br/>Phone : " & HtmlText(dtbl.Rows(0).Item("HospitalPhone"))
                Else
                    ' With no address text, the phone entry starts with its own line break. The
                    ' Address is then non-empty, so an email that follows is still joined with ",
                    ' Email : ".
                    Address = "<br/>Phone: " & HtmlText(dtbl.Rows(0).Item("HospitalPhone"))
                End If
            End If
            If Not IsDBNull(dtbl.Rows(0).Item("HospitalEmail")) Then
                If Address.Trim.Length > 0 Then
                    Address = Address & ", Email : " & HtmlText(dtbl.Rows(0).Item("HospitalEmail"))
                Else
                    Address = "Email : " & HtmlText(dtbl.Rows(0).Item("HospitalEmail"))
                End If
            End If
            storeContent = storeContent.Replace("[HospitalAddress]", Address)

            ' The enquiry can return Nothing or no rows. The check below covers both cases.
            ItemMasterEnq = (New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL).GetItemMasterEnquiry(ItemCode, StoreCode)

            ' When there is no data, htmlTbl stays empty, so [tbody] is replaced with an empty
            ' string. The page then shows only the hospital header.
            If Not IsNothing(ItemMasterEnq) AndAlso (ItemMasterEnq.Rows.Count > 0) Then
                htmlTbl.Clear()
                ' An empty thead is written before the body. Every body row then has a label cell,
                ' a colon cell, and value cells that fill the last two columns.
                htmlTbl.AppendLine("<thead>")
                htmlTbl.AppendLine("</thead><tbody>")
                htmlTbl.AppendLine("<tr>")
                htmlTbl.AppendLine("<td style='text-align:right;'><b>Item Code</b></td>")
                htmlTbl.AppendLine("<td>:</td>")
                ' For each field, a null column gives an empty cell of the same width. This keeps
                ' every row aligned whether or not the item has the value.
                If (Not IsDBNull(ItemMasterEnq.Rows(0).Item("ITEMCODE"))) Then
                    htmlTbl.AppendLine("<td colspan='2'>" & HtmlText(ItemMasterEnq.Rows(0).Item("ITEMCODE")) & "</td>")
                Else
                    htmlTbl.AppendLine("<td colspan='2'></td>")
                End If
                htmlTbl.AppendLine("</tr>")
                htmlTbl.AppendLine("<tr>")
                htmlTbl.AppendLine("<td style='text-align:right;'><b>Item Description</b></td>")
                htmlTbl.AppendLine("<td>:</td>")
                If (Not IsDBNull(ItemMasterEnq.Rows(0).Item("ITEMDESC"))) Then
                    htmlTbl.AppendLine("<td colspan='2'>" & HtmlText(ItemMasterEnq.Rows(0).Item("ITEMDESC")) & "</td>")
                Else
                    htmlTbl.AppendLine("<td colspan='2'></td>")
                End If
                htmlTbl.AppendLine("</tr>")
                htmlTbl.AppendLine("<tr>")
                htmlTbl.AppendLine("<td style='text-align:right;'><b>Item Short Description</b></td>")
                htmlTbl.AppendLine("<td>:</td>")
                ' The short description is always printed as the fixed text NA. No column is read
                ' for it.
                htmlTbl.AppendLine("<td colspan='2'>NA</td>")
                htmlTbl.AppendLine("</tr>")
                htmlTbl.AppendLine("<tr>")
                htmlTbl.AppendLine("<td style='text-align:right;'><b>Item Type</b></td>")
                htmlTbl.AppendLine("<td>:</td>")
                ' Item type, major code and minor code each fill two separate cells, a short value
                ' and a full value. Single-value fields use one cell with colspan 2 instead.
                If (Not IsDBNull(ItemMasterEnq.Rows(0).Item("ITEMTYPESHORT"))) Then
                    htmlTbl.AppendLine("<td>" & HtmlText(ItemMasterEnq.Rows(0).Item("ITEMTYPESHORT")) & "</td>")
                Else
                    htmlTbl.AppendLine("<td></td>")
                End If
                If (Not IsDBNull(ItemMasterEnq.Rows(0).Item("ITEMTYPE"))) Then
                    htmlTbl.AppendLine("<td>" & HtmlText(ItemMasterEnq.Rows(0).Item("ITEMTYPE")) & "</td>")
                Else
                    htmlTbl.AppendLine("<td></td>")
                End If
                htmlTbl.AppendLine("</tr>")
                htmlTbl.AppendLine("<tr>")
                htmlTbl.AppendLine("<td style='text-align:right;'><b>Major Code Description</b></td>")
                htmlTbl.AppendLine("<td>:</td>")
                If (Not IsDBNull(ItemMasterEnq.Rows(0).Item("MAJORCODESHORT"))) Then
                    htmlTbl.AppendLine("<td>" & HtmlText(ItemMasterEnq.Rows(0).Item("MAJORCODESHORT")) & "</td>")
                Else
                    htmlTbl.AppendLine("<td></td>")
                End If
                If (Not IsDBNull(ItemMasterEnq.Rows(0).Item("MAJORCODE"))) Then
                    htmlTbl.AppendLine("<td>" & HtmlText(ItemMasterEnq.Rows(0).Item("MAJORCODE")) & "</td>")
                Else
                    htmlTbl.AppendLine("<td></td>")
                End If
                htmlTbl.AppendLine("</tr>")
                htmlTbl.AppendLine("<tr>")
                htmlTbl.AppendLine("<td style='text-align:right;'><b>Minor Code Description</b></td>")
                htmlTbl.AppendLine("<td>:</td>")
                If (Not IsDBNull(ItemMasterEnq.Rows(0).Item("MINORCODESHORT"))) Then
                    htmlTbl.AppendLine("<td>" & HtmlText(ItemMasterEnq.Rows(0).Item("MINORCODESHORT")) & "</td>")
                Else
                    htmlTbl.AppendLine("<td></td>")
                End If
                If (Not IsDBNull(ItemMasterEnq.Rows(0).Item("MINORCODE"))) Then
                    htmlTbl.AppendLine("<td>" & HtmlText(ItemMasterEnq.Rows(0).Item("MINORCODE")) & "</td>")
                Else
                    htmlTbl.AppendLine("<td></td>")
                End If
                htmlTbl.AppendLine("</tr>")
                htmlTbl.AppendLine("<tr>")
                htmlTbl.AppendLine("<td style='text-align:right;'><b>Unit of Measurement</b></td>")
                htmlTbl.AppendLine("<td>:</td>")
                If (Not IsDBNull(ItemMasterEnq.Rows(0).Item("UNC_DESC"))) Then
                    htmlTbl.AppendLine("<td colspan='2'>" & HtmlText(ItemMasterEnq.Rows(0).Item("UNC_DESC")) & "</td>")
                Else
                    htmlTbl.AppendLine("<td colspan='2'></td>")
                End If
                htmlTbl.AppendLine("</tr>")

                htmlTbl.AppendLine("<tr>")
                htmlTbl.AppendLine("<td style='text-align:right;'><b>Narcotic Drug</b></td>")
                htmlTbl.AppendLine("<td>:</td>")
                If (Not IsDBNull(ItemMasterEnq.Rows(0).Item("NARCOTICDRUG"))) Then
                    ' The flag columns (narcotic, batch, active, stockable) treat exactly "N" as
                    ' the negative label. Any other non-null value gets the positive label.
                    htmlTbl.AppendLine("<td colspan='2'>" & IIf(ItemMasterEnq.Rows(0).Item("NARCOTICDRUG") = "N", "No", "Yes") & "</td>")
                Else
                    htmlTbl.AppendLine("<td colspan='2'></td>")
                End If
                htmlTbl.AppendLine("</tr>")
                htmlTbl.AppendLine("<tr>")
                htmlTbl.AppendLine("<td style='text-align:right;'><b>Batch or Non Batch</b></td>")
                htmlTbl.AppendLine("<td>:</td>")
                If (Not IsDBNull(ItemMasterEnq.Rows(0).Item("BATCHREQUIRED"))) Then
                    htmlTbl.AppendLine("<td colspan='2'>" & IIf(ItemMasterEnq.Rows(0).Item("BATCHREQUIRED") = "N", "Non-Batch Item", "Batch Item") & "</td>")
                Else
                    htmlTbl.AppendLine("<td colspan='2'></td>")
                End If
                htmlTbl.AppendLine("</tr>")
                htmlTbl.AppendLine("<tr>")
                htmlTbl.AppendLine("<td style='text-align:right;'><b>VED</b></td>")
                htmlTbl.AppendLine("<td>:</td>")
                If (Not IsDBNull(ItemMasterEnq.Rows(0).Item("VED"))) Then
                    htmlTbl.AppendLine("<td colspan='2'>" & HtmlText(ItemMasterEnq.Rows(0).Item("VED")) & "</td>")
                Else
                    htmlTbl.AppendLine("<td colspan='2'></td>")
                End If
                htmlTbl.AppendLine("</tr>")
                htmlTbl.AppendLine("<tr>")
                htmlTbl.AppendLine("<td style='text-align:right;'><b>Active Status</b></td>")
                htmlTbl.AppendLine("<td>:</td>")
                If (Not IsDBNull(ItemMasterEnq.Rows(0).Item("ACTIVESTATUS"))) Then
                    htmlTbl.AppendLine("<td colspan='2'>" & IIf(ItemMasterEnq.Rows(0).Item("ACTIVESTATUS") = "N", "No", "Yes") & "</td>")
                Else
                    htmlTbl.AppendLine("<td colspan='2'></td>")
                End If
                htmlTbl.AppendLine("</tr>")
                htmlTbl.AppendLine("<tr>")
                htmlTbl.AppendLine("<td style='text-align:right;'><b>Sell Price</b></td>")
                htmlTbl.AppendLine("<td>:</td>")
                If (Not IsDBNull(ItemMasterEnq.Rows(0).Item("SELLPRICE"))) Then
                    ' Prices are formatted to InvDecimal places, with no leading zero, no
                    ' parentheses for negatives and no digit grouping. Example: with InvDecimal 2,
                    ' 1234.5 becomes "1234.50" and 0.5 becomes ".50".
                    htmlTbl.AppendLine("<td colspan='2'>" + FormatNumber(ItemMasterEnq.Rows(0).Item("SELLPRICE"), InvDecimal, TriState.False, TriState.False, TriState.False) + "</td>")
                Else
                    htmlTbl.AppendLine("<td colspan='2'></td>")
                End If
                htmlTbl.AppendLine("</tr>")
                htmlTbl.AppendLine("<tr>")
                htmlTbl.AppendLine("<td style='text-align:right;'><b>Pur Price</b></td>")
                htmlTbl.AppendLine("<td>:</td>")
                If (Not IsDBNull(ItemMasterEnq.Rows(0).Item("PURPRICE"))) Then
                    htmlTbl.AppendLine("<td colspan='2'>" + FormatNumber(ItemMasterEnq.Rows(0).Item("PURPRICE"), InvDecimal, TriState.False, TriState.False, TriState.False) + "</td>")
                Else
                    htmlTbl.AppendLine("<td colspan='2'></td>")
                End If
                htmlTbl.AppendLine("</tr>")
                htmlTbl.AppendLine("<tr>")
                htmlTbl.AppendLine("<td style='text-align:right;'><b>Sales Tax</b></td>")
                htmlTbl.AppendLine("<td>:</td>")
                If (Not IsDBNull(ItemMasterEnq.Rows(0).Item("SALESTAX"))) Then
                    ' Sales tax is not passed through FormatNumber. It is printed as stored,
                    ' followed by a percent sign.
                    htmlTbl.AppendLine("<td colspan='2'>" & HtmlText(ItemMasterEnq.Rows(0).Item("SALESTAX")) & "" & "%" & "</td>")
                Else
                    htmlTbl.AppendLine("<td colspan='2'></td>")
                End If
                htmlTbl.AppendLine("</tr>")
                htmlTbl.AppendLine("<tr>")
                htmlTbl.AppendLine("<td style='text-align:right;'><b>Primary Store</b></td>")
                htmlTbl.AppendLine("<td>:</td>")
                If (Not IsDBNull(ItemMasterEnq.Rows(0).Item("PRIMARYSTORE"))) Then
                    htmlTbl.AppendLine("<td colspan='2'>" & HtmlText(ItemMasterEnq.Rows(0).Item("PRIMARYSTORE")) & "</td>")
                Else
                    htmlTbl.AppendLine("<td colspan='2'></td>")
                End If
                htmlTbl.AppendLine("</tr>")
                htmlTbl.AppendLine("<tr>")
                htmlTbl.AppendLine("<td style='text-align:right;'><b>Stocked Item</b></td>")
                htmlTbl.AppendLine("<td>:</td>")
                If (Not IsDBNull(ItemMasterEnq.Rows(0).Item("STOCKABLE"))) Then
                    htmlTbl.AppendLine("<td colspan='2'>" & IIf(ItemMasterEnq.Rows(0).Item("STOCKABLE") = "N", "No", "Yes") & "</td>")
                Else
                    htmlTbl.AppendLine("<td colspan='2'></td>")
                End If
                htmlTbl.AppendLine("</tr>")
                htmlTbl.AppendLine("<tr>")
                htmlTbl.AppendLine("<td style='text-align:right;'><b>Generic Name</b></td>")
                htmlTbl.AppendLine("<td>:</td>")
                If (Not IsDBNull(ItemMasterEnq.Rows(0).Item("CMC_DESC"))) Then
                    htmlTbl.AppendLine("<td colspan='2'>" & HtmlText(ItemMasterEnq.Rows(0).Item("CMC_DESC")) & "</td>")
                Else
                    htmlTbl.AppendLine("<td colspan='2'></td>")
                End If
                htmlTbl.AppendLine("</tr>")
                htmlTbl.AppendLine("</tbody>")
            End If


            ' The generated rows replace the [tbody] token. The finished page is shown only if
            ' every step above succeeded.
            storeContent = storeContent.Replace("[tbody]", htmlTbl.ToString())
            PrintAreaDiv.InnerHtml = storeContent

        Catch ex As Exception
            ' The log entry records the current method name, the exception message and the raw
            ' request URL. Nothing is rethrown, so the caller gets no signal of the failure.
            Dim objfunc As New GenFunction
            objfunc.AddToLogFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Maps a one-letter code to a label: "D" gives Damage and "E" gives Expiry. Any other value,
    ''' including the default "O" used when the argument is omitted, gives Others.
    ''' </summary>
    Public Function RtnTypeName(Optional ByVal TypeCode As String = "O") As String
        Dim rtn As String
        Select Case TypeCode
            Case "D"
                rtn = "Damage"
            Case "E"
                rtn = "Expiry"
            Case Else
                rtn = "Others"
        End Select
        Return rtn
    End Function

    ''' <summary>
    ''' Renders the quotation enquiry print for QTID using the QuotationEnquiryPrint.html template.
    ''' </summary>
    Public Sub QuotationEnquiryPrinting(ByVal QTID As String)
        ' objFunc is created before the Try so that the Catch block can use it for logging.
        Dim objFunc As New GenFunction

        Try

            Dim PrintPath As String
            Dim AppFile As FileInfo
            Dim HTMLReader As StreamReader
            Dim htmlstring As String = ""

            PrintPath = Server.MapPath("~") + "/PharmacyStore/html/"
            AppFile = New FileInfo(PrintPath + "QuotationEnquiryPrint.html")
            HTMLReader = AppFile.OpenText()
            ' As in the item enquiry, the template is decoded before its placeholders are filled.
            htmlstring = Server.HtmlDecode(HTMLReader.ReadToEnd())
            HTMLReader.Close()

            ' The template text goes first to LoadQutationEnquiry with the quotation ID, then to
            ' HospitalInformationIncReport with "P". The [Store] replacement and the assignment to
            ' the div come after both calls.
            LoadQutationEnquiry(htmlstring, QTID)
            HospitalInformationIncReport(htmlstring, "P")


            ' The store name comes from the CounterName session value. It passes through HtmlText
            ' before being inserted into the template.
            htmlstring = htmlstring.Replace("[Store]", HtmlText(Session("CounterName")))
            PrintAreaDiv.InnerHtml = htmlstring
        Catch ex As Exception
            objFunc.AddToLogFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region

End Class
