' Fills the placeholders of an HTML print template with one quotation enquiry's details: the
' header, the supplier address block, the user name and one table row per item.
' LoadQutationEnquiry receives the template text by reference and looks up the enquiry rows by
' serial number. It then reads the supplier record and the hospital's decimal setting, and
' replaces tokens such as [QUOTATIONID], [SUPPLIERDETL] and [TbodyDetails] in that same string. If
' no enquiry rows come back, every token is left as it was. Errors are logged and shown to the
' browser through a script, not rethrown.
Imports System.Web
Imports Cylaza.Sysatro.CAS.Domain

Partial Class Store_StorePrint
    Inherits System.Web.UI.Page

#Region "Loading Quotation Enquiry"
    ''' <summary>
    ''' The caller gets its result through _FileData, which is edited in place. A blank or
    ''' whitespace-only qtcode adds no filter, so GetEnquiryDetails is called with an empty string.
    ''' </summary>
    Private Sub LoadQutationEnquiry(ByRef _FileData As String, ByVal qtcode As String)
        Dim ObjBLL As New PharmacyStoreBLL
        Dim QuotationDetlDt As New DataTable
        Dim ItemTbody As New System.Text.StringBuilder
        Dim GF As New GenFunction
        Dim ObjPharmacyBLL As New PharmacyStoreBLL
        Dim dtSupplierDetails As New DataTable
        Dim dtHospitalData As New DataTable
        ' The hospital settings are read before the Try, so an exception here is not handled below
        ' and goes to the caller.
        dtHospitalData = ObjBLL.GetInventorySettingsForHospital()
        Try
            Dim wherestr As String = ""
            If Len(Trim(qtcode)) > 0 Then
                ' Single quotes are doubled before the code is put into the SQL literal, so a code
                ' O'1 becomes 'O''1'.
                wherestr &= "      AND quotenquirymast.QEC_SLNO  = '" + qtcode.Trim().Replace("'", "''") + "' "
            End If
            QuotationDetlDt = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetEnquiryDetails(wherestr)
            If QuotationDetlDt.Rows.Count > 0 Then
                ' Header values come only from the first row, while the loop below prints every
                ' row.
                Dim qtno As String = QuotationDetlDt.Rows(0).Item("QE_NO")
                _FileData = _FileData.Replace("[QUOTATIONID]", HttpUtility.HtmlEncode(qtno))
                _FileData = _FileData.Replace("[DATE]", New GenFunction().GetDateString(QuotationDetlDt.Rows(0).Item("QED_DATE"), "dd/MM/yyyy"))
                If Not IsDBNull(QuotationDetlDt.Rows(0).Item("SUC_NAME")) Then
                    ' Spaces are put around & before encoding, so a name A&B is written as "A
                    ' &amp; B".
                    _FileData = _FileData.Replace("[SUPPLIER]", HttpUtility.HtmlEncode(QuotationDetlDt.Rows(0).Item("SUC_NAME").ToString().Replace("&", " & ")))
                Else
                    _FileData = _FileData.Replace("[SUPPLIER]", "")
                End If
                ' When SU_CODE is null, dtSupplierDetails stays the empty table created above, so
                ' the Else branch blanks [SUPPLIERDETL].
                If Not IsDBNull(QuotationDetlDt.Rows(0).Item("SU_CODE")) Then dtSupplierDetails = ObjPharmacyBLL.GetSupplier(Session("StoreCounter"), QuotationDetlDt.Rows(0).Item("SU_CODE"), "T")
                ' A supplier code that the lookup does not find leaves the address blank.
                If dtSupplierDetails.Rows.Count > 0 Then
                    Dim strSuppAdrress As String = ""
                    If Not IsDBNull(dtSupplierDetails.Rows(0).Item("SUC_ADD1")) Then
                        ' Each address part is HTML-encoded and followed by a clear div that puts
                        ' the next part on a new line. A later part is joined with a leading space
                        ' only when something is already in the block.
                        strSuppAdrress = HttpUtility.HtmlEncode(dtSupplierDetails.Rows(0).Item("SUC_ADD1").ToString().Replace("&", " & ")) + "<div class='clear'></div>"
                    End If
                    If Not IsDBNull(dtSupplierDetails.Rows(0).Item("SUC_ADD2")) Then
                        If strSuppAdrress.Trim().Length > 0 Then
                            strSuppAdrress = strSuppAdrress + " " + HttpUtility.HtmlEncode(dtSupplierDetails.Rows(0).Item("SUC_ADD2").ToString().Replace("&", " & ")) + "<div class='clear'></div>"
                        Else
                            strSuppAdrress = HttpUtility.HtmlEncode(dtSupplierDetails.Rows(0).Item("SUC_ADD2").ToString().Replace("&", " & ")) + "<div class='clear'></div>"
                        End If
                    End If

                    If Not IsDBNull(dtSupplierDetails.Rows(0).Item("SUC_ADD3")) Then
                        If strSuppAdrress.Trim().Length > 0 Then
                            strSuppAdrress = strSuppAdrress + " " + HttpUtility.HtmlEncode(dtSupplierDetails.Rows(0).Item("SUC_ADD3").ToString().Replace("&", " & ")) + "<div class='clear'></div>"
                        Else
                            strSuppAdrress = HttpUtility.HtmlEncode(dtSupplierDetails.Rows(0).Item("SUC_ADD3").ToString().Replace("&", " & ")) + "<div class='clear'></div>"
                        End If
                    End If
                    If Not IsDBNull(dtSupplierDetails.Rows(0).Item("SUC_ADD4")) Then
                        If strSuppAdrress.Trim().Length > 0 Then
                            strSuppAdrress = strSuppAdrress + " " + HttpUtility.HtmlEncode(dtSupplierDetails.Rows(0).Item("SUC_ADD4").ToString().Replace("&", " & ")) + "<div class='clear'></div>"
                        Else
                            strSuppAdrress = HttpUtility.HtmlEncode(dtSupplierDetails.Rows(0).Item("SUC_ADD4").ToString().Replace("&", " & ")) + "<div class='clear'></div>"
                        End If
                    End If
                    ' The labels Fax, Email and Phone are written as literal text and only the
                    ' values are encoded. For example, when only SUC_PHONE is set, the block is
                    ' "Phone: " plus the value plus a clear div.
                    If Not IsDBNull(dtSupplierDetails.Rows(0).Item("SUC_FAX")) Then
                        If strSuppAdrress.Trim().Length > 0 Then
                            strSuppAdrress = strSuppAdrress + "Fax : " & HttpUtility.HtmlEncode(dtSupplierDetails.Rows(0).Item("SUC_FAX").ToString()) & "<div class='clear'></div>"
                        Else
                            strSuppAdrress = "Fax : " & HttpUtility.HtmlEncode(dtSupplierDetails.Rows(0).Item("SUC_FAX").ToString()) & "<div class='clear'></div>"
                        End If
                    End If
                    If Not IsDBNull(dtSupplierDetails.Rows(0).Item("SUC_EMAIL")) Then
                        If strSuppAdrress.Trim().Length > 0 Then
                            strSuppAdrress = strSuppAdrress + " Email : " & HttpUtility.HtmlEncode(dtSupplierDetails.Rows(0).Item("SUC_EMAIL").ToString()) & "<div class='clear'></div>"
                        Else
                            strSuppAdrress = "Email : " & HttpUtility.HtmlEncode(dtSupplierDetails.Rows(0).Item("SUC_EMAIL").ToString()) & "<div class='clear'></div>"
                        End If
                    End If
                    If Not IsDBNull(dtSupplierDetails.Rows(0).Item("SUC_PHONE")) Then
                        If strSuppAdrress.Trim().Length > 0 Then
                            strSuppAdrress = strSuppAdrress + "Phone : " & HttpUtility.HtmlEncode(dtSupplierDetails.Rows(0).Item("SUC_PHONE").ToString()) & "<div class='clear'></div>"
                        Else
                            strSuppAdrress = "Phone: " & HttpUtility.HtmlEncode(dtSupplierDetails.Rows(0).Item("SUC_PHONE").ToString()) & "<div class='clear'></div>"
                        End If
                    End If
                    _FileData = _FileData.Replace("[SUPPLIERDETL]", strSuppAdrress)
                Else
                    _FileData = _FileData.Replace("[SUPPLIERDETL]", "")
                End If
                ' Convert.ToString turns a missing session value into an empty string, so the
                ' token is blanked instead of the call failing.
                _FileData = _FileData.Replace("[username]", HttpUtility.HtmlEncode(Convert.ToString(Session("UserName"))))
                'Getting Decimal from Setup
                Dim Decimalpoint As Integer = 2
                ' The number of decimal places defaults to 2. HON_DECIMAL from the first settings
                ' row replaces it when that value is not null.
                If Not IsDBNull(dtHospitalData.Rows(0).Item("HON_DECIMAL")) Then
                    Decimalpoint = dtHospitalData.Rows(0).Item("HON_DECIMAL")
                End If

                Dim SerialNo As Integer = 0
                For i As Integer = 0 To QuotationDetlDt.Rows.Count - 1
                    SerialNo += 1
                    ItemTbody.AppendLine("<tr>")
                    ' SerialNo always equals i + 1, so the rows are numbered 1, 2, 3 in query
                    ' order.
                    ItemTbody.AppendLine("<td style='text-align:right' class='vsbRow0'>" & SerialNo & "</td>")
                    ItemTbody.AppendLine("<td style='text-align:left;width:60%;padding-left:5%;' class='vsbRow1'>" & HttpUtility.HtmlEncode(QuotationDetlDt.Rows(i).Item("ITC_DESC").ToString.Replace("&", " & ")) & "</td>")
                    ' A null quantity prints as zero. With Decimalpoint 2 and group digits off,
                    ' 1234.5 prints as 1234.50 with no thousands separator.
                    ItemTbody.AppendLine("<td style='text-align:right;width:10%;'  class='vsbRow2'>" & FormatNumber(CDec(If(IsDBNull(QuotationDetlDt.Rows(i).Item("QTY")), 0, QuotationDetlDt.Rows(i).Item("QTY"))), Decimalpoint, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                    ItemTbody.AppendLine("<td style='text-align:left; padding-left:10%;' class='vsbRow3'>" & HttpUtility.HtmlEncode(QuotationDetlDt.Rows(i).Item("qtyType").ToString()) & "</td>")
                    ItemTbody.AppendLine("</tr>")
                Next
                ' String.Replace does nothing when the template has no such token, so a template
                ' without [TbodyDetails] simply gets no item rows.
                _FileData = _FileData.Replace("[TbodyDetails]", ItemTbody.ToString())
            End If
        Catch ex As Exception
            ' The log entry holds the method name, the message and the raw request URL. Any
            ' replacements made before the exception stay in _FileData, because the string was
            ' edited in place.
            GF.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            GF.RunScript(Me, "ShowError('Error','Error on loading');", True)
        End Try
    End Sub

#End Region


End Class
