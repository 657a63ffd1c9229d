' Builds printable HTML for a store's pending requisition and for a quotation. It reads an HTML
' template from the PharmacyStore/html folder, HTML-decodes it, and replaces bracketed
' placeholders such as [HospitalName] or [ReqNo] with data. Both print routines call
' HospitalInformationIncReport, which fills the hospital header fields into the template string in
' place, and then put the result into PrintAreaDiv. The pending-requisition path also fetches
' header and item rows from PendingRequestBLL and builds the item table rows itself. Errors in
' either print routine are caught and logged, not rethrown.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Reflection
Imports Cylaza.Mediware.PdfGenerator.PdfGenerator
Imports Cylaza.Mediware.PdfGenerator.GS1PDF

Partial Public Class Store_StorePrint
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Fills hospital header placeholders directly in the caller's template string through ByRef
    ''' and returns True on every path that completes. It reads only the first hospital row, so an
    ''' empty table throws at the first Rows(0) access.
    ''' </summary>
    Private Function HospitalInformationIncReport(ByRef _FileData As String, processType As String) As Boolean

        Dim hospdt As New DataTable()
        Dim objHospitalBLL As New HospitalBLL()
        hospdt = objHospitalBLL.RetrieveAsDt()

        ' Address parts are joined with a space and followed by a clearing div. For example,
        ' Address1 "A", Address2 "B" and phone "123" give "A B<div class='clear'></div><br/>Phone
        ' : 123<div class='clear'></div>".
        Dim strAdress As String = ""
        _FileData = _FileData.Replace("[HospitalName]", hospdt.Rows(0)("HospitalName"))
        If Not IsDBNull(hospdt.Rows(0)("HospitalAddress1")) Then strAdress = hospdt.Rows(0)("HospitalAddress1")
        If Not IsDBNull(hospdt.Rows(0)("HospitalAddress2")) Then

            If strAdress.Trim.Length > 0 Then
                strAdress = strAdress & " " & hospdt.Rows(0)("HospitalAddress2") & "<div class='clear'></div>"
            Else
                strAdress = hospdt.Rows(0)("HospitalAddress2")

            End If

        End If
        ' Address3 and Address4 are added only when processType is non-empty; both callers here
        ' pass "P".
        If processType.Length > 0 Then
            If Not IsDBNull(hospdt.Rows(0)("HospitalAddress3")) Then

                If strAdress.Trim.Length > 0 Then
                    strAdress = strAdress & " " & hospdt.Rows(0)("HospitalAddress3") & "<div class='clear'></div>"
                Else
                    strAdress = hospdt.Rows(0)("HospitalAddress3")

                End If

            End If
            If Not IsDBNull(hospdt.Rows(0)("HospitalAddress4")) Then

                If strAdress.Trim.Length > 0 Then
                    strAdress = strAdress & " " & hospdt.Rows(0)("HospitalAddress4") & "<div class='clear'></div>"
                Else
                    strAdress = hospdt.Rows(0)("HospitalAddress4")

                End If

            End If
        End If
        If Not IsDBNull(hospdt.Rows(0)("HospitalPhone")) Then

            If strAdress.Trim.Length > 0 Then
                strAdress = strAdress & "<br/>Phone : " & hospdt.Rows(0)("HospitalPhone") & "<div class='clear'></div>"
            Else
                ' With no address before it, the phone text starts the string and has no space
                ' before the colon.
                strAdress = "<br/>Phone: " & hospdt.Rows(0)("HospitalPhone")
            End If
        End If

        If Not IsDBNull(hospdt.Rows(0)("HospitalEmail")) Then

            If strAdress.Trim.Length > 0 Then

                strAdress = strAdress & " Email : " & hospdt.Rows(0)("HospitalEmail") & "<div class='clear'></div>"
            Else
                strAdress = " Email : " & hospdt.Rows(0)("HospitalEmail")

            End If

        End If

        If Not IsDBNull(hospdt.Rows(0)("GSTIN")) Then
            ' When the template contains the HospGST=Y marker, GSTIN goes only into its own
            ' [GSTIN] placeholder. Otherwise it is also appended to the address block.
            If _FileData.Contains("<!--[HospGST=Y]-->") Then
                _FileData = _FileData.Replace("[GSTIN]", hospdt.Rows(0)("GSTIN"))

            Else
                If strAdress.Trim.Length > 0 Then

                    strAdress = strAdress & " GSTIN : " & hospdt.Rows(0)("GSTIN") & "<div class='clear'></div>"
                Else
                    strAdress = " GSTIN : " & hospdt.Rows(0)("GSTIN")
                End If

                _FileData = _FileData.Replace("[GSTIN]", hospdt.Rows(0)("GSTIN"))

            End If
        End If
        _FileData = _FileData.Replace("[HospitalAddress]", strAdress)
        ' The CIN goes to a hidden field, not the template. A null value is stored as a single
        ' space.
        hidCIN.Value = If(IsDBNull(hospdt.Rows(0)("HOC_CINNUMBER")), " ", hospdt.Rows(0)("HOC_CINNUMBER"))
        ' ToString turns a DBNull PAN into an empty string instead of throwing.
        _FileData = _FileData.Replace("[HospitalPAN]", hospdt.Rows(0)("MHC_HOSPANNUMBER").ToString)

        Return True

    End Function
    Public Sub PendingReqPrinting(Slno As String, _datefrm As Date, _dateto As Date)


        Dim dt As New DataTable, dtSearchList As New DataTable
        Dim gen As New GenFunction
        Dim objHospitalBLL As New HospitalBLL
        Dim dtHospDetails As New DataTable
        Dim address As String = ""
        Dim bodydetails As New System.Text.StringBuilder

        Try
            Dim FileData As String = ""
            ' Templates are resolved from the site root, so the htm file must exist under
            ' PharmacyStore/html or OpenText throws into the Catch.
            Dim folderPath As String = Server.MapPath("~") + "/PharmacyStore/html/"

            Dim fi As New IO.FileInfo(folderPath + "PendingRequesition.htm")

            Dim objReader As System.IO.StreamReader = fi.OpenText()

            ' The template is HTML-decoded before filling, so entities stored in the file become
            ' literal markup. For example, "&lt;tr&gt;" becomes "<tr>".
            FileData = Server.HtmlDecode(objReader.ReadToEnd)

            objReader.Close()

            ' The hospital header is applied first, and the result is shown right away. If a later
            ' step fails, the page keeps this partly filled template.
            HospitalInformationIncReport(FileData, "P")
            FileData = FileData.Replace("[Store]", Session("CounterName"))
            PrintAreaDiv.InnerHtml = FileData
            dtHospDetails = objHospitalBLL.RetrieveAsDt
            dt = New PendingRequestBLL().GetRequistionItemRemarks(Slno)
            ' The header list is fetched for the whole store counter and date range, then narrowed
            ' to the requested serial number below.
            dtSearchList = New PendingRequestBLL().PendingRequestFetch(Session("StoreCounter"), _datefrm, _dateto, "", "")
            If Not IsNothing(dtSearchList) And dtSearchList.Rows.Count > 0 Then
                ' Single quotes are doubled for the DataTable.Select expression. For example, O'B
                ' becomes SRC_SLNO='O''B', and a Nothing Slno filters on an empty string.
                Dim slnoFilter As String = "SRC_SLNO='" & If(Slno, "").Replace("'", "''") & "'"
                ' CopyToDataTable throws when no row matches the filter. The exception is then
                ' handled by the Catch, which shows the error popup.
                FileData = FileData.Replace("[ReqNo]", Server.HtmlEncode(Convert.ToString(IIf(IsDBNull(dtSearchList.Select(slnoFilter).CopyToDataTable.Rows(0)("SR_NO")), "", dtSearchList.Select(slnoFilter).CopyToDataTable.Rows(0)("SR_NO")))))
                ' The reference field is always printed blank.
                FileData = FileData.Replace("[Ref]", "")
                FileData = FileData.Replace("[ReqBy]", Server.HtmlEncode(Convert.ToString(IIf(IsDBNull(dtSearchList.Select(slnoFilter).CopyToDataTable.Rows(0)("SRC_REQuest")), "", dtSearchList.Select(slnoFilter).CopyToDataTable.Rows(0)("SRC_REQuest")))))
                FileData = FileData.Replace("[ReqToLoc]", Server.HtmlEncode(Convert.ToString(IIf(IsDBNull(dtSearchList.Select(slnoFilter).CopyToDataTable.Rows(0)("STC_DESC")), "", dtSearchList.Select(slnoFilter).CopyToDataTable.Rows(0)("STC_DESC")))))
                FileData = FileData.Replace("[ReqFromOut]", Server.HtmlEncode(Convert.ToString(IIf(IsDBNull(dtSearchList.Select(slnoFilter).CopyToDataTable.Rows(0)("OUC_DESC")), "", dtSearchList.Select(slnoFilter).CopyToDataTable.Rows(0)("OUC_DESC")))))

            End If

            ' This builds a second address with comma separators and no Address3 or GSTIN.
            ' [HospitalName] and [HospitalAddress] were already replaced by
            ' HospitalInformationIncReport, so these replacements only change the output if the
            ' template still holds those tokens.
            If dtHospDetails.Rows.Count > 0 Then
                FileData = FileData.Replace("[HospitalName]", CStr(dtHospDetails.Rows(0)("HospitalName")))

                If Not IsDBNull(dtHospDetails.Rows(0)("HospitalAddress1")) Then address = CStr(dtHospDetails.Rows(0)("HospitalAddress1"))
                If Not IsDBNull(dtHospDetails.Rows(0)("HospitalAddress2")) Then
                    If address.Trim.Length > 0 Then
                        address = address + ", " + CStr(dtHospDetails.Rows(0)("HospitalAddress2"))
                    Else
                        address = CStr(dtHospDetails.Rows(0)("HospitalAddress2"))

                    End If

                End If
                If Not IsDBNull(dtHospDetails.Rows(0)("HospitalAddress4")) Then
                    If address.Trim.Length > 0 Then
                        address = address + ", " + CStr(dtHospDetails.Rows(0)("HospitalAddress4"))
                    Else
                        address = CStr(dtHospDetails.Rows(0)("HospitalAddress4"))

                    End If
                End If
                If Not IsDBNull(dtHospDetails.Rows(0)("HospitalPhone")) Then
                    If address.Trim.Length > 0 Then
                        address = address + "<br/>Phone : " + CStr(dtHospDetails.Rows(0)("HospitalPhone"))
                    Else
                        address = "<br/>Phone: " + CStr(dtHospDetails.Rows(0)("HospitalPhone"))

                    End If
                End If
                If Not IsDBNull(dtHospDetails.Rows(0)("HospitalEmail")) Then
                    If address.Trim.Length > 0 Then
                        address = address + ", Email : " + CStr(dtHospDetails.Rows(0)("HospitalEmail"))
                    Else
                        address = "Email : " + CStr(dtHospDetails.Rows(0)("HospitalEmail"))

                    End If

                End If

            End If

            ' Each item row becomes one table row numbered from 1, with every value HTML-encoded
            ' and nulls printed as empty cells.
            For i As Integer = 0 To dt.Rows.Count - 1
                bodydetails.AppendLine("<tr>")
                bodydetails.AppendLine("<td style='text-align:right'>" + CStr(i + 1) + "</td>")
                bodydetails.AppendLine("<td style='text-align:left'>" & Server.HtmlEncode(Convert.ToString(dt.Rows(i)("IT_CODE"))) & "</td>")
                ' A null value gives an empty cell. Spaces are put around "&" before encoding. For
                ' example, "A&B" prints as "A &amp; B".
                bodydetails.AppendLine("<td style='text-align:left'>" + Server.HtmlEncode(dt.Rows(i)("itc_desc").ToString.Replace("&", " & ")) + "</td>")
                bodydetails.AppendLine("<td style='text-align:left'>" & Server.HtmlEncode(Convert.ToString(dt.Rows(i)("UOM"))) & "</td>")
                bodydetails.AppendLine("<td style='text-align:right'>" & Server.HtmlEncode(Convert.ToString(dt.Rows(i)("SRN_QTY"))) & "</td>")
                bodydetails.AppendLine("</tr>")
            Next
            ' The requisition date comes from the first item row. With no items, Rows(0) throws
            ' and the Catch shows the error.
            FileData = FileData.Replace("[Date]", gen.GetDateString(dt.Rows(0)("SRD_DATE"), "dd/MM/yyyy"))
            FileData = FileData.Replace("[TbodyDEtails]", bodydetails.ToString)
            FileData = FileData.Replace("[HospitalAddress]", address)
            ' This overwrites the interim content set earlier with the fully filled template.
            PrintAreaDiv.InnerHtml = FileData
        Catch ex As Exception

            gen.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " _
                         & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

            ' Unlike QuotationPrinting, this failure path also runs a client script that shows an
            ' error message.
            Dim scripts As String = ""
            scripts = "ShowError('Error','Error on loading');"
            gen.RunScript(Me, scripts, True)
        End Try

    End Sub

    Public Sub QuotationPrinting(QTID As String)
        Dim gen As New GenFunction
        Try
            Dim FileData As String = ""

            Dim folderPath As String = Server.MapPath("~") + "/PharmacyStore/html/"
            Dim fi As New IO.FileInfo(folderPath + "QuotationPrint.html")
            Dim objReader As System.IO.StreamReader = fi.OpenText()
            FileData = Server.HtmlDecode(objReader.ReadToEnd)
            objReader.Close()

            ' LoadQutation receives the decoded template before the hospital fields and [Store]
            ' are filled in.
            LoadQutation(FileData, QTID)
            HospitalInformationIncReport(FileData, "P")
            FileData = FileData.Replace("[Store]", Session("CounterName"))

            PrintAreaDiv.InnerHtml = FileData
        Catch ex As Exception
            ' Failures are only logged. No error script is sent, so the print area keeps whatever
            ' content it had before.
            gen.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " _
                             & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try
    End Sub
End Class
