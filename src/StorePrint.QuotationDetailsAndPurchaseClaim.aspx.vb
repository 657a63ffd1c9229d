' Fills HTML print templates for a store quotation and a purchase claim by replacing bracketed
' placeholder tokens with values read through PharmacyStoreBLL. PurchaseClaimInfo reads the
' purchase claim template from disk and passes one string by reference through the header, master,
' detail and license/TIN fillers, then places the result into PrintAreaDiv. LoadQutation fills a
' quotation template that the caller supplies and builds the item table rows itself. The fillers
' here catch their own exceptions, log them and show an error script. A failure in one step leaves
' its tokens unreplaced, while the steps called after it still run. The store counter and
' head-office code are read from Session.
Imports System.Web.Services
Imports Cylaza.Mediware.PdfGenerator
Imports System.IO
Imports System.Drawing.Imaging
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web.UI.WebControls
Imports System.Text

Partial Class Store_StorePrint
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState


    ''' <summary>
    ''' Works on the caller's template string in place. If the quotation master returns no rows,
    ''' nothing is replaced, and that includes [TbodyDetails].
    ''' </summary>
    Private Sub LoadQutation(ByRef _FileData As String, ByVal qtcode As String)
        Dim dtqut As New DataTable
        Dim dtqutdtl As New DataTable
        Dim objGenFun As New GenFunction
        Dim objStr As New PharmacyStoreBLL
        Dim CommonParameters As StoreParameterDto
        Dim CommonBLL As New PharmacyStoreBLL
        Dim sbBodyTable As New StringBuilder
        ' This runs before the Try, so an exception while loading parameters goes to the caller
        ' and is not logged here. The parameters supply HON_INVENTORYDECIMAL, which sets how many
        ' decimals the rate column shows.
        CommonParameters = CommonBLL.LoadCommonParameters(Session("StoreCounter"), Session("HoCode"))


        Try
            dtqut = objStr.GetQutationMaster(qtcode)
            Dim QuoteNo As String
            If dtqut.Rows.Count > 0 Then
                ' Only the first master row is used, even if more come back.
                QuoteNo = dtqut.Rows(0).Item("QU_NO")

                ' String.Replace swaps every occurrence of the token, so the template can repeat a
                ' placeholder.
                _FileData = _FileData.Replace("[QUOTATIONID]", Server.HtmlEncode(QuoteNo))
                _FileData = _FileData.Replace("[DATE]", New GenFunction().GetDateString(dtqut.Rows(0).Item("QUD_DATE"), "dd/MM/yyyy"))

                If Not IsDBNull(dtqut.Rows(0).Item("SUC_NAME")) Then
                    ' The ampersand is spaced out before encoding, so "A&B" prints as "A &amp; B",
                    ' which shows as "A & B".
                    _FileData = _FileData.Replace("[SUPPLIER]", Server.HtmlEncode(dtqut.Rows(0).Item("SUC_NAME").ToString.Replace("&", " & ")))
                Else
                    _FileData = _FileData.Replace("[SUPPLIER]", "")
                End If
                ' Type code "T" prints Temporary and "P" prints Permanent. Any other code leaves
                ' the field blank.
                If (dtqut.Rows(0)("QUC_TYPE")) = "T" Then
                    _FileData = _FileData.Replace("[QUOTATIONTYPE]", "Temporary")
                ElseIf (dtqut.Rows(0)("QUC_TYPE")) = "P" Then
                    _FileData = _FileData.Replace("[QUOTATIONTYPE]", "Permanent")
                Else
                    _FileData = _FileData.Replace("[QUOTATIONTYPE]", "")
                End If
                If Not IsDBNull(dtqut.Rows(0).Item("QUC_DESC")) Then
                    _FileData = _FileData.Replace("[REPRESENTATIVE]", Server.HtmlEncode(dtqut.Rows(0).Item("QUC_DESC").ToString))
                Else
                    _FileData = _FileData.Replace("[REPRESENTATIVE]", "")
                End If

                If Not IsDBNull(dtqut.Rows(0).Item("QUD_EXPIRY")) Then
                    _FileData = _FileData.Replace("[EXPDATE]", objGenFun.GetDateString(dtqut.Rows(0).Item("QUD_EXPIRY"), "dd/MM/yyyy"))
                Else
                    _FileData = _FileData.Replace("[EXPDATE]", "")
                End If

                ' The detail rows are fetched with the same quotation code, and only when a master
                ' row exists.
                dtqutdtl = objStr.getQutationDetail(qtcode)

                ' The serial number runs 1, 2, 3 and so on, in the order the detail table returns
                ' its rows.
                Dim iSlno As Integer = 0

                ' With zero detail rows the loop adds nothing, and [TbodyDetails] is replaced by
                ' an empty string.
                For i As Integer = 0 To dtqutdtl.Rows.Count - 1
                    iSlno = iSlno + 1
                    sbBodyTable.AppendLine("<tr>")
                    sbBodyTable.AppendLine("<td style='text-align:right' class='vsbRow0'>" & iSlno & "</td>")
                    sbBodyTable.AppendLine("<td style='text-align:left' class='vsbRow1'>" & Server.HtmlEncode(dtqutdtl.Rows(i).Item("ITC_DESC").ToString.Replace("&", " & ")) & "</td>")
                    sbBodyTable.AppendLine("<td style='text-align:left' class='vsbRow2'>" & Server.HtmlEncode(Convert.ToString(dtqutdtl.Rows(i).Item("MFC_DESC"))) & "</td>")
                    sbBodyTable.AppendLine("<td style='text-align:left' class='vsbRow3'>" & Server.HtmlEncode(Convert.ToString(dtqutdtl.Rows(i).Item("MCC_ALIAS"))) & "</td>")
                    ' A null quantity prints 0. A non-null quantity is joined as the value stands,
                    ' with no number formatting.
                    sbBodyTable.AppendLine("<td style='text-align:right'  class='vsbRow4'>" & If(IsDBNull(dtqutdtl.Rows(i).Item("QUN_QTY")), 0, dtqutdtl.Rows(i).Item("QUN_QTY")) & "</td>")
                    sbBodyTable.AppendLine("<td  style='text-align:right' class='vsbRow5'>" & If(IsDBNull(dtqutdtl.Rows(i).Item("QUN_FREEQTY")), 0, dtqutdtl.Rows(i).Item("QUN_FREEQTY")) & "</td>")
                    ' The rate is rounded to the store's inventory decimal count. For example,
                    ' 12.5 with 3 decimals prints "12.500". The last argument turns off digit
                    ' grouping, so 1234.5 prints as "1234.500" and not "1,234.500".
                    sbBodyTable.AppendLine("<td style='text-align:right' class='vsbRow6'>" & FormatNumber(CDec(If(IsDBNull(dtqutdtl.Rows(i).Item("QUN_RATE")), 0, dtqutdtl.Rows(i).Item("QUN_RATE"))), CDec(CommonParameters.HON_INVENTORYDECIMAL), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                    ' MRP, tax amount and the two discount columns always use 2 decimals, whatever
                    ' the inventory decimal setting is.
                    sbBodyTable.AppendLine("<td  style='text-align:right' class='vsbRow7'>" & FormatNumber(CDec(If(IsDBNull(dtqutdtl.Rows(i).Item("QUN_MRP")), 0, dtqutdtl.Rows(i).Item("QUN_MRP"))), 2, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")

                    If IsDBNull(dtqutdtl.Rows(i).Item("TXC_ALIAS")) Then
                        sbBodyTable.AppendLine("<td style='text-align:left' class='vsbRow8'></td>")
                    Else
                        sbBodyTable.AppendLine("<td style='text-align:left' class='vsbRow8'>" & Server.HtmlEncode(Convert.ToString(dtqutdtl.Rows(i).Item("TXC_ALIAS"))) & "</td>")
                    End If

                    sbBodyTable.AppendLine("<td style='text-align:right' class='vsbRow9'>" & FormatNumber(CDec(If(IsDBNull(dtqutdtl.Rows(i).Item("QUN_TAXAMT")), 0, dtqutdtl.Rows(i).Item("QUN_TAXAMT"))), 2, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                    ' The discount percent and discount amount cells share the vsbRow10 class.
                    sbBodyTable.AppendLine("<td style='text-align:right' class='vsbRow10'>" & FormatNumber(CDec(If(IsDBNull(dtqutdtl.Rows(i).Item("QUN_DISPER")), 0, dtqutdtl.Rows(i).Item("QUN_DISPER"))), 2, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                    sbBodyTable.AppendLine("<td style='text-align:right' class='vsbRow10'>" & FormatNumber(CDec(If(IsDBNull(dtqutdtl.Rows(i).Item("DiscAmount")), 0, dtqutdtl.Rows(i).Item("DiscAmount"))), 2, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                    sbBodyTable.AppendLine("</tr>")
                Next

                ' The whole body is inserted at once after the loop, because Replace would consume
                ' the token on its first use.
                _FileData = _FileData.Replace("[TbodyDetails]", sbBodyTable.ToString)
            End If
        Catch ex As Exception
            ' Logs the method name, the message and the raw request URL. Any replacements made
            ' before the failure stay in the ByRef string.
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Error on loading');", True)
        End Try

    End Sub

    ''-------PURCHASE CLAIM PRINT----

    Public Sub PurchaseClaimInfo(ByVal PurClaimSlNo As String)
        Try

            Dim _FileData As String = ""
            Dim PrintPath As String

            ' The template is loaded from PharmacyStore/html under the application root.
            PrintPath = Server.MapPath("~") + "/PharmacyStore/html/"
            Dim finfo As New System.IO.FileInfo(PrintPath & "PurchaseClaimPrint.html")
            Dim sr As StreamReader = finfo.OpenText
            ' The whole template is HTML-decoded, so markup stored as entities becomes real tags.
            ' Values inserted afterwards are encoded one by one.
            _FileData = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()
            ' The fillers run in a fixed order on the same string: hospital header ("P"), claim
            ' master, claim details, then license and TIN numbers.
            HospitalInformationIncReport(_FileData, "P")
            FillPurchaseClaimMaster(_FileData, PurClaimSlNo)
            GetPurchaseClaimDetails(_FileData, PurClaimSlNo)
            GetLicNumAndTinNum(_FileData)
            ' The filled template is set as raw inner HTML. Only the inserted values were encoded.
            PrintAreaDiv.InnerHtml = _FileData

            ' These scripts show the parent page's main div and hide its loading div. They run
            ' only if nothing above threw.
            objGenFun.RunScript(Me, "window.parent.$('#DivMainPage').css('display','');", True)
            objGenFun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');", True)
            If Request("Module") = "PS" Then
            End If
        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

    ''' <summary>
    ''' Fills [DrugLicNo] from the license lookup for the session's store counter, and [TinNo] from
    ''' the TIN lookup.
    ''' </summary>
    Public Sub GetLicNumAndTinNum(ByRef _FileData As String)
        Dim dtLicNo As DataTable
        Dim strTinNum As String
        Try
            dtLicNo = New PharmacyStoreBLL().GetDrugLicenseNo(Session("StoreCounter"))

            ' When the license table has no rows, the [DrugLicNo] token is left in the output
            ' unchanged.
            If Not IsNothing(dtLicNo) And dtLicNo.Rows.Count > 0 Then
                If Not IsDBNull(dtLicNo.Rows(0).Item("LICNO")) Then
                    ' Trailing NUL characters are trimmed before casing. ProperCase capitalizes
                    ' each word and lowercases the rest, so "KL ABC 12" prints as "Kl Abc 12".
                    _FileData = _FileData.Replace("[DrugLicNo]", Server.HtmlEncode(StrConv(dtLicNo.Rows(0).Item("LICNO").ToString.TrimEnd(ControlChars.NullChar), VbStrConv.ProperCase)))

                Else
                    _FileData = _FileData.Replace("[DrugLicNo]", "")
                End If
            End If

            strTinNum = New PharmacyStoreBLL().GetTinNumber()
            ' A Nothing or empty TIN blanks the [TinNo] token rather than leaving it visible.
            If Not IsNothing(strTinNum) And strTinNum <> "" Then
                If strTinNum <> "" Then
                    _FileData = _FileData.Replace("[TinNo]", Server.HtmlEncode(StrConv(strTinNum, VbStrConv.ProperCase)))
                Else
                    _FileData = _FileData.Replace("[TinNo]", "")
                End If
            Else
                _FileData = _FileData.Replace("[TinNo]", "")
            End If

        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the supplier, claim number, date and cash/credit tokens from the first purchase claim
    ''' master row. A null column leaves its token unreplaced, except for the address and GSTIN,
    ''' which are blanked.
    ''' </summary>
    Public Sub FillPurchaseClaimMaster(ByRef _FileData As String, ByVal PurchaseClaimSlno As String)
        Try
            Dim dtPurClaim As DataTable
            Dim SupAddress As String = ""

            dtPurClaim = New PharmacyStoreBLL().GetPurchaseClaimMaster(PurchaseClaimSlno)

            If Not IsNothing(dtPurClaim) And dtPurClaim.Rows.Count > 0 Then

                If Not IsDBNull(dtPurClaim.Rows(0).Item("SUC_NAME")) Then
                    ' The ampersand gets spaces around it before casing and encoding, so "A&B"
                    ' prints as "A & B".
                    _FileData = _FileData.Replace("[SupName]", Server.HtmlEncode(StrConv(dtPurClaim.Rows(0).Item("SUC_NAME").ToString.Replace("&", " & "), VbStrConv.ProperCase)))
                End If

                ' The address parts are joined with "<br/> " only when some earlier text exists.
                ' For example, a null ADD1 with ADD2 "main road" and ADD3 "city" gives "Main
                ' Road<br/> City". A part made only of spaces counts as empty, so the next part
                ' replaces it.
                If Not IsDBNull(dtPurClaim.Rows(0).Item("SUC_ADD1")) Then
                    SupAddress = Server.HtmlEncode(StrConv(dtPurClaim.Rows(0).Item("SUC_ADD1").ToString.Replace("&", " & "), VbStrConv.ProperCase))
                End If
                If Not IsDBNull(dtPurClaim.Rows(0).Item("SUC_ADD2")) Then
                    If SupAddress.Trim().Length > 0 Then
                        SupAddress = SupAddress & "<br/> " & Server.HtmlEncode(StrConv(dtPurClaim.Rows(0).Item("SUC_ADD2").ToString.Replace("&", " & "), VbStrConv.ProperCase))
                    Else
                        SupAddress = Server.HtmlEncode(StrConv(dtPurClaim.Rows(0).Item("SUC_ADD2").ToString.Replace("&", " & "), VbStrConv.ProperCase))
                    End If
                End If
                If Not IsDBNull(dtPurClaim.Rows(0).Item("SUC_ADD3")) Then
                    If SupAddress.Trim().Length > 0 Then
                        SupAddress = SupAddress & "<br/> " & Server.HtmlEncode(StrConv(dtPurClaim.Rows(0).Item("SUC_ADD3").ToString.Replace("&", " & "), VbStrConv.ProperCase))
                    Else
                        SupAddress = Server.HtmlEncode(StrConv(dtPurClaim.Rows(0).Item("SUC_ADD3").ToString.Replace("&", " & "), VbStrConv.ProperCase))
                    End If
                End If
                If Not IsDBNull(dtPurClaim.Rows(0).Item("SUC_ADD4")) Then
                    If SupAddress.Trim().Length > 0 Then
                        SupAddress = SupAddress & "<br/> " & Server.HtmlEncode(StrConv(dtPurClaim.Rows(0).Item("SUC_ADD4").ToString.Replace("&", " & "), VbStrConv.ProperCase))
                    Else
                        SupAddress = Server.HtmlEncode(StrConv(dtPurClaim.Rows(0).Item("SUC_ADD4").ToString.Replace("&", " & "), VbStrConv.ProperCase))
                    End If
                End If


                ' Each part was encoded before joining, so the <br/> separators stay as markup. If
                ' all four parts are null, the token becomes empty.
                _FileData = _FileData.Replace("[SupAddress]", SupAddress)

                If Not IsDBNull(dtPurClaim.Rows(0).Item("SUC_GSTIN")) Then
                    _FileData = _FileData.Replace("[SUPPLIERGSTIN]", Server.HtmlEncode(dtPurClaim.Rows(0).Item("SUC_GSTIN").ToString))

                Else
                    _FileData = _FileData.Replace("[SUPPLIERGSTIN]", "")
                End If


                If Not IsDBNull(dtPurClaim.Rows(0).Item("PC_NO")) Then
                    _FileData = _FileData.Replace("[PurchaseClaimNo]", Server.HtmlEncode(StrConv(dtPurClaim.Rows(0).Item("PC_NO"), VbStrConv.ProperCase)))
                End If

                If Not IsDBNull(dtPurClaim.Rows(0).Item("PCD_DATE")) Then
                    ' This token is "[Date]", unlike "[DATE]" in the quotation template. Replace
                    ' is case-sensitive, so each template must use its own spelling.
                    _FileData = _FileData.Replace("[Date]", StrConv(New GenFunction().GetDateString(dtPurClaim.Rows(0).Item("PCD_DATE"), "dd/MM/yyyy"), VbStrConv.ProperCase))
                End If

                ' Code "C" prints Cash and any other non-null code prints Credit. A null code
                ' leaves [Type] in the output.
                If Not IsDBNull(dtPurClaim.Rows(0).Item("PCC_CACR")) Then
                    If dtPurClaim.Rows(0).Item("PCC_CACR") = "C" Then
                        _FileData = _FileData.Replace("[Type]", StrConv("Cash", VbStrConv.ProperCase))
                    Else
                        _FileData = _FileData.Replace("[Type]", StrConv("Credit", VbStrConv.ProperCase))
                    End If
                End If
            End If

        Catch ex As Exception
            ' Only this step's replacements are lost. PurchaseClaimInfo goes on to the details and
            ' license steps.
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub


End Class
