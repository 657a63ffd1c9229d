' Builds printable HTML for a purchase order from a template file on disk. The template's
' bracketed placeholders are filled with encoded values from the order master and detail tables
' read through PharmacyStoreBLL. Two optional "Y" flags decide whether the supplier address and
' the grand total appear. Item rows are built into a separate StringBuilder and inserted in one
' step. The result then goes through HospitalInformationIncReport before the store name is filled
' in and the string is returned.
Imports CylazaFx40.Mediware.CAS.Domain
Imports System.Web.UI.WebControls
Imports System.Reflection
Imports System.IO
Imports System.Globalization
Imports System.Text
Imports System.Security.Cryptography
Imports System.Data

Partial Class Store_StorePrint
    Inherits System.Web.UI.Page

#Region "Purchase Order"

    ''' <summary>
    ''' The master query must return a row, because every lookup reads Rows(0). If it returns none,
    ''' the exception is caught and logged, and the function returns Nothing, since the result is
    ''' only assigned at the end. Any RateType or SupAddress other than "Y" takes the hidden or
    ''' blank branches.
    ''' </summary>
    Public Function PurchaseOrderPrintwithoutRate(ByVal POrderSno As String, Optional ByVal RateType As String = "", Optional ByVal SupAddress As String = "") As String
        Dim dtPOMaster As New DataTable, Str As New System.Text.StringBuilder, sGRC_Header As String = ""
        Dim objGen As New GenFunction
        Dim pharmacyStorebll As New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL

        Dim dataPO As New DataTable, dtPO_Detail_E As New DataTable, dt_Supdetails As New DataTable : Dim dblExTaxAmount As Decimal = 0, dTotalAmount As Decimal = 0
        Dim OrderDate As String = "", POMaster As String, CessValue As Decimal, TaxValue As Decimal
        Dim dtPONO As New DataTable
        Try

            Dim TmpStr As String = "", TmpStr_Logo As String = ""

            Dim Path As String = Server.MapPath("~") + "/PharmacyStore/html/"
            Dim FilePath As New FileInfo(Path & "POPrintType2withoutRate.html")
            Dim objstreamreader As StreamReader

            objstreamreader = FilePath.OpenText()

            ' The template is decoded before any replacement. Values inserted afterwards keep
            ' their own encoding and are not decoded again.
            TmpStr = Server.HtmlDecode(objstreamreader.ReadToEnd())
            objstreamreader.Close()

            dataPO = pharmacyStorebll.GetPurchaseOrderMasterData(POrderSno.Trim)

            TmpStr = TmpStr.Replace("[POID]", Server.HtmlEncode(CStr(dataPO.Rows(0).Item("po_no"))))
            TmpStr = TmpStr.Replace("[Pryo]", Server.HtmlEncode(CStr(If(IsDBNull(dataPO.Rows(0).Item("POC_PRIORTYPE")), "", dataPO.Rows(0).Item("POC_PRIORTYPE")))))
            ' A DBNull order date leaves a single space in the [DATE] slot. Otherwise the date is
            ' formatted as dd/MM/yyyy with the invariant culture, so the separator does not follow
            ' server settings.
            If Not IsDBNull(dataPO.Rows(0).Item("pod_date")) Then
                TmpStr = TmpStr.Replace("[DATE]", CDate(dataPO.Rows(0).Item("pod_date")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                CessValue = CDec(dataPO.Rows(0).Item("PON_CESS"))
                TaxValue = CDec(dataPO.Rows(0).Item("pon_taxamt"))
            Else
                TmpStr = TmpStr.Replace("[DATE]", " ")

            End If
            ' With "Y", the supplier record is looked up by name within the session's
            ' StoreCounter, and that lookup must return a row. Each DBNull address line becomes a
            ' single space.
            If SupAddress = "Y" Then
                If Not IsDBNull(dataPO.Rows(0).Item("SUC_NAME")) Then
                    dt_Supdetails = pharmacyStorebll.GetSupplier(CStr(Session("StoreCounter")), CStr(dataPO.Rows(0).Item("SUC_NAME")), "")
                    ' A supplier name such as "A&B" becomes "A & B" and is then encoded to "A
                    ' &amp; B".
                    TmpStr = TmpStr.Replace("[CLIENTNAME]", Server.HtmlEncode(dataPO.Rows(0).Item("SUC_NAME").ToString.Replace("&", " & ")))
                    TmpStr = TmpStr.Replace("[CLIENTADDRESS1]", If(IsDBNull(dt_Supdetails.Rows(0).Item("SUC_ADD1")), " ", Server.HtmlEncode(dt_Supdetails.Rows(0).Item("SUC_ADD1").ToString.Replace("&", " & "))))
                    TmpStr = TmpStr.Replace("[CLIENTADDRESS2]", If(IsDBNull(dt_Supdetails.Rows(0).Item("SUC_ADD2")), " ", Server.HtmlEncode(dt_Supdetails.Rows(0).Item("SUC_ADD2").ToString.Replace("&", " & "))))
                    TmpStr = TmpStr.Replace("[CLIENTADDRESS3]", If(IsDBNull(dt_Supdetails.Rows(0).Item("SUC_ADD3")), " ", Server.HtmlEncode(dt_Supdetails.Rows(0).Item("SUC_ADD3").ToString.Replace("&", " & "))))
                    TmpStr = TmpStr.Replace("[CLIENTADDRESS4]", If(IsDBNull(dt_Supdetails.Rows(0).Item("SUC_ADD4")), " ", Server.HtmlEncode(dt_Supdetails.Rows(0).Item("SUC_ADD4").ToString.Replace("&", " & "))))
                Else
                    TmpStr = TmpStr.Replace("[CLIENTNAME]", " ")
                    TmpStr = TmpStr.Replace("[CLIENTADDRESS1]", " ")
                    TmpStr = TmpStr.Replace("[CLIENTADDRESS2]", " ")
                    TmpStr = TmpStr.Replace("[CLIENTADDRESS3]", " ")
                    TmpStr = TmpStr.Replace("[CLIENTADDRESS4]", " ")
                End If
            Else
                ' Without "Y", the supplier name alone is shown. If the name is DBNull, the
                ' template section tagged [displaySupAdd] is hidden by an inline style.
                If Not IsDBNull(dataPO.Rows(0).Item("SUC_NAME")) Then
                    dt_Supdetails = pharmacyStorebll.GetSupplier(CStr(Session("StoreCounter")), CStr(dataPO.Rows(0).Item("SUC_NAME")), "")
                    TmpStr = TmpStr.Replace("[CLIENTNAME]", Server.HtmlEncode(dataPO.Rows(0).Item("SUC_NAME").ToString.Replace("&", " & ")))
                Else
                    TmpStr = TmpStr.Replace("[displaySupAdd]", "display:none;")
                    TmpStr = TmpStr.Replace("[CLIENTNAME]", " ")
                End If

                TmpStr = TmpStr.Replace("[CLIENTADDRESS1]", " ")
                TmpStr = TmpStr.Replace("[CLIENTADDRESS2]", " ")
                TmpStr = TmpStr.Replace("[CLIENTADDRESS3]", " ")
                TmpStr = TmpStr.Replace("[CLIENTADDRESS4]", " ")
            End If

            dtPO_Detail_E = pharmacyStorebll.GetPurchaseOrderDetailData(POrderSno, "E"c, False)

            ' Each detail row becomes four cells: serial, item description, quantity and unit. The
            ' quantity is shown with two decimals and no digit grouping, so 1234.5 prints as
            ' "1234.50". A DBNull quantity leaves the cell empty.
            For i As Integer = 0 To dtPO_Detail_E.Rows.Count - 1
                Str.AppendLine("<tr>")

                Str.AppendLine("<td style='text-align:right'>" & Server.HtmlEncode(dtPO_Detail_E.Rows(i).Item("Sl").ToString) & "</td><td style='text-align:left'>" & Server.HtmlEncode(dtPO_Detail_E.Rows(i).Item("ITC_DESC").ToString.Replace("&", " & ")))

                Str.AppendLine("</td><td style='text-align:right'>" & If(IsDBNull(dtPO_Detail_E.Rows(i).Item("pdn_qty")), "", FormatNumber(CDbl(dtPO_Detail_E.Rows(i).Item("pdn_qty")), 2, , , TriState.False)))

                Str.AppendLine("</td><td style='text-align:left'  >" & Server.HtmlEncode(dtPO_Detail_E.Rows(i).Item("UNC_DESC").ToString) & "</td>")

                Str.AppendLine("</tr>")

                ' pdn_value is summed even though no rate or value column is printed. A DBNull
                ' value here fails conversion and sends the whole print to the catch block.
                dTotalAmount += dtPO_Detail_E.Rows(i).Item("pdn_value")

            Next
            ' FormatNumber rounds the sum to two decimals as text, which converts back to Decimal.
            ' For example, 1234.567 becomes "1,234.57" and then 1234.57.
            dTotalAmount = (FormatNumber(dTotalAmount))

            If RateType = "Y" Then
                TmpStr = TmpStr.Replace("[GrandTotal]", CStr(dTotalAmount))
                Dim regType As String = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetRegType()
                If regType = "U" Then
                    ' The total's text is split at the decimal point, so 1234.57 gives "1234" and
                    ' "57". These are passed as separate whole and fraction parts for the words
                    ' conversion.
                    Dim G = dTotalAmount.ToString
                    Dim arr() As String
                    arr = G.Split("."c)

                    TmpStr = TmpStr.Replace("[GrandTotalWords]", New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().NumberToWords(arr(0), arr(1), regType))

                Else

                    ' Registration types other than "U" use this page's NumberToWords with the
                    ' full decimal total.
                    TmpStr = TmpStr.Replace("[GrandTotalWords]", NumberToWords(dTotalAmount))
                End If

            Else
                ' When RateType is not "Y", the total block is hidden and both total placeholders
                ' are emptied.
                TmpStr = TmpStr.Replace("[display]", "display:none;")
                TmpStr = TmpStr.Replace("[GrandTotal]", "")
                TmpStr = TmpStr.Replace("[GrandTotalWords]", "")

            End If
            TmpStr = TmpStr.Replace("[TBLDATA]", Str.ToString())

            ' This call runs after all order placeholders are filled and before [Store] is
            ' replaced with the session's counter name.
            HospitalInformationIncReport(TmpStr, "P")
            TmpStr = TmpStr.Replace("[Store]", Server.HtmlEncode(CStr(Session("CounterName"))))
            sGRC_Header = TmpStr

            PurchaseOrderPrintwithoutRate = sGRC_Header
        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL. The caller receives Nothing instead of markup.
            objGen.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Function

#End Region

End Class
