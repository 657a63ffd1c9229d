' Builds printable HTML for three store reports: supplier-wise pending orders over a date range, a
' quotation addressed to a supplier or manufacturer, and a purchase return. Each path reads an
' HTML template from disk and HTML-decodes it. It then replaces bracketed placeholders with values
' from PharmacyStoreBLL data tables and puts the finished markup into PrintAreaDiv. The quotation
' and purchase return paths pass one template string by reference through helper methods in a
' fixed order, each helper filling its own placeholders. Failures are caught in each method,
' written to the log through GenFunction, and reported to the user with a ShowError script.
Imports Cylaza.Mediware.CAS.Domain
Imports System.IO
Imports System.Text
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web


Partial Class Store_StorePrint
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Renders pending orders between fdate and tdate, with val passed unchanged to
    ''' GetSupplierwiseDetails as a filter. A bold supplier row is written only when SUC_NAME
    ''' differs from the previous row, so grouping holds only if the rows arrive ordered by
    ''' supplier. Otherwise the same supplier heading appears again further down. An omitted date
    ''' parameter is Nothing, which for Date is 01/01/0001.
    ''' </summary>
    Private Sub Partywiseprintingprint(Optional ByVal fdate As Date = Nothing, Optional ByVal tdate As Date = Nothing, Optional ByVal val As String = "")

        Dim strContent As String = ""

        Dim i As Integer = 0


        Dim objReader As StreamReader

        Dim objDtCus As New DataTable
        Dim objHBL As HospitalBLL

        Dim objHtmlTextWriter As HtmlTextWriter
        Dim objPharBLL As PharmacyStoreBLL
        Dim sb As StringBuilder
        Dim sw As IO.StringWriter
        Dim sm As StringBuilder
        Dim sbrpt, strPath As String
        Dim strhtml As String

        Dim FInfo As System.IO.FileInfo
        Dim strUserName As String
        Dim fcdate As Date
        Dim lintI As Integer
        Dim objGenFun As GenFunction
        Dim strSupplier As String
        Dim strPrevSupplier As String
        Dim tcdate As Date
        Try
            spTitle.InnerText = ""

            ' This template lives in the site-root html folder, not in PharmacyStore/html like the
            ' other two reports.
            strPath = Server.MapPath("~") & "\html\"
            FInfo = New System.IO.FileInfo(strPath & "purchaseordermarking.htm")
            objReader = FInfo.OpenText()
            ' Decoding before any Replace call turns entities in the template back into
            ' characters, so the placeholders match as literal text.
            strContent = Server.HtmlDecode(objReader.ReadToEnd())
            objReader.Close()

            objHBL = New HospitalBLL()
            strSupplier = ""
            strPrevSupplier = ""
            objPharBLL = New PharmacyStoreBLL()
            objDtCus = New DataTable
            sm = New StringBuilder()
            sb = New StringBuilder
            sbrpt = ""
            lintI = 0
            strhtml = ""
            strUserName = ""
            objGenFun = New GenFunction

            ' fcdate and tcdate are used only for the heading text; the query at the next step
            ' receives the original fdate and tdate.
            objGenFun.ConvertToDate(fdate, fcdate, "dd/MM/yyyy")
            objGenFun.ConvertToDate(tdate, tcdate, "dd/MM/yyyy")
            objDtCus = objPharBLL.GetSupplierwiseDetails(fdate, tdate, val)


            ' With no rows, the header block is never filled and [Date] and [Supplier1] stay in
            ' the template. sb stays empty, so [Details] is replaced with an empty string.
            If objDtCus.Rows.Count > 0 Then
                HospitalInformationIncReport(strContent, "")
                strContent = strContent.Replace("[Date]", "")
                strContent = strContent.Replace("[Supplier1]", "")
                ' The dates are joined with &, so they print in the current culture's default date
                ' form, not necessarily dd/MM/yyyy.
                sb.AppendLine("<h3 style='text-align:center;'>Supplier Wise Pending Order From: " & fcdate & "    To:" & tcdate & "</h3>")
                sb.AppendLine("<div>")
                sb.AppendLine("<table id='tblprintPartywise' class='TableData' style='width:100%;border: 1px solid gray;overflow:scroll;'>")
                sb.AppendLine("<tr style='border-bottom: 1px solid gray;'>")
                sb.AppendLine("<th class='TableHead' align='left' style='width:15%;font-weight:bold;font-size:14px;height:30px;'>Order Date</th>")
                sb.AppendLine("<th class='TableHead' align='left' style='font-weight:bold;font-size:14px;height:30px;' >Type</th>")
                sb.AppendLine("<th class='TableHead' align='left' style='font-weight:bold;font-size:14px;height:30px;' >Medicine Name</th>")
                sb.AppendLine("<th class='TableHead' align='right' style='font-weight:bold;font-size:14px;height:30px;' >Quantity</th>")
                sb.AppendLine("</tr>")
                For i = 0 To objDtCus.Rows.Count - 1
                    strSupplier = objDtCus.Rows(i).Item("SUC_NAME")
                    ' strPrevSupplier starts as an empty string, so the first row with a non-empty
                    ' supplier name always opens a supplier group.
                    If strPrevSupplier <> strSupplier Then
                        sb.AppendLine("<tr>")
                        ' The supplier name is proper-cased and then encoded; the order date, type
                        ' and medicine name of that same row follow on the next row.
                        sb.AppendLine("<td colspan='6' class='TableData' style='font-size:14px;height:20px;font-weight:bold;'>" & Server.HtmlEncode(StrConv(objDtCus.Rows(i).Item("SUC_NAME").ToString(), VbStrConv.ProperCase, 0)) & "</td>")
                        sb.AppendLine("</tr>")
                        sb.AppendLine("<tr>")
                        ' The date cell uses the value's own ToString form, so its format depends
                        ' on the column type and the current culture.
                        sb.AppendLine("<td class='TableData' style='height:20px;'>" & Server.HtmlEncode(objDtCus.Rows(i).Item("OR_DATE").ToString()) & "</td>")
                        ' Ampersands are padded with spaces before proper-casing. HtmlEncode then
                        ' emits each one as &amp;.
                        sb.AppendLine("<td class='TableData' style='height:20px;text-align:left'>" & Server.HtmlEncode(StrConv(objDtCus.Rows(i).Item("MCC_ALIAS").ToString().Replace("&", " & "), VbStrConv.ProperCase, 0)) & "</td>")
                        sb.AppendLine("<td class='TableData' style='height:20px;text-align:left'>" & Server.HtmlEncode(StrConv(objDtCus.Rows(i).Item("ITC_DESC").ToString().Replace("&", " & "), VbStrConv.ProperCase, 0)) & "</td>")
                        ' The "##.00" pattern always shows two decimals and drops a zero whole
                        ' part: 12 prints as "12.00" and 0.5 as ".50".
                        sb.AppendLine("<td class='TableData' style='height:20px;text-align:right'>" & Format(objDtCus.Rows(i).Item("ORN_MANUAL"), "##.00") & "</td>")
                    Else
                        ' A row of an already-open supplier group is the same four cells without
                        ' the bold supplier row above it.
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData' style='height:20px;'>" & Server.HtmlEncode(objDtCus.Rows(i).Item("OR_DATE").ToString()) & "</td>")
                        sb.AppendLine("<td class='TableData' style='height:20px;text-align:left'>" & Server.HtmlEncode(StrConv(objDtCus.Rows(i).Item("MCC_ALIAS").ToString().Replace("&", " & "), VbStrConv.ProperCase, 0)) & "</td>")
                        sb.AppendLine("<td class='TableData' style='height:20px;text-align:left'>" & Server.HtmlEncode(StrConv(objDtCus.Rows(i).Item("ITC_DESC").ToString().Replace("&", " & "), VbStrConv.ProperCase, 0)) & "</td>")
                        sb.AppendLine("<td class='TableData' style='height:20px;text-align:right'>" & Format(objDtCus.Rows(i).Item("ORN_MANUAL"), "##.00") & "</td>")
                    End If
                    ' Recording the supplier after each row is what lets the next iteration decide
                    ' whether a new group heading is needed.
                    strPrevSupplier = strSupplier
                Next
                ' This tag ends the last data row and closes the table.
                sb.AppendLine(" </tr>  </table>")
                sb.AppendLine("</div>")
            End If

            sw = New StringWriter()
            objHtmlTextWriter = New HtmlTextWriter(sw)

            ' The table replaces [Details] only after the header placeholders are done, so text
            ' inside the table can't be matched by those earlier replacements.
            strContent = strContent.Replace("[Details]", sb.ToString())
            Me.PrintAreaDiv.InnerHtml = strContent
        Catch ex As Exception
            ' A fresh GenFunction is created for logging here, because this method keeps its
            ' GenFunction instance local to the Try block.
            Dim objLogFun As New GenFunction()
            objLogFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            objLogFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the quotation identified by SlNo, with AMT shown as the total exactly as passed in
    ''' and never recomputed from the detail rows. The header is filled before the detail table.
    ''' FillQuotationMaster catches its own errors, so a failure there still lets the details render
    ''' into a partly filled template.
    ''' </summary>
    Public Sub QuotationManufAndSupWisePrinting(ByVal SlNo As String, ByVal AMT As String)

        Try
            Dim dtHospName As New DataTable
            Dim objReader As StreamReader
            Dim _FileData As String = ""
            Dim Sufix As String = ""
            Dim strPath As String
            Dim FInfo As System.IO.FileInfo

            ' The template path is built with forward slashes under PharmacyStore/html.
            strPath = Server.MapPath("~") + "/PharmacyStore/html/"
            FInfo = New System.IO.FileInfo(strPath & "QuotationManufactureWiseAndSupplierWise.htm")
            objReader = FInfo.OpenText()
            _FileData = Server.HtmlDecode(objReader.ReadToEnd())
            objReader.Close()
            FillQuotationMaster(_FileData, SlNo)

            GetQuotatinDetails(_FileData, SlNo, AMT)
            Me.PrintAreaDiv.InnerHtml = _FileData
            ' These scripts target window.parent, showing its DivMainPage and hiding its
            ' divPageLoad element once the markup is in place.
            objGenFun.RunScript(Me, "window.parent.$('#DivMainPage').css('display','');", True)
            objGenFun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');", True)
            If Request("Module") = "PS" Then
            End If
        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the quotation header from the first master row: number, date, print time, preparer and
    ''' a client block. The client block comes from the supplier when SUC_NAME is set, or else from
    ''' the manufacturer when QUC_MFCODE is set. With neither, every client placeholder becomes a
    ''' single space.
    ''' </summary>
    Sub FillQuotationMaster(ByRef _FileData As String, ByVal Slno As String)
        Dim dtHospName, objDT, _dtSupplier, _dtManuf As DataTable

        Dim _sb As StringBuilder
        Dim _PharBLL As PharmacyStoreBLL
        Dim _PrintDateTime As String
        Try
            _sb = New StringBuilder()
            dtHospName = New DataTable
            _PrintDateTime = ""
            _dtSupplier = New DataTable
            _dtManuf = New DataTable
            _PharBLL = New PharmacyStoreBLL()
            objDT = New PharmacyStoreBLL().GetManufAndSupplierWiseQutationMasterData(Slno)

            ' With no master row, none of the header placeholders are replaced and they stay in
            ' the printed page.
            If objDT.Rows.Count > 0 Then
                If Not IsDBNull(objDT.Rows(0).Item("QU_NO")) Then
                    ' The search text includes a leading space, so the template must have a space
                    ' before [Quotation#]; that space is removed along with the placeholder.
                    _FileData = _FileData.Replace(" [Quotation#]", Server.HtmlEncode(StrConv(objDT.Rows(0).Item("QU_NO"), VbStrConv.ProperCase)))
                End If
                If Not IsDBNull(objDT.Rows(0).Item("QUD_DATE")) Then
                    ' The date is formatted as dd/MM/yyyy and is only replaced when QUD_DATE is
                    ' not null.
                    _FileData = _FileData.Replace("[Date]", StrConv(New GenFunction().GetDateString(objDT.Rows(0).Item("QUD_DATE"), "dd/MM/yyyy"), VbStrConv.ProperCase))
                End If


                ' InvariantCulture keeps the 12-hour clock and the AM/PM marker fixed whatever the
                ' server culture is: a time of 14:05:09 prints as 02:05:09 PM.
                _PrintDateTime = Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                _FileData = _FileData.Replace("[date&time]", _PrintDateTime)
                _FileData = _FileData.Replace("[PreparedBy]", Server.HtmlEncode(StrConv(Session("UserName"), VbStrConv.ProperCase)))
                If Not IsDBNull(objDT.Rows(0).Item("SUC_NAME")) Then
                    ' The supplier is looked up by the session's store counter and the name. The
                    ' address fields below read row 0 of that lookup, so an empty result ends in
                    ' the Catch and leaves the rest of the client placeholders unfilled.
                    _dtSupplier = _PharBLL.GetSupplier(Session("StoreCounter"), objDT.Rows(0).Item("SUC_NAME"), "")
                    ' Each '&' is padded with spaces before encoding, and a null address, email or
                    ' phone field becomes a single space.
                    _FileData = _FileData.Replace("[CLIENTNAME]", Server.HtmlEncode(objDT.Rows(0).Item("SUC_NAME").ToString().Replace("&", " & ")))
                    _FileData = _FileData.Replace("[CLIENTADDRESS1]", Server.HtmlEncode(If(IsDBNull(_dtSupplier.Rows(0).Item("SUC_ADD1")), " ", _dtSupplier.Rows(0).Item("SUC_ADD1").ToString().Replace("&", " & "))))
                    _FileData = _FileData.Replace("[CLIENTADDRESS2]", Server.HtmlEncode(If(IsDBNull(_dtSupplier.Rows(0).Item("SUC_ADD2")), " ", _dtSupplier.Rows(0).Item("SUC_ADD2").ToString().Replace("&", " & "))))
                    _FileData = _FileData.Replace("[CLIENTADDRESS3]", Server.HtmlEncode(If(IsDBNull(_dtSupplier.Rows(0).Item("SUC_ADD3")), " ", _dtSupplier.Rows(0).Item("SUC_ADD3").ToString().Replace("&", " & "))))
                    _FileData = _FileData.Replace("[CLIENTADDRESS4]", Server.HtmlEncode(If(IsDBNull(_dtSupplier.Rows(0).Item("SUC_ADD4")), " ", _dtSupplier.Rows(0).Item("SUC_ADD4").ToString().Replace("&", " & "))))
                    _FileData = _FileData.Replace("[CLIENTEMAIL]", Server.HtmlEncode(If(IsDBNull(_dtSupplier.Rows(0).Item("SUC_EMAIL")), " ", _dtSupplier.Rows(0).Item("SUC_EMAIL").ToString().Replace("&", " & "))))
                    _FileData = _FileData.Replace("[Phone]", Server.HtmlEncode(If(IsDBNull(_dtSupplier.Rows(0).Item("SUC_PHONE")), " ", _dtSupplier.Rows(0).Item("SUC_PHONE").ToString())))
                ElseIf Not IsDBNull(objDT.Rows(0).Item("QUC_MFCODE")) Then
                    ' Manufacturer details come from row 0 of the GetManuf lookup for QUC_MFCODE.
                    ' Email here is not padded around '&', unlike in the supplier branch.
                    _dtManuf = _PharBLL.GetManuf(objDT.Rows(0).Item("QUC_MFCODE"))
                    _FileData = _FileData.Replace("[CLIENTNAME]", Server.HtmlEncode(If(IsDBNull(_dtManuf.Rows(0).Item("MFC_DESC")), " ", _dtManuf.Rows(0).Item("MFC_DESC").ToString().Replace("&", " & "))))
                    _FileData = _FileData.Replace("[CLIENTADDRESS1]", Server.HtmlEncode(If(IsDBNull(_dtManuf.Rows(0).Item("MFC_ADD1")), " ", _dtManuf.Rows(0).Item("MFC_ADD1").ToString().Replace("&", " & "))))
                    _FileData = _FileData.Replace("[CLIENTADDRESS2]", Server.HtmlEncode(If(IsDBNull(_dtManuf.Rows(0).Item("MFC_ADD2")), " ", _dtManuf.Rows(0).Item("MFC_ADD2").ToString().Replace("&", " & "))))
                    _FileData = _FileData.Replace("[CLIENTADDRESS3]", Server.HtmlEncode(If(IsDBNull(_dtManuf.Rows(0).Item("MFC_ADD3")), " ", _dtManuf.Rows(0).Item("MFC_ADD3").ToString().Replace("&", " & "))))
                    _FileData = _FileData.Replace("[CLIENTADDRESS4]", Server.HtmlEncode(If(IsDBNull(_dtManuf.Rows(0).Item("MFC_ADD4")), " ", _dtManuf.Rows(0).Item("MFC_ADD4").ToString().Replace("&", " & "))))
                    _FileData = _FileData.Replace("[CLIENTEMAIL]", Server.HtmlEncode(If(IsDBNull(_dtManuf.Rows(0).Item("MFC_EMAIL")), " ", _dtManuf.Rows(0).Item("MFC_EMAIL").ToString())))
                    _FileData = _FileData.Replace("[Phone]", Server.HtmlEncode(If(IsDBNull(_dtManuf.Rows(0).Item("MFC_PHONE")), " ", _dtManuf.Rows(0).Item("MFC_PHONE").ToString())))
                Else
                    ' A single space, not an empty string, is what prints for each client field
                    ' when the quotation has neither supplier nor manufacturer.
                    _FileData = _FileData.Replace("[CLIENTNAME]", " ")
                    _FileData = _FileData.Replace("[CLIENTADDRESS1]", " ")
                    _FileData = _FileData.Replace("[CLIENTADDRESS2]", " ")
                    _FileData = _FileData.Replace("[CLIENTADDRESS3]", " ")
                    _FileData = _FileData.Replace("[CLIENTADDRESS4]", " ")
                    _FileData = _FileData.Replace("[CLIENTEMAIL]", " ")
                    _FileData = _FileData.Replace("[Phone]", " ")
                End If

            End If
        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the nine-column detail table, one row per detail record, and writes AMT into [Total].
    ''' Each numeric cell passes through StrConv, which turns the value into its string form and
    ''' leaves digits unchanged. Only the description is HTML-encoded. A null field leaves its cell
    ''' empty rather than skipping the cell.
    ''' </summary>
    Public Sub GetQuotatinDetails(ByRef _FileData As String, ByVal SlNo As String, ByVal AMT As String)
        Dim _dt As DataTable
        Dim _StrBuilder As StringBuilder
        Dim _srno, SLno1, i As Integer
        Dim _Dtsl As DataTable

        Try
            _Dtsl = New DataTable
            _srno = 0
            _StrBuilder = New StringBuilder
            _dt = New DataTable
            _dt = New PharmacyStoreBLL().GetManufAndSupplierWiseQutationDetailData(SlNo)

            If _dt.Rows.Count > 0 Then
                ' The first row's SLNO decides later whether the table is inserted at all.
                SLno1 = _dt.Rows(0).Item("SLNO")
                _StrBuilder.Clear()
                _StrBuilder = New StringBuilder()
                _StrBuilder.AppendLine("<table id='tblPurClaim' width='100%' border='0' cellpadding='2'   cellspacing='0' style='margin-top: 40px;text-align: center;'>")
                _StrBuilder.AppendLine("<thead>")
                _StrBuilder.AppendLine("<tr style='border-bottom:1px solid black;'>")
                _StrBuilder.AppendLine("<th style='border-left:1px solid black;'>")
                _StrBuilder.AppendLine("Sl #")
                _StrBuilder.AppendLine("</th>")
                _StrBuilder.AppendLine("<th>")
                _StrBuilder.AppendLine("Description")
                _StrBuilder.AppendLine("</th>")
                _StrBuilder.AppendLine("<th>")
                _StrBuilder.AppendLine("Quantity")
                _StrBuilder.AppendLine("</th>")
                _StrBuilder.AppendLine("<th>")
                _StrBuilder.AppendLine("Free")
                _StrBuilder.AppendLine("</th>")
                _StrBuilder.AppendLine("<th>")
                _StrBuilder.AppendLine("Rate")
                _StrBuilder.AppendLine("</th>")
                _StrBuilder.AppendLine("<th>")
                _StrBuilder.AppendLine("Tax")
                _StrBuilder.AppendLine("</th>")
                _StrBuilder.AppendLine("<th>")
                _StrBuilder.AppendLine("Dis.Amt")
                _StrBuilder.AppendLine("</th>")
                _StrBuilder.AppendLine("<th>")
                _StrBuilder.AppendLine("Unit Rate")
                _StrBuilder.AppendLine("</th>")
                _StrBuilder.AppendLine("<th >")
                _StrBuilder.AppendLine("Amount")
                _StrBuilder.AppendLine("</th>")
                _StrBuilder.AppendLine("</tr>")
                _StrBuilder.AppendLine("</thead>")

                ' Each cell is opened and closed by the preceding "</td><td>" line, so the column
                ' count stays at nine even when values are null.
                For i = 0 To _dt.Rows.Count - 1
                    _StrBuilder.AppendLine("<tr>")
                    _StrBuilder.AppendLine("<td>")
                    If Not IsDBNull(_dt.Rows(i).Item("SLNO")) Then
                        _StrBuilder.AppendLine(StrConv(_dt.Rows(i).Item("SLNO"), VbStrConv.ProperCase))
                    End If
                    _StrBuilder.AppendLine("</td><td>")
                    If Not IsDBNull(_dt.Rows(i).Item("ITC_DESC")) Then
                        ' The description gets its '&' padded with spaces, is proper-cased, and is
                        ' then encoded.
                        _StrBuilder.AppendLine(Server.HtmlEncode(StrConv(_dt.Rows(i).Item("ITC_DESC").ToString().Replace("&", " & "), VbStrConv.ProperCase)))
                    End If
                    _StrBuilder.AppendLine("</td><td>")
                    If Not IsDBNull(_dt.Rows(i).Item("QUN_QTY")) Then
                        _StrBuilder.AppendLine(StrConv(_dt.Rows(i).Item("QUN_QTY"), VbStrConv.ProperCase))
                    End If
                    _StrBuilder.AppendLine("</td><td>")
                    If Not IsDBNull(_dt.Rows(i).Item("QUN_FREEQTY")) Then
                        _StrBuilder.AppendLine(StrConv(_dt.Rows(i).Item("QUN_FREEQTY"), VbStrConv.ProperCase))
                    End If
                    _StrBuilder.AppendLine("</td><td>")
                    If Not IsDBNull(_dt.Rows(i).Item("QUN_RATE")) Then
                        _StrBuilder.AppendLine(StrConv(_dt.Rows(i).Item("QUN_RATE"), VbStrConv.ProperCase))
                    End If
                    _StrBuilder.AppendLine("</td><td>")
                    If Not IsDBNull(_dt.Rows(i).Item("QUN_TAXAMT")) Then
                        _StrBuilder.AppendLine(StrConv(_dt.Rows(i).Item("QUN_TAXAMT"), VbStrConv.ProperCase))
                    End If
                    _StrBuilder.AppendLine("</td><td>")
                    If Not IsDBNull(_dt.Rows(i).Item("QUN_DISAMT")) Then
                        _StrBuilder.AppendLine(StrConv(_dt.Rows(i).Item("QUN_DISAMT"), VbStrConv.ProperCase))
                    End If
                    _StrBuilder.AppendLine("</td><td>")
                    If Not IsDBNull(_dt.Rows(i).Item("QUN_NETUNITRATE")) Then
                        _StrBuilder.AppendLine(StrConv(_dt.Rows(i).Item("QUN_NETUNITRATE"), VbStrConv.ProperCase))
                    End If
                    _StrBuilder.AppendLine("</td><td>")
                    If Not IsDBNull(_dt.Rows(i).Item("Value")) Then
                        _StrBuilder.AppendLine(StrConv(_dt.Rows(i).Item("Value"), VbStrConv.ProperCase))
                    End If
                    _StrBuilder.AppendLine("</td>")
                    _StrBuilder.AppendLine("</tr>")
                Next
                ' This empty full-width row draws a rule under the last item.
                _StrBuilder.AppendLine("<tr><td colspan='10' style='border-bottom:1px solid grey;' ></td></tr>")
                _StrBuilder.AppendLine("</table>")
                ' [Total] is replaced whenever detail rows exist, even if the table itself isn't
                ' inserted.
                _FileData = _FileData.Replace("[Total]", Server.HtmlEncode(StrConv(AMT, VbStrConv.ProperCase)))
                ' The table replaces " [QuotationDetails]", including its leading space, and only
                ' when the first SLNO is positive. With a first SLNO of 0, the placeholder stays
                ' in the page.
                If SLno1 > 0 Then
                    _FileData = _FileData.Replace(" [QuotationDetails]", _StrBuilder.ToString)

                End If
            Else
                ' With no detail rows, the match is on "[QuotationDetails]" without the leading
                ' space, and [Total] is left unfilled.
                _FileData = _FileData.Replace("[QuotationDetails]", "")
            End If

        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try

    End Sub

#Region "Store Purchase Return"
    ''' <summary>
    ''' Prints the purchase return identified by PurSlno. Decimal places come from the hospital
    ''' inventory settings, and the GRN quantity decimal defaults to 2 unless the session store
    ''' counter's parameters supply one. The GST flag is read from the GRN parameters of that store
    ''' counter.
    ''' </summary>
    Public Sub StorePurchaseReturn(ByVal PurSlno As String)
        'Decimal set from Hospital Master
        Dim HOInvDecimal As Integer
        Dim FInfo As System.IO.FileInfo
        Dim HOUnitrateDecimal As Integer
        Dim PSN_GRNQTYDECIMAL As Integer = 2

        Try
            Dim tmpdt As DataTable
            Dim _dtGRNParams As DataTable
            Dim strFile As String
            Dim GRNDetStatus As Boolean
            Dim isGST As Boolean
            Dim strPath As String
            Dim decp As DataTable = New PharmacyStoreBLL().GetInventorySettingsForHospital()
            ' HON_INVENTORYDECIMAL feeds the unit-rate decimal and HON_DECIMAL the invoice
            ' decimal; both read row 0, so the settings table must have a row.
            HOUnitrateDecimal = CInt(decp.Rows(0).Item("HON_INVENTORYDECIMAL"))
            HOInvDecimal = CInt(decp.Rows(0).Item("HON_DECIMAL"))

            ' Checking for Nothing before calling ToString keeps a missing session value from
            ' throwing; the default of 2 is then kept.
            If (Not IsNothing(Session("StoreCounter"))) AndAlso Session("StoreCounter").ToString.Trim.Length > 0 Then
                Dim GRNstoreParams As DataTable = New PharmacyStoreBLL().GetStoreParams(Session("StoreCounter"))
                PSN_GRNQTYDECIMAL = CInt(GRNstoreParams.Rows(0).Item("PSN_GRNQTYDECIMAL"))
            End If

            tmpdt = New DataTable
            _dtGRNParams = New DataTable
            strFile = ""
            Dim ReturnDet As Boolean
            Dim objReader As StreamReader
            Dim AddStr As String = ""
            isGST = False

            _dtGRNParams = New PharmacyStoreBLL().GetGRNbasedParameters(Trim(HttpContext.Current.Session("StoreCounter")))
            ' A null MHC_GST leaves GST off, and only a trimmed value of exactly "Y" turns it on,
            ' so "y" does not.
            If Not IsDBNull(_dtGRNParams.Rows(0).Item("MHC_GST")) Then
                If Trim(_dtGRNParams.Rows(0).Item("MHC_GST")) = "Y" Then
                    isGST = True
                End If
            End If

            strPath = Server.MapPath("~") & "/PharmacyStore/html/"
            ' The template file name is spelled PruchaseReturn.html and must match the file on
            ' disk exactly as written.
            FInfo = New System.IO.FileInfo(strPath & "PruchaseReturn.html")

            objReader = FInfo.OpenText()
            strFile = Server.HtmlDecode(objReader.ReadToEnd())
            objReader.Close()


            ' Hospital details are filled first, then the return master. FillPurreturnMaster's
            ' Boolean result is handed to PurchaseReturnDetails, which also receives the decimal
            ' settings and GST flag.
            GRNDetStatus = HospitalInformationIncReport(strFile, "P")
            ReturnDet = FillPurreturnMaster(strFile, PurSlno, HOInvDecimal, HOUnitrateDecimal, isGST)

            PurchaseReturnDetails(strFile, PurSlno, HOInvDecimal, HOUnitrateDecimal, isGST, ReturnDet, PSN_GRNQTYDECIMAL)

            ' The page shows the template only after all three fill steps have finished editing
            ' strFile.
            Me.PrintAreaDiv.InnerHtml = strFile
            objGenFun.RunScript(Me, "window.parent.$('#DivMainPage').css('display','');", True)
            objGenFun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');", True)
            If Request("Module") = "PS" Then
            End If
        Catch ex As Exception
            ' Any exception from the settings lookups, file read or fill steps lands here, so the
            ' print area keeps whatever it held before.
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try

    End Sub

#End Region

End Class
