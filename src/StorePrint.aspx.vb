Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Utility
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.PdfGenerator
Imports CylazaFx40.Sysatro.CAS.Core
Imports CylazaFx40.Sysatro.CAS.Domain
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Math
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Winnovative
Imports Cylaza.Sysatro.CAS.Domain.PharmacyStoreBLL

Partial Class Store_StorePrint
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Server controls bound from the markup; PrintAreaDiv receives the generated purchase order
    ''' HTML, which is then also used as the PDF source in the non-email path.
    ''' </summary>
    Protected WithEvents spTitle As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents imgbtnclose As Global.System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents PrintAreaDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents hidCIN As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents frmPrintPreview As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Shared helper used for the session check, date parsing and error logging throughout
    ''' Page_Load.
    ''' </summary>
    Dim objGenFun As New GenFunction
    ''' <summary>
    ''' Holds the purchase order HTML returned by the selected print builder; the placeholder
    ''' replacements further down rewrite it step by step before it is shown, mailed or turned into
    ''' a PDF.
    ''' </summary>
    Private _FileData As String = ""
    ''' <summary>
    ''' Set to "Y" and not changed anywhere in this page, so whenever the purchase order is not
    ''' mailed, a PDF download is also produced.
    ''' </summary>
    Private PdfFormat As String = "Y"

    ''' <summary>
    ''' Shadows the base Profile so callers get the typed DefaultProfile through a cast of
    ''' Context.Profile.
    ''' </summary>
    Protected Shadows ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    ''' <summary>
    ''' Exposes the running application as the typed global_asax class through a cast of
    ''' Context.ApplicationInstance.
    ''' </summary>
    Protected Shadows ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            Return CType(Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property

    ''' <summary>
    ''' Chooses one print routine from the request's "Page" value and renders it. Any exception
    ''' inside the Try is logged with the raw URL and then swallowed, so the page still returns
    ''' whatever output was produced before the failure.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Runs before any Session value is read, because every branch below depends on
        ' StoreCounter, HoCode or HospitalName.
        objGenFun.CheckSession()
        Dim TbGrnMarigin As DataTable
        Dim Dt As New DataTable
        Dim bytes() As Byte
        Dim IsGSTApplicable As Boolean = False

        Try

            ' IsGSTApplicable becomes True only when the first GRN parameter row for the current
            ' store counter has MHC_GST equal to "Y" after trimming. An empty table or a DBNull
            ' leaves it False. Only the StorePurchaseReturn case reads it.
            TbGrnMarigin = New PharmacyStoreBLL().GetGRNbasedParameters(Trim(Context.Current.Session("StoreCounter")))
            If TbGrnMarigin.Rows.Count > 0 Then
                If Not IsDBNull(TbGrnMarigin.Rows(0).Item("MHC_GST")) Then
                    If Trim(TbGrnMarigin.Rows(0).Item("MHC_GST")) = "Y" Then
                        IsGSTApplicable = True
                    End If
                End If
            End If

            ' Request.Item searches the query string, form, cookies and server variables in turn.
            ' A value that matches no case prints nothing and raises no error.
            Select Case Request.Item("Page")
                Case "PurchaseClaim"
                    PurchaseClaimInfo(Request("PurClaimSlNo"))
                Case "QuotationPrinting"
                    QuotationPrinting(Request("QTID"))

                Case "PurchaseOrderPrinting"
                    ' The purchase order branch builds the HTML, fills its placeholders, and then
                    ' either e-mails it as a PDF attachment or displays it and streams it as a
                    ' PDF.
                    Dim SendEmail As String = Request("sendEmail")
                    Dim objGenFunCommon As New GenFunction
                    Dim objpdf As New PDFGenerator()
                    Dim POrderSno As String = Request("POrderSno")
                    Dim emailAddress As String = Request("emailAddress")
                    Dim UserMsg As String = Request("Message")
                    Dim PONO As String = Request("pono")
                    Dim HospitalName As String = ""
                    Dim objPhyStoreBo As New PharmacyStoreBLL
                    HospitalName = Session("HospitalName")
                    ' The layout comes from the PurchaseOrderPrintType app setting and defaults to
                    ' Type8 when the key is absent.
                    Dim sPOPrintType As String = System.Configuration.ConfigurationManager.AppSettings("PurchaseOrderPrintType")
                    If IsNothing(sPOPrintType) Then
                        sPOPrintType = "Type8"
                    End If
                    Dim strcode As String = ""
                    If IsNothing(sPOPrintType) Then
                        sPOPrintType = "Type8"
                    End If
                    Dim cnd As New Criteria
                    Dim objMultiHosBLL As New MultiHospitalBLL
                    ' The hospital row is looked up by the session HOCODE. Dt.Rows(0) below
                    ' assumes at least one row; an empty result throws and ends in the Catch
                    ' block.
                    cnd.Add("MH_Code", "=", Session("HOCODE").ToString, "")
                    Dt = objMultiHosBLL.RetrieveAsDt(cnd)

                    Dim StoreParameterDto As StoreParameterDto
                    ' The store parameters supply the approver name that later replaces
                    ' [FOOTSIGNBY].
                    StoreParameterDto = objPhyStoreBo.LoadCommonParameters(Session("StoreCounter"), Session("HoCode"))
                    Dim sFootSigned As String = StoreParameterDto.PSC_PORDER_APPROVEDBY

                    ' HospitalName is overwritten with a title that is passed to the mail call.
                    ' For example, a hospital named "X" with pono "45" gives "X Purchase Order
                    ' No.45".
                    HospitalName = Dt.Rows(0).Item("MultiHospitalName") & " Purchase Order " & "No." & PONO
                    ' Each type selects its own HTML builder. If the configured value matches none
                    ' of these cases, _FileData stays "", and only the approval table would
                    ' survive the replacements that follow. Type2 uses the with-rate builder only
                    ' when RateType is exactly "Y".
                    Select Case sPOPrintType
                        Case "Type1"
                            _FileData = PurchaseOrderPrinting(Request("POrderSno"), Request("RateType"), Request("SupAdrs"))
                        Case "Type2"
                            If Request("RateType") = "Y" Then
                                _FileData = PurchaseOrderPrint(Request("POrderSno"), Request("RateType"), Request("SupAdrs"), Request("sendEmail"), Request("emailAddress"))
                            Else
                                _FileData = PurchaseOrderPrintwithoutRate(Request("POrderSno"), Request("RateType"), Request("SupAdrs"))
                            End If
                        Case "Type3"
                            _FileData = PurchaseOrderPrint3(Request("POrderSno"), Request("RateType"), Request("SupAdrs"), Request("sendEmail"), Request("emailAddress"))
                        Case "Type4"
                            _FileData = PurchaseOrderPrint4(Request("POrderSno"), Request("RateType"), Request("SupAdrs"))
                        Case "Type5"
                            ' Type5 switches to the Print6 layout when the StoreCodeForPrint6
                            ' setting contains the current store counter. The test is a
                            ' case-insensitive substring match, so counter "S1" also matches a
                            ' setting of "S10".
                            strcode = System.Configuration.ConfigurationManager.AppSettings("StoreCodeForPrint6")
                            If IsNothing(strcode) Then
                                strcode = ""
                            End If
                            If UCase(Trim(strcode)).Contains(UCase(Trim(Session("StoreCounter").ToString))) Then
                                _FileData = PurchaseOrderPrinting6(Request("POrderSno"), Request("RateType"), Request("SupAdrs"))
                            Else
                                _FileData = PurchaseOrderPrinting5(Request("POrderSno"), Request("RateType"), Request("SupAdrs"))
                            End If
                        Case "Type7"
                            _FileData = PurchaseOrderPrint7(Request("POrderSno"), Request("RateType"), Request("SupAdrs"))
                        Case "Type8"
                            _FileData = PurchaseOrderPrint8(Request("POrderSno"), Request("RateType"), Request("SupAdrs"))
                    End Select

                    ' Single quotes are doubled before the value is placed inside the literal, so
                    ' a serial of O'1 becomes POC_SLNO='O''1'.
                    Dim sCnd As String = "POC_SLNO='" & POrderSno.Trim.Replace("'", "''") & "'"
                    Dim DtTerms As DataTable = objPhyStoreBo.GetSavedPOterms(sCnd)

                    ' Every path replaces [TermsAndConditions]. It receives the saved template
                    ' only when that template is non-blank; otherwise the placeholder is removed.
                    If DtTerms.Rows.Count > 0 Then
                        If Not IsDBNull(DtTerms.Rows(0).Item("POC_TEMPLATE")) Then
                            Dim sVal As Object = IIf(IsDBNull(DtTerms.Rows(0).Item("POC_TEMPLATE")), "", DtTerms.Rows(0).Item("POC_TEMPLATE"))
                            If Len(Trim(sVal)) > 0 Then
                                ' Before insertion, "<p>,</p>" fragments are stripped from the
                                ' template and trailing commas are trimmed.
                                _FileData = _FileData.Replace("[TermsAndConditions]", sVal.Replace("<p>,</p>", "").TrimEnd(","))
                            Else
                                _FileData = _FileData.Replace("[TermsAndConditions]", "")
                            End If
                        Else
                            _FileData = _FileData.Replace("[TermsAndConditions]", "")
                        End If
                    Else
                        _FileData = _FileData.Replace("[TermsAndConditions]", "")
                    End If

                    ' Builds one table cell for each approval row of this order, carrying the
                    ' signature image, name and designation, to replace [APPROVEDDATA].
                    Dim sTbAPP As DataTable = objPhyStoreBo.GetPOApprovalDetails(Request("POrderSno"))
                    If Not sTbAPP Is Nothing AndAlso sTbAPP.Rows.Count > 0 Then
                        Dim iRowCount As Integer = 0
                        Dim intj As Integer = 0
                        Dim sPercentage As Integer = 0
                        iRowCount = sTbAPP.Rows.Count
                        ' sPercentage is an Integer, so the quotient is rounded using banker's
                        ' rounding. For example, 3 approvers give 33, 8 approvers give 12 (from
                        ' 12.5), and 6 approvers give 17, which adds up to 102 percent in total.
                        sPercentage = 100 / iRowCount

                        Dim sTmp As New System.Text.StringBuilder

                        sTmp.AppendLine("<table style='width:100%;' id='tblApprove'>")
                        sTmp.AppendLine("<tr>")
                        For intj = 0 To sTbAPP.Rows.Count - 1
                            sTmp.AppendLine("<td style='width:" & sPercentage & "%;float:left;display:inline-block;font-size:12px;'>")
                            ' Only the last approver's cell carries the "Authorized Signatory"
                            ' heading.
                            If intj = sTbAPP.Rows.Count - 1 Then
                                sTmp.AppendLine("<span style='font-weight:bold;'>Authorized Signatory</span><br/>")
                            End If
                            If Not IsDBNull(sTbAPP.Rows(intj).Item("SIG")) Then

                                ' A signature is embedded only when the SIG bytes are non-empty
                                ' and pass IsValidImage; the bytes are inlined as a base64 data
                                ' URI, so the HTML needs no separate image request.
                                If CType(sTbAPP.Rows(intj).Item("SIG"), Byte()).Length > 0 Then
                                    bytes = sTbAPP.Rows(intj).Item("SIG")
                                    If IsValidImage(bytes) Then
                                        Dim ms As New MemoryStream(bytes)
                                        Dim Img As New System.Web.UI.HtmlControls.HtmlImage
                                        Dim ImgString = "data:image//png;base64," + Convert.ToBase64String(ms.ToArray(),
                                                                 0, ms.ToArray().Length)
                                        sTmp.AppendLine("<img src='" & ImgString & "' width='90' class='ImgSig' /> <br/>")
                                    End If
                                End If
                            End If
                            ' The display name prefers USC_REALNAME and falls back to USC_NAME,
                            ' and it is converted to proper case, so "STORE MANAGER" becomes
                            ' "Store Manager". If both are DBNull, no name is written.
                            If Not IsDBNull(sTbAPP.Rows(intj).Item("USC_REALNAME")) Then
                                sTmp.AppendLine(StrConv(sTbAPP.Rows(intj).Item("USC_REALNAME"), VbStrConv.ProperCase))
                            ElseIf Not IsDBNull(sTbAPP.Rows(intj).Item("USC_NAME")) Then
                                sTmp.AppendLine(StrConv(sTbAPP.Rows(intj).Item("USC_NAME"), VbStrConv.ProperCase))
                            End If
                            If Not IsDBNull(sTbAPP.Rows(intj).Item("DSG_NAME")) Then
                                sTmp.AppendLine("<br/>" & sTbAPP.Rows(intj).Item("DSG_NAME"))
                            End If
                            sTmp.AppendLine("</td>")
                        Next

                        sTmp.AppendLine("</tr>")
                        sTmp.AppendLine("</table>")
                        ' With no approval rows, or a Nothing table, the placeholder is simply
                        ' removed.
                        _FileData = _FileData.Replace("[APPROVEDDATA]", sTmp.ToString)
                    Else
                        _FileData = _FileData.Replace("[APPROVEDDATA]", String.Empty)
                    End If

                    ' String.Replace with a Nothing replacement removes the placeholder, so an
                    ' unset approver leaves the footer blank.
                    _FileData = _FileData.Replace("[FOOTSIGNBY]", sFootSigned)


                    ' When sendEmail is "Y", the PDF is rendered to bytes and attached as
                    ' PurchaseOrder_<serial>.pdf. A client script then reports success or failure
                    ' and closes the MailDiv dialog. The HTML is not shown on the page in this
                    ' path.
                    If SendEmail = "Y" Then
                        objpdf.SourceHtmlString = _FileData
                        Dim sFileName As String = "PurchaseOrder_" & POrderSno & ".pdf"
                        Dim _byteDoc As Byte() = objpdf.GeneratePdfDocumentAsByte(True)
                        Dim attachment_mstream As New System.IO.MemoryStream(_byteDoc)
                        Dim MailStatus As Boolean = objGenFunCommon.SendAttachedMail(emailAddress, HospitalName, UserMsg, "", "", True, attachment_mstream, sFileName)
                        If MailStatus = False Then
                            objGenFunCommon.RunScript(Me, "ShowError('Warning','E-mail not sent ');", True)
                            objGenFunCommon.RunScript(Me, "$('#MailDiv').dialog('close');", True)
                        Else
                            objGenFunCommon.RunScript(Me, "ShowError('Info','E-mail has been sent ');", True)
                            objGenFunCommon.RunScript(Me, "$('#MailDiv').dialog('close');", True)
                        End If
                    Else
                        ' The HTML is displayed in PrintAreaDiv first, and that same markup is
                        ' then used as the PDF source.
                        PrintAreaDiv.InnerHtml = _FileData

                        If PdfFormat = "Y" Then
                            objpdf.SourceHtmlString = PrintAreaDiv.InnerHtml
                            Dim sFileName As String = "PurchaseOrder_" & POrderSno & ".pdf"
                            objpdf.GenerateAndDownloadPdf(sFileName, False, False)
                            ' Errors from PDF generation are written to the log file instead of
                            ' being shown to the user.
                            Dim _VarError As String = objpdf.ErrorString
                            If Trim(_VarError).Length > 0 Then
                                objGenFunCommon.AddToLogFile("Store Print:" & _VarError, Nothing, "", "")
                            End If
                        End If
                    End If


                ' The remaining cases each hand their request parameters straight to a dedicated
                ' print routine.
                Case "TempGR"
                    TemporaryGRNPrintingWithGSTformat(Request("GrnSlnoCode"))

                Case "StoreIssue"
                    ' StoreIssueInfo serves three cases and tells them apart by the mode argument:
                    ' "S" for a store issue, "D" for a direct issue and "SS" for a store-to-store
                    ' issue.
                    StoreIssueInfo(Request("SicSlNo"), "S", Request("Balance"))

                Case "PURCHASEORDERMARKING"
                    Purchaseseordermarkingprint("")

                Case "DamageEntry"
                    DamageEntryprint(Request("counter"), Request("slno"), Request("No"), Request("canceld"))

                Case "PartywisePrint"
                    Dim fromd As Date
                    Dim ttod As Date
                    ' Dates arrive day-first in the dd/MM/yyyy pattern and are converted into the
                    ' locals that are passed by reference.
                    objGenFun.ConvertToDate(Request("Fromdate"), fromd, "dd/MM/yyyy")
                    objGenFun.ConvertToDate(Request("todate"), ttod, "dd/MM/yyyy")
                    Partywiseprintingprint(fromd, ttod, Request("Val"))

                Case "PendingReqPrint"
                    Dim Fromdate As DateTime
                    Dim toDate As DateTime
                    objGenFun.ConvertToDate(Request("Fdate"), Fromdate, "dd/MM/yyyy")
                    objGenFun.ConvertToDate(Request("tdate"), toDate, "dd/MM/yyyy")
                    PendingReqPrinting(Request("slno"), Fromdate, toDate)

                Case "DirectStoreIssue"
                    StoreIssueInfo(Request("SicSlNo"), "D", Request("Balance"))

                Case "QuotationManufAndSupWise"
                    QuotationManufAndSupWisePrinting(Request("ID"), Request("AMT"))

                Case "StoreToStoreIssue"
                    StoreIssueInfo(Request("SicSlNo"), "SS", Request("Balance"))

                Case "Grn"
                    GRNPrintingWithGSTformat(Request("PucSlno"))

                Case "StorePurchaseReturn"
                    ' The GST layout of the purchase return is used only when the store's GRN
                    ' parameters flag GST as applicable.
                    If IsGSTApplicable = True Then
                        GSTStorePurchaseReturn(Request("Purslno"))
                    Else
                        StorePurchaseReturn(Request("Purslno"))
                    End If

                Case "ItemMasterEnquiry"
                    ItemMasterEnquiry(Request("ItCode"), Session("StoreCounter"))

                Case "QuotationEnquiryPrinting"
                    QuotationEnquiryPrinting(Request("QTID"))
                Case "ReturnStatement"
                    ReturnStatementDetails(Request("Crcslno"))
                Case "StoreIssueDeliveryChellan"
                    StoreIssueDeliveryChellan(Request("SicSlNo"), "S", Request("Balance"))
            End Select

        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw URL, so the
            ' failing request can be reproduced.
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Context.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
End Class
