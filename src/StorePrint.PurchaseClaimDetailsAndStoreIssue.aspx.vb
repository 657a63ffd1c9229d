' Fills HTML print templates for pharmacy store documents by replacing bracketed tokens such as
' [IssueNo] or [PurClaimDetails] with encoded and formatted database values. StoreIssueInfo picks
' a template by issue type, reads and HTML-decodes it, and passes the same string through header,
' master, detail and licence fill methods. It then renders the result as a PDF into the response.
' DirectStoreIssueInfo follows the same read-and-fill path but puts the HTML into PrintAreaDiv
' instead. Each fill method takes the template ByRef, logs any exception and runs a client-side
' error script without rethrowing, so the caller keeps going with whatever tokens were already
' replaced.
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.PdfGenerator
Imports System.Data
Imports System.Text
Imports CylazaFx40.Mediware.CAS.Domain
Imports CylazaFx40.Mediware.CAS.Core
Imports System.Drawing.Printing
Imports System.Web.UI.WebControls
Imports WebConstants

Partial Class Store_StorePrint
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the purchase-claim line table for one claim and writes it into _FileData along with
    ''' the gross, tax, net and amount-in-words tokens. Gross is the sum of qty times rate over rows
    ''' that have a rate, and tax is the sum of non-null tax amounts. The per-line PDN_AMOUNT is
    ''' only displayed and never added to any total.
    ''' </summary>
    Public Sub GetPurchaseClaimDetails(ByRef _FileData As String, ByVal PurClaimSlNo As String)
        Try
            Dim dtPurClaimDetails As New DataTable
            Dim iSlNo As Integer = 0
            Dim sbPurClaimDetails As New StringBuilder
            Dim dGrossValue As Double = 0
            Dim dTaxAmount As Double = 0
            Dim dNetValue As Double = 0
            Dim sWords As String = ""
            Dim i As Integer

            ' Only the first settings row is read. If the table has no rows, Rows(0) throws and
            ' the Catch below logs it, leaving the template untouched. HON_DECIMAL sets how many
            ' decimals tax, rate, MRP and amount cells show.
            Dim dtRoundOffSettings As DataTable = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetInventorySettingsForHospital
            Dim iDecimalConstant As Integer = CInt(dtRoundOffSettings.Rows(0).Item("HON_DECIMAL"))

            ' Reads the GRN quantity decimal setting for the store counter held in
            ' Session("StoreCounter"). A missing row throws into the Catch.
            Dim iQtyDecimalConstant As Integer = CInt(New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetStoreParams(Session("StoreCounter")).Rows(0).Item("PSN_GRNQTYDECIMAL"))


            dtPurClaimDetails = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetPurchaseClaimDetails(Trim(PurClaimSlNo))

            ' When the claim has no rows, only [PurClaimDetails] is cleared (see the Else branch),
            ' so the total, prepared-by and words tokens stay in the template as literal text.
            If dtPurClaimDetails.Rows.Count > 0 Then

                ' The header defines ten columns, and the loop below must emit its cells in the
                ' same order. Only the first and last header cells carry side borders.
                sbPurClaimDetails.AppendLine("<table id='tblPurClaim' width='100%' border='0' cellpadding='2'  cellspacing='0' style='margin-top: 40px;text-align: center;'>")

                sbPurClaimDetails.AppendLine("<thead>")
                sbPurClaimDetails.AppendLine("<tr style='border-bottom:1px solid black;'>")


                sbPurClaimDetails.AppendLine("<th style='border-left:1px solid black;'>")
                sbPurClaimDetails.AppendLine("Sl #")
                sbPurClaimDetails.AppendLine("</th>")

                sbPurClaimDetails.AppendLine("<th>")
                sbPurClaimDetails.AppendLine("Description")
                sbPurClaimDetails.AppendLine("</th>")

                sbPurClaimDetails.AppendLine("<th>")
                sbPurClaimDetails.AppendLine("Type")
                sbPurClaimDetails.AppendLine("</th>")

                sbPurClaimDetails.AppendLine("<th>")
                sbPurClaimDetails.AppendLine("Qty")
                sbPurClaimDetails.AppendLine("</th>")

                sbPurClaimDetails.AppendLine("<th>")
                sbPurClaimDetails.AppendLine("Batch #")
                sbPurClaimDetails.AppendLine("</th>")

                sbPurClaimDetails.AppendLine("<th>")
                sbPurClaimDetails.AppendLine("Exp. Date")
                sbPurClaimDetails.AppendLine("</th>")

                sbPurClaimDetails.AppendLine("<th>")
                sbPurClaimDetails.AppendLine("Tax")
                sbPurClaimDetails.AppendLine("</th>")

                sbPurClaimDetails.AppendLine("<th>")
                sbPurClaimDetails.AppendLine("P.Rate")
                sbPurClaimDetails.AppendLine("</th>")

                sbPurClaimDetails.AppendLine("<th>")
                sbPurClaimDetails.AppendLine("MRP")
                sbPurClaimDetails.AppendLine("</th>")

                sbPurClaimDetails.AppendLine("<th style='border-right:1px solid black;'>")
                sbPurClaimDetails.AppendLine("Amount")
                sbPurClaimDetails.AppendLine("</th>")

                sbPurClaimDetails.AppendLine("</tr>")
                sbPurClaimDetails.AppendLine("</thead>")


                ' iSlNo counts the rows written, so the serial column runs 1, 2, 3 and so on
                ' regardless of the row order the query returns.
                For i = 0 To dtPurClaimDetails.Rows.Count - 1
                    iSlNo = iSlNo + 1
                    sbPurClaimDetails.AppendLine("<tr>")
                    sbPurClaimDetails.AppendLine("<td>")
                    sbPurClaimDetails.AppendLine(iSlNo.ToString)
                    sbPurClaimDetails.AppendLine("</td>")


                    '-----------------------Item Name----------------------------------------
                    sbPurClaimDetails.AppendLine("<td>")
                    If Not IsDBNull(dtPurClaimDetails.Rows(i).Item("ITC_DESC")) Then
                        ' Spaces are put around "&" before ProperCase so the word after it starts
                        ' a new word and gets capitalised, e.g. "salt&water" becomes "Salt &
                        ' Water". HtmlEncode runs last, so the "&" reaches the page as "&amp;".
                        sbPurClaimDetails.AppendLine(Server.HtmlEncode(StrConv(dtPurClaimDetails.Rows(i).Item("ITC_DESC").ToString.Replace("&", " & "), VbStrConv.ProperCase)))
                    End If
                    ' Closing one cell and opening the next in a single append means every cell is
                    ' emitted even when its value is null, which keeps the columns aligned under
                    ' the headers.
                    sbPurClaimDetails.AppendLine("</td><td>")

                    '--------------------------------------------------------------------

                    '-----------------------return type
                    If Not IsDBNull(dtPurClaimDetails.Rows(i).Item("PRC_RETTYPE")) Then
                        ' The return-type code is compared as a late-bound object against string
                        ' literals. O, D, E and R map to Others, Damage, Expiry and Rejected, and
                        ' any other code leaves the Type cell empty.
                        If dtPurClaimDetails.Rows(i).Item("PRC_RETTYPE") = "O" Then
                            sbPurClaimDetails.AppendLine(StrConv("Others", VbStrConv.ProperCase))
                        ElseIf dtPurClaimDetails.Rows(i).Item("PRC_RETTYPE") = "D" Then
                            sbPurClaimDetails.AppendLine(StrConv("Damage", VbStrConv.ProperCase))
                        ElseIf dtPurClaimDetails.Rows(i).Item("PRC_RETTYPE") = "E" Then
                            sbPurClaimDetails.AppendLine(StrConv("Expiry", VbStrConv.ProperCase))
                        ElseIf dtPurClaimDetails.Rows(i).Item("PRC_RETTYPE") = "R" Then
                            sbPurClaimDetails.AppendLine(StrConv("Rejected", VbStrConv.ProperCase))
                        End If
                    End If

                    sbPurClaimDetails.AppendLine("</td><td>")
                    '-----------------------return type

                    'delivery qty

                    If Not IsDBNull(dtPurClaimDetails.Rows(i).Item("PDN_QTY")) Then
                        ' The quantity is converted to text as it stands, with no FormatNumber, so
                        ' it shows whatever decimals the stored value has.
                        sbPurClaimDetails.AppendLine(StrConv(dtPurClaimDetails.Rows(i).Item("PDN_QTY"), VbStrConv.ProperCase))
                    End If
                    sbPurClaimDetails.AppendLine("</td><td>")

                    'delivery qty


                    If Not IsDBNull(dtPurClaimDetails.Rows(i).Item("ITC_BATCHNO")) Then
                        ' ProperCase lowercases every letter after the first in each word, so a
                        ' batch stored as "AB12C" prints as "Ab12c". HtmlEncode then escapes any
                        ' markup characters.
                        sbPurClaimDetails.AppendLine(Server.HtmlEncode(StrConv(dtPurClaimDetails.Rows(i).Item("ITC_BATCHNO"), VbStrConv.ProperCase)))
                    End If
                    sbPurClaimDetails.AppendLine("</td><td>")

                    If Not IsDBNull(dtPurClaimDetails.Rows(i).Item("ITD_EXPDATE")) Then
                        ' The expiry date is converted with CDate and printed as
                        ' day/month/four-digit year.
                        sbPurClaimDetails.AppendLine(StrConv(New GenFunction().GetDateString(CDate(dtPurClaimDetails.Rows(i).Item("ITD_EXPDATE")), "dd/MM/yyyy"), VbStrConv.ProperCase))
                    End If
                    sbPurClaimDetails.AppendLine("</td><td>")

                    If Not IsDBNull(dtPurClaimDetails.Rows(i).Item("PDN_TAXAMT")) Then
                        ' Tax is accumulated only for rows where it is non-null, so a null tax
                        ' counts as zero in the total rather than failing.
                        dTaxAmount = dTaxAmount + CDbl(dtPurClaimDetails.Rows(i).Item("PDN_TAXAMT"))
                        ' The last FormatNumber argument turns off digit grouping, so 1234.5 with
                        ' two decimals prints as "1234.50" with no thousands separator.
                        sbPurClaimDetails.AppendLine(StrConv(FormatNumber(CDbl(dtPurClaimDetails.Rows(i).Item("PDN_TAXAMT")), iDecimalConstant, TriState.UseDefault, TriState.UseDefault, TriState.False), VbStrConv.ProperCase))
                    End If
                    sbPurClaimDetails.AppendLine("</td><td>")

                    If Not IsDBNull(dtPurClaimDetails.Rows(i).Item("PDN_RATE")) Then
                        sbPurClaimDetails.AppendLine(StrConv(FormatNumber(CDbl(dtPurClaimDetails.Rows(i).Item("PDN_RATE")), iDecimalConstant, TriState.UseDefault, TriState.UseDefault, TriState.False), VbStrConv.ProperCase))
                        ' Gross adds qty times rate, for example 10 × 2.5 = 25. This runs only
                        ' when the rate is non-null, but if PDN_QTY is null here, CDbl(DBNull)
                        ' throws and the whole print falls into the Catch.
                        dGrossValue = dGrossValue + (CDbl(dtPurClaimDetails.Rows(i).Item("PDN_QTY")) * CDbl(dtPurClaimDetails.Rows(i).Item("PDN_RATE")))
                    End If
                    sbPurClaimDetails.AppendLine("</td><td>")

                    'mrp
                    If Not IsDBNull(dtPurClaimDetails.Rows(i).Item("ITN_MRP")) Then
                        sbPurClaimDetails.AppendLine(StrConv(FormatNumber(CDbl(dtPurClaimDetails.Rows(i).Item("ITN_MRP")), iDecimalConstant, TriState.UseDefault, TriState.UseDefault, TriState.False), VbStrConv.ProperCase))
                    End If
                    sbPurClaimDetails.AppendLine("</td><td>")
                    'mrp

                    If Not IsDBNull(dtPurClaimDetails.Rows(i).Item("PDN_AMOUNT")) Then
                        sbPurClaimDetails.AppendLine(StrConv(FormatNumber(CDbl(dtPurClaimDetails.Rows(i).Item("PDN_AMOUNT")), iDecimalConstant, TriState.UseDefault, TriState.UseDefault, TriState.False), VbStrConv.ProperCase))
                    End If
                    sbPurClaimDetails.AppendLine("</td>")

                    sbPurClaimDetails.AppendLine("</tr>")

                Next

                sbPurClaimDetails.AppendLine("</table>")

                ' Net is gross plus tax. For example, a gross of 25 and tax of 3 give 28.
                dNetValue = dGrossValue + dTaxAmount

                If iSlNo > 0 Then
                    _FileData = _FileData.Replace("[PurClaimDetails]", sbPurClaimDetails.ToString)
                Else
                    _FileData = _FileData.Replace("[PurClaimDetails]", "")
                End If

                ' The totals are written through StrConv's default Double-to-string conversion,
                ' not FormatNumber with iDecimalConstant. A net of 28.5 therefore prints as "28.5"
                ' and not "28.50".
                _FileData = _FileData.Replace("[GrossValue]", StrConv(dGrossValue, VbStrConv.ProperCase))
                _FileData = _FileData.Replace("[TaxAmount]", StrConv(dTaxAmount, VbStrConv.ProperCase))
                _FileData = _FileData.Replace("[NetAmount]", StrConv(dNetValue, VbStrConv.ProperCase))
                ' The preparer comes from Session("UserName"), proper-cased and HTML-encoded
                ' before it goes into the template.
                _FileData = _FileData.Replace("[PreparedBy]", Server.HtmlEncode(StrConv(Session("UserName"), VbStrConv.ProperCase)))

                ' The net value is converted to Decimal for NumberToWords. "Only" is appended
                ' straight after the words when they don't already contain it, and the result is
                ' proper-cased into [Rupees].
                sWords = NumberToWords(CDec(dNetValue))
                If Not sWords.Contains("Only") Then
                    sWords = sWords + "Only"
                End If
                _FileData = _FileData.Replace("[Rupees]", StrConv(sWords, VbStrConv.ProperCase))

            Else
                _FileData = _FileData.Replace("[PurClaimDetails]", "")
            End If
        Catch ex As Exception
            ' The log entry records the method name, the message and the raw request URL. The
            ' exception is not rethrown, so a caller keeps using _FileData with the tokens filled
            ' so far.
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " _
                & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

    'To get Issuing information for DirectStoreIssue
    Public Sub DirectStoreIssueInfo(ByVal SicSlNo As String)
        ' Shows a store issue on the page rather than as a PDF. The master is filled with an empty
        ' type, no line details are added, and the licence/TIN tokens are filled last.
        Try
            Dim sFileData As String = ""
            Dim hFile As System.IO.FileInfo
            Dim sPath As String
            Dim objText As System.IO.StreamReader
            ' Templates are resolved from the application root under PharmacyStore/html, so the
            ' file must exist on the server or OpenText throws into the Catch.
            sPath = Server.MapPath("~") & "/PharmacyStore/html/"
            hFile = New System.IO.FileInfo(sPath & "StoreIssuePrint.html")
            objText = hFile.OpenText()
            ' The whole template is HTML-decoded before any token is replaced, so entity-encoded
            ' markup in the file becomes live HTML. Values inserted afterwards are encoded by the
            ' fill methods and are not decoded again.
            sFileData = Server.HtmlDecode(objText.ReadToEnd())
            objText.Close()
            HospitalInformationIncReport(sFileData, "P") 'fill header details
            FillStoreIssueMaster(sFileData, SicSlNo, "")
            GetLicNumAndTinNum(sFileData)

            ' The filled HTML goes into the page's print div. The next two scripts then show the
            ' parent's main page and hide its loading panel, so the user sees the finished
            ' content.
            PrintAreaDiv.InnerHtml = sFileData
            objGenFun.RunScript(Me, "window.parent.$('#DivMainPage').css('display','');", True)
            objGenFun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');", True)
            If Request("Module") = "PS" Then
            End If

        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " _
                & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

    ''' <summary>
    ''' The type argument selects the template. "D" uses DirectStoreIssue.htm, "SS" uses
    ''' StoreToStoreIssue.htm, and anything else uses StoreIssuePrint.html. sbalance is passed on
    ''' only for type "S".
    ''' </summary>
    Public Sub StoreIssueInfo(ByVal SicSlNo As String, ByVal type As String, ByVal sbalance As String)
        Try
            Dim sFileData As String = ""
            Dim sOutputFilename As String

            Dim sPath As String
            Dim hFile As System.IO.FileInfo
            Dim objText As System.IO.StreamReader
            sPath = Server.MapPath("~") & "/PharmacyStore/html/"
            If type = "D" Then
                hFile = New System.IO.FileInfo(sPath & "DirectStoreIssue.htm")
            ElseIf type = "SS" Then
                hFile = New System.IO.FileInfo(sPath & "StoreToStoreIssue.htm")
            Else
                hFile = New System.IO.FileInfo(sPath & "StoreIssuePrint.html")
            End If


            objText = hFile.OpenText()
            sFileData = Server.HtmlDecode(objText.ReadToEnd())
            objText.Close()
            HospitalInformationIncReport(sFileData, "P") 'fill header details
            ' Store-to-store issues use their own master query. Every other type, including "D"
            ' and "S", goes through FillStoreIssueMaster with the type passed on.
            If type = "SS" Then
                FillStoreToStoreIssueMaster(sFileData, SicSlNo)
            Else
                FillStoreIssueMaster(sFileData, SicSlNo, type)
            End If

            ' Only type "S" builds its detail lines from the request path with the balance value.
            ' All other types, including "SS", use GetStoreIssueDetails.
            If (type = "S") Then
                GetStoreIssueDetailsFromRequest(sFileData, SicSlNo, type, sbalance)
            Else
                GetStoreIssueDetails(sFileData, SicSlNo, type)
            End If


            GetLicNumAndTinNum(sFileData)

            Dim iPdfGen As New PDFGenerator()
            iPdfGen.SourceHtmlString = sFileData
            ' The file name is RES_ plus the current time down to the second, in
            ' day_month_two-digit-year_hour_minute_second form. Two prints in the same second get
            ' the same name.
            sOutputFilename = "RES_" & DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") & ".pdf"
            ' The PDF content type and the inline disposition make the browser display the
            ' document rather than download it.
            Response.ContentType = "application/pdf"
            Response.AddHeader("content-disposition", "inline;filename=" + sOutputFilename)
            Response.Write(iPdfGen.GeneratePdfDocument(True))
            ' A non-empty ErrorString means the generator reported a problem. Both the error and
            ' the full HTML that was fed in are logged, but the response has already been written
            ' at this point.
            If iPdfGen.ErrorString <> "" Then
                objGenFun.AddToLogFile("StoreIssueInfo ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & iPdfGen.ErrorString, Nothing, "", "")
                objGenFun.AddToLogFile("StoreIssueInfo ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Html Content: " & sFileData, Nothing, "", "")
            End If
            iPdfGen.DebugMode = False
            If Request("Module") = "PS" Then
            End If

        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " _
                & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the store-to-store header tokens from the first master row for this issue number and
    ''' the session's store counter. Text values are upper-cased and HTML-encoded. A null column
    ''' leaves its token in place, except for IssuedBy and ReceivedBy, which are blanked.
    ''' </summary>
    Public Sub FillStoreToStoreIssueMaster(ByRef _FileData As String, ByVal SicSlNo As String)
        Try
            Dim dtStoreToStoreIssueMaster As New DataTable
            dtStoreToStoreIssueMaster = New PharmacyStoreBLL().GetStoreToStoreIssueDetails(Trim(SicSlNo), Session("StoreCounter"), "M")
            If Not IsNothing(dtStoreToStoreIssueMaster) And dtStoreToStoreIssueMaster.Rows.Count > 0 Then
                Dim sDrugLIcenceNo As String
                Dim dtDrugLicenceNo As DataTable
                Dim sLicTinNo As String
                Dim sTinNo As String


                ' [Store] comes from the session's counter name, not from the issue record, so it
                ' reflects the counter the user is logged into.
                _FileData = _FileData.Replace("[Store]", Server.HtmlEncode(StrConv(Session("CounterName"), VbStrConv.Uppercase)))


                ' SI_NO is passed straight to StrConv and proper-cased before it replaces
                ' [IssueNo].
                If Not IsDBNull(dtStoreToStoreIssueMaster.Rows(0).Item("SI_NO")) Then
                    _FileData = _FileData.Replace("[IssueNo]", Server.HtmlEncode(StrConv(dtStoreToStoreIssueMaster.Rows(0).Item("SI_NO"), VbStrConv.ProperCase)))
                End If


                sDrugLIcenceNo = ""
                dtDrugLicenceNo = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetDrugLicenseNo(Session("StoreCounter"))
                If Not (IsNothing(dtDrugLicenceNo)) And dtDrugLicenceNo.Rows.Count > 0 Then
                    sDrugLIcenceNo = dtDrugLicenceNo.Rows(0).Item("PSC_DLNO1") & " " & dtDrugLicenceNo.Rows(0).Item("PSC_DLNO2") & " " & dtDrugLicenceNo.Rows(0).Item("PSC_DLNO3") & " " & dtDrugLicenceNo.Rows(0).Item("PSC_DLNO4") & " "
                End If
                sTinNo = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetTinNumber()
                sLicTinNo = "DL.No.:" & sDrugLIcenceNo & " DT: "
                If dtDrugLicenceNo.Rows.Count > 0 AndAlso Not IsDBNull(dtDrugLicenceNo.Rows(0).Item("PSD_DLDATE")) Then
                    sLicTinNo = sLicTinNo & " DT: " & New GenFunction().GetDateString(CDate(dtDrugLicenceNo.Rows(0).Item("PSD_DLDATE").ToString), "dd/MM/yyyy")
                End If
                If sTinNo <> "" Then
                    sLicTinNo = sLicTinNo & " Tin No.:" & sTinNo
                End If

                ' The source and destination store names and the hospital description come from
                ' the same master row and are all upper-cased.
                If Not IsDBNull(dtStoreToStoreIssueMaster.Rows(0).Item("STC_DESC")) Then
                    _FileData = _FileData.Replace("[FrmStore]", Server.HtmlEncode(StrConv(dtStoreToStoreIssueMaster.Rows(0).Item("STC_DESC"), VbStrConv.Uppercase)))
                End If

                If Not IsDBNull(dtStoreToStoreIssueMaster.Rows(0).Item("STNAME")) Then
                    _FileData = _FileData.Replace("[ToStore]", Server.HtmlEncode(StrConv(dtStoreToStoreIssueMaster.Rows(0).Item("STNAME"), VbStrConv.Uppercase)))
                End If

                If Not IsDBNull(dtStoreToStoreIssueMaster.Rows(0).Item("MHC_DESC")) Then
                    _FileData = _FileData.Replace("[Hosp]", Server.HtmlEncode(StrConv(dtStoreToStoreIssueMaster.Rows(0).Item("MHC_DESC"), VbStrConv.Uppercase)))
                End If

                If Not IsDBNull(dtStoreToStoreIssueMaster.Rows(0).Item("SID_DATE")) Then
                    ' The issue date includes a 12-hour time with AM/PM, for example "09:15 AM",
                    ' and is upper-cased after formatting.
                    _FileData = _FileData.Replace("[IssueDate]", StrConv(New GenFunction().GetDateString(CDate(dtStoreToStoreIssueMaster.Rows(0).Item("SID_DATE")), "dd/MM/yyyy hh:mm tt"), VbStrConv.Uppercase))
                End If

                If Not IsDBNull(dtStoreToStoreIssueMaster.Rows(0).Item("SIC_ISSUEDBY")) Then
                    _FileData = _FileData.Replace("[IssuedBy]", Server.HtmlEncode(StrConv(dtStoreToStoreIssueMaster.Rows(0).Item("SIC_ISSUEDBY"), VbStrConv.Uppercase)))
                Else
                    ' A null issuer is replaced with an empty string so the raw [IssuedBy] token
                    ' never reaches the printout. The same applies to [ReceivedBy] below.
                    _FileData = _FileData.Replace("[IssuedBy]", "")
                End If

                If Not IsDBNull(dtStoreToStoreIssueMaster.Rows(0).Item("SIC_RECVDBY")) Then
                    _FileData = _FileData.Replace("[ReceivedBy]", Server.HtmlEncode(StrConv(dtStoreToStoreIssueMaster.Rows(0).Item("SIC_RECVDBY"), VbStrConv.Uppercase)))
                Else
                    _FileData = _FileData.Replace("[ReceivedBy]", "")
                End If

                ' The printing user comes from the session and is proper-cased. The printed date
                ' uses the current server time as day, abbreviated month and year, upper-cased so
                ' the month prints in capitals.
                _FileData = _FileData.Replace("[UserName]", Server.HtmlEncode(StrConv(Session("UserName"), VbStrConv.ProperCase)))
                _FileData = _FileData.Replace("[PrintedDate]", StrConv(New GenFunction().GetDateString(DateTime.Now, "dd-MMM-yyyy"), VbStrConv.Uppercase))


            End If
        Catch ex As Exception
            ' As in the other fill methods, the failure is logged and reported on the client but
            ' not rethrown, so StoreIssueInfo still renders a PDF containing any tokens left
            ' unreplaced.
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " _
                & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub
End Class
