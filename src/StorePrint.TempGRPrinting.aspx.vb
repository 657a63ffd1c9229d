' Builds a printable HTML page for one temporary goods receipt and places it in PrintAreaDiv. It
' first reads two settings: the GST flag from the store counter's parameters and the decimal
' places from the hospital inventory settings. It then loads the HTML template from disk and
' replaces its bracketed placeholders with the header, supplier, GST, line-item, total,
' amount-in-words and user values. Session must hold "StoreCounter" and "Username". Any exception,
' including an empty lookup result read through Rows(0), is logged and leaves PrintAreaDiv
' unassigned.
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Text

Partial Class Store_StorePrint
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' GrnSlnoCode selects the temporary receipt to load. Every settings, supplier and receipt
    ''' lookup inside the Try must return at least one row, or at least one detail line, for the
    ''' page to render.
    ''' </summary>
    Public Sub TempGRPrinting(ByVal GrnSlnoCode As String)
        Dim drHomeCP As String = ""
        Dim drHomeContentDS As String = ""

        Dim objVBgen As New GenFunction
        Dim objBLLStore As New PharmacyStoreBLL

        Dim SupplierName As String = ""
        Dim SupplierAddress1 As String = ""
        Dim SupplierAddress2 As String = ""
        Dim SupplierAddress3 As String = ""
        Dim SupplierAddress4 As String = ""
        Dim FooterNote As String = ""
        Dim SupplierInvcHTML As String = ""
        Dim GrandTotal As Double = 0
        Dim TotalAddition As Double = 0
        Dim TotalDiscount As Double = 0
        Dim TotTax As Double = 0
        Dim GrandNetTotal As Double = 0
        Dim dtSupplier As New DataTable
        Dim strTemplateHtml As String = ""
        Dim Sno As Integer = 0
        Dim str As New StringBuilder

        Dim strHTML As String = ""
        Dim SubTotal As Integer = 0
        Dim decTotalValue As Double = 0

        ' Stays 0 unless HON_DECIMAL is set and positive. It sets the decimal places for
        ' quantities, discounts, tax, line totals and totals, while decHON_INVENTORYDECIMAL sets
        ' them for purchase rate and MRP.
        Dim decHON_DECIMAL As Integer
        Dim decHON_INVENTORYDECIMAL As Integer = 0
        Dim Path As String = ""
        Dim objFileInfo As System.IO.FileInfo

        Dim mySourceReader As System.IO.StreamReader
        Dim Rupeeword As String
        Dim RegType As String = ""
        Dim strGSTRow As String = ""
        Dim strQuery As String = ""
        Dim GSTHospital As DataTable
        Dim strGST As String = ""
        Dim blnGST As Boolean = False
        Dim blnResult As Boolean
        Dim rst, grst As Boolean
        Dim IGSTY As Double = 0
        Dim CGSTY As Double = 0
        Dim SGSTY As Double = 0
        Dim OldRate As Double = 0
        Dim TotalGrnBase As Double = 0

        Dim dtGRNbasedParameters As New DataTable
        Dim strTH As String = ""
        Dim WithGST As Boolean = False
        Try

            strTemplateHtml = ""
            Path = Server.MapPath("~") & "/PharmacyStore/html/"
            objFileInfo = New System.IO.FileInfo(Path & "TemperoryGREPrint.html")
            ' GST columns are turned on only when MHC_GST trims to "Y"; a DBNull or any other
            ' value leaves WithGST False.
            dtGRNbasedParameters = New PharmacyStoreBLL().GetGRNbasedParameters(Trim(HttpContext.Current.Session("StoreCounter")))

            If Not IsDBNull(dtGRNbasedParameters.Rows(0)("MHC_GST")) Then
                If Trim(dtGRNbasedParameters.Rows(0)("MHC_GST")) = "Y" Then
                    WithGST = True
                End If
            End If
            GSTHospital = New PharmacyStoreBLL().GetInventorySettingsForHospital()

            ' Both precisions are read only when HON_DECIMAL is positive, so a zero or null
            ' setting prints whole numbers. FormatNumber is called with a leading zero, no
            ' parentheses and no digit grouping, so 1234.5 at 2 places prints "1234.50" and 0.5
            ' prints "0.50".
            If Not IsDBNull(GSTHospital.Rows(0)("HON_DECIMAL")) Then
                If Val(GSTHospital.Rows(0)("HON_DECIMAL")) > 0 Then
                    decHON_DECIMAL = GSTHospital.Rows(0)("HON_DECIMAL")
                    decHON_INVENTORYDECIMAL = GSTHospital.Rows(0)("HON_INVENTORYDECIMAL")
                End If
            End If

            mySourceReader = objFileInfo.OpenText()
            ' The whole template is HTML-decoded before any substitution, so every placeholder is
            ' matched against the decoded text.
            strTemplateHtml = Server.HtmlDecode(mySourceReader.ReadToEnd())
            mySourceReader.Close()

            blnResult = HospitalInformationIncReport(strTemplateHtml, "P")

            Dim objTemperoryGrn As TemporaryGrnMasterDTO = CType(New PharmacyStoreBLL().LoadTemperoryGrn(GrnSlnoCode), TemporaryGrnMasterDTO)
            ' Only a cancel flag of exactly "Y" adds the "(Cancelled)" marker next to the status
            ' label; any other value clears it.
            If objTemperoryGrn.GRC_CANCEL = "Y" Then
                strTemplateHtml = strTemplateHtml.Replace("[LBLCStatus]", "(Cancelled)")
            Else
                strTemplateHtml = strTemplateHtml.Replace("[LBLCStatus]", "")
            End If
            ' The supplier comes from the supplier code of the first detail line, so a receipt
            ' with no detail lines fails here and goes to the log.
            dtSupplier = objBLLStore.GetSupplier(Session("StoreCounter"), objTemperoryGrn.ListDetailDTO(0).SupplierCode, "T")
            strTemplateHtml = strTemplateHtml.Replace("[GRN]", HttpUtility.HtmlEncode(objTemperoryGrn.GR_NO))
            strTemplateHtml = strTemplateHtml.Replace("[Date]", objVBgen.GetDateString(objTemperoryGrn.GRD_DATE, "dd/MM/yyyy"))
            strTemplateHtml = strTemplateHtml.Replace("[Delivery]", HttpUtility.HtmlEncode(objTemperoryGrn.GRC_DELNO))
            strTemplateHtml = strTemplateHtml.Replace("[DeliveryDate]", objVBgen.GetDateString(objTemperoryGrn.GRD_DELDATE, "dd/MM/yyyy"))

            If Not IsDBNull(dtSupplier.Rows(0)("SUC_NAME")) Then
                strTemplateHtml = strTemplateHtml.Replace("[CLIENTNAME]", If(IsDBNull(dtSupplier.Rows(0)("SUC_NAME")), " ", HttpUtility.HtmlEncode(dtSupplier.Rows(0)("SUC_NAME").ToString().Replace("&", " & "))))

                strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS1]", If(IsDBNull(dtSupplier.Rows(0)("SUC_ADD1")), " ", HttpUtility.HtmlEncode(dtSupplier.Rows(0)("SUC_ADD1").ToString().Replace("&", " & "))))
                strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS2]", If(IsDBNull(dtSupplier.Rows(0)("SUC_ADD2")), " ", ", " + HttpUtility.HtmlEncode(dtSupplier.Rows(0)("SUC_ADD2").ToString().Replace("&", " & "))))
                strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS3]", If(IsDBNull(dtSupplier.Rows(0)("SUC_ADD3")), " ", ", " + HttpUtility.HtmlEncode(dtSupplier.Rows(0)("SUC_ADD3").ToString().Replace("&", " & "))))
                strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS4]", If(IsDBNull(dtSupplier.Rows(0)("SUC_ADD4")), " ", ", " + HttpUtility.HtmlEncode(dtSupplier.Rows(0)("SUC_ADD4").ToString().Replace("&", " & "))))

            Else
                strTemplateHtml = strTemplateHtml.Replace("[CLIENTNAME]", " ")
                strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS1]", " ")
                strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS2]", " ")
                strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS3]", " ")
                strTemplateHtml = strTemplateHtml.Replace("[CLIENTADDRESS4]", " ")

            End If

            ' The receipt-level IGST flag picks the tax layout. "N" adds CGST and SGST headers and
            ' fills both totals. Any other non-null value adds a single IGST header, hides the
            ' SGST cell, relabels the CGST slot as "IGST" and puts the IGST total into the [CGST]
            ' placeholder. A DBNull amount leaves its placeholder text in the output.
            If WithGST = True Then
                If Not IsDBNull(objTemperoryGrn.GRC_IGSTBILL) Then
                    If Trim(objTemperoryGrn.GRC_IGSTBILL) = "N" Then
                        strTH = strTH & "<th>CGST</th><th>SGST</th>"
                        If Not IsDBNull(objTemperoryGrn.GRN_CGSTAMT) Then
                            strTemplateHtml = strTemplateHtml.Replace("[CGST]", FormatNumber(objTemperoryGrn.GRN_CGSTAMT, decHON_DECIMAL, TriState.True, TriState.False, TriState.False))
                        End If
                        If Not IsDBNull(objTemperoryGrn.GRN_SGSTAMT) Then
                            strTemplateHtml = strTemplateHtml.Replace("[SGST]", FormatNumber(objTemperoryGrn.GRN_SGSTAMT, decHON_DECIMAL, TriState.True, TriState.False, TriState.False))
                        End If
                        strTemplateHtml = strTemplateHtml.Replace("[lblCGST]", "CGST")
                    Else
                        strTH = strTH & "<th>IGST</th>"
                        strTemplateHtml = strTemplateHtml.Replace("[VSGST]", "display:none;")
                        strTemplateHtml = strTemplateHtml.Replace("[lblCGST]", "IGST")
                        If Not IsDBNull(objTemperoryGrn.GRN_IGSTAMT) Then
                            strTemplateHtml = strTemplateHtml.Replace("[CGST]", FormatNumber(objTemperoryGrn.GRN_IGSTAMT, decHON_DECIMAL, TriState.True, TriState.False, TriState.False))
                        End If
                    End If
                End If
                strTemplateHtml = strTemplateHtml.Replace("[GSTTRHEAD]", strTH)
            Else
                ' Without GST, the header placeholder is emptied and the three GST style
                ' placeholders are set to hide their elements.
                strTemplateHtml = strTemplateHtml.Replace("[GSTTRHEAD]", "")
                strTemplateHtml = strTemplateHtml.Replace("[VSGSTL]", "display:none;")
                strTemplateHtml = strTemplateHtml.Replace("[VCGSTL]", "display:none;")
                strTemplateHtml = strTemplateHtml.Replace("[VSGST]", "display:none;")
            End If

            ' Each detail line becomes one table row, numbered from 1 by Sno. A cell guarded by an
            ' IsDBNull check is emitted only when its value is not DBNull.
            For A As Integer = 0 To objTemperoryGrn.ListDetailDTO.Count - 1
                Sno = Sno + 1
                str.AppendLine("<tr>")
                str.AppendLine("<td>" & Sno & "</td>")
                str.AppendLine("<td style='text-align:left !important'>" & HttpUtility.HtmlEncode(objTemperoryGrn.ListDetailDTO(A).ItemDesc) & "</td>") 'Item Name
                If Not IsDBNull(objTemperoryGrn.ListDetailDTO(A).GRN_QTY) Then
                    str.AppendLine("<td>" & FormatNumber(objTemperoryGrn.ListDetailDTO(A).GRN_QTY, decHON_DECIMAL, TriState.True, TriState.False, TriState.False) & "</td>") 'GRN_QTY
                End If
                If Not IsDBNull(objTemperoryGrn.ListDetailDTO(A).GRN_FREE) Then
                    str.AppendLine("<td>" & FormatNumber(objTemperoryGrn.ListDetailDTO(A).GRN_FREE, decHON_DECIMAL, TriState.True, TriState.False, TriState.False) & "</td>") 'GRN_FQTY
                End If
                If Not IsDBNull(objTemperoryGrn.ListDetailDTO(A).BatchNo) Then
                    str.AppendLine("<td>" & HttpUtility.HtmlEncode(objTemperoryGrn.ListDetailDTO(A).BatchNo) & "</td>") 'batchNo
                End If
                str.AppendLine("<td>" & objVBgen.GetDateString(objTemperoryGrn.ListDetailDTO(A).ExpDate, "dd/MM/yyyy") & "</td>") 'Expiry Date
                If Not IsDBNull(objTemperoryGrn.ListDetailDTO(A).GRN_DISPER) Then
                    str.AppendLine("<td>" & FormatNumber(objTemperoryGrn.ListDetailDTO(A).GRN_DISPER, decHON_DECIMAL, TriState.True, TriState.False, TriState.False) & "</td>") 'disc Per
                End If
                ' Per-line GST cells follow the line's own IGST flag: "Y" emits one IGST cell, "N"
                ' emits CGST and SGST cells, and any other value emits none. The three amounts are
                ' reset for each row, so a missing amount prints as zero instead of carrying over
                ' from the previous line.
                If WithGST = True Then
                    CGSTY = 0
                    SGSTY = 0
                    IGSTY = 0
                    If objTemperoryGrn.ListDetailDTO(A).GRC_IGSTBILL = "Y" Then
                        If Not IsDBNull(objTemperoryGrn.ListDetailDTO(A).GDN_IGSTAMT) Then
                            IGSTY = Val(objTemperoryGrn.ListDetailDTO(A).GDN_IGSTAMT)
                        End If
                        str.AppendLine("<td>" & FormatNumber(IGSTY, decHON_DECIMAL, TriState.True, TriState.False, TriState.False) & "</td>")
                    ElseIf objTemperoryGrn.ListDetailDTO(A).GRC_IGSTBILL = "N" Then
                        If Not IsDBNull(objTemperoryGrn.ListDetailDTO(A).GDN_CGSTAMT) Then
                            CGSTY = Val(objTemperoryGrn.ListDetailDTO(A).GDN_CGSTAMT)
                        End If
                        If Not IsDBNull(objTemperoryGrn.ListDetailDTO(A).GDN_SGSTAMT) Then
                            SGSTY = Val(objTemperoryGrn.ListDetailDTO(A).GDN_SGSTAMT)
                        End If
                        str.AppendLine("<td>" & FormatNumber(CGSTY, decHON_DECIMAL, TriState.True, TriState.False, TriState.False) & "</td>")
                        str.AppendLine("<td>")
                        str.AppendLine(FormatNumber(SGSTY, decHON_DECIMAL, TriState.True, TriState.False, TriState.False))
                        str.AppendLine("</td>")
                    End If
                End If
                If Not IsDBNull(objTemperoryGrn.ListDetailDTO(A).GRN_TAXAMT) Then
                    str.AppendLine("<td>" & FormatNumber(objTemperoryGrn.ListDetailDTO(A).GRN_TAXAMT, decHON_DECIMAL, TriState.True, TriState.False, TriState.False) & "</td>") 'Tax Amount
                End If
                If Not IsDBNull(objTemperoryGrn.ListDetailDTO(A).GRN_RATE) Then
                    ' Rate and MRP use the inventory precision instead of the general one. For
                    ' example, with 4 inventory places, a rate of 12.5 prints "12.5000".
                    str.AppendLine("<td>" & FormatNumber(objTemperoryGrn.ListDetailDTO(A).GRN_RATE, decHON_INVENTORYDECIMAL, TriState.True, TriState.False, TriState.False) & "</td>") ' PurRate
                End If
                If Not IsDBNull(objTemperoryGrn.ListDetailDTO(A).ITN_MRP) Then
                    str.AppendLine("<td>" & FormatNumber(objTemperoryGrn.ListDetailDTO(A).ITN_MRP, decHON_INVENTORYDECIMAL, TriState.True, TriState.False, TriState.False) & "</td>") 'Mrp
                End If

                ' The line total is quantity times rate plus tax, with no discount subtracted. For
                ' example, quantity 10 at rate 12.5 with tax 7.5 gives 132.5, shown as "132.50" at
                ' 2 places.
                Dim LineTotal As Double = 0
                LineTotal = objTemperoryGrn.ListDetailDTO(A).GRN_QTY * objTemperoryGrn.ListDetailDTO(A).GRN_RATE + objTemperoryGrn.ListDetailDTO(A).GRN_TAXAMT
                str.AppendLine("<td>" & FormatNumber(LineTotal, decHON_DECIMAL, TriState.True, TriState.False, TriState.False) & "</td>")
                str.AppendLine("</tr>")
                ' Running totals are added up for each line. GrandNetTotal is recomputed on every
                ' pass, so its final value is the grand total minus the summed discount amounts.
                ' For example, lines of 132.5 and 50 with discounts of 2.5 and 0 give 182.5 - 2.5
                ' = 180.
                GrandTotal = GrandTotal + Double.Parse(objTemperoryGrn.ListDetailDTO(A).GRN_QTY * objTemperoryGrn.ListDetailDTO(A).GRN_RATE + objTemperoryGrn.ListDetailDTO(A).GRN_TAXAMT)
                TotTax = TotTax + Double.Parse(objTemperoryGrn.ListDetailDTO(A).GRN_TAXAMT)
                TotalDiscount = TotalDiscount + Double.Parse(objTemperoryGrn.ListDetailDTO(A).GRN_DISAMT)
                GrandNetTotal = GrandTotal - TotalDiscount

            Next

            ' All four totals use the general precision. When there are no detail lines they stay
            ' 0, though that case has already failed at the supplier lookup.
            strTemplateHtml = strTemplateHtml.Replace("[GrandT]", FormatNumber(GrandTotal, decHON_DECIMAL, TriState.True, TriState.False, TriState.False)) 'GrandTotal

            strTemplateHtml = strTemplateHtml.Replace("[TaxAmount]", FormatNumber(TotTax, decHON_DECIMAL, TriState.True, TriState.False, TriState.False)) 'TotTax
            strTemplateHtml = strTemplateHtml.Replace("[Disocunt]", FormatNumber(TotalDiscount, decHON_DECIMAL, TriState.True, TriState.False, TriState.False)) 'TotalDiscount
            strTemplateHtml = strTemplateHtml.Replace("[NetAmount]", FormatNumber(GrandNetTotal, decHON_DECIMAL, TriState.True, TriState.False, TriState.False)) 'GrandNetTotal
            ' The accumulated row HTML goes into the table body in a single replacement, after the
            ' header and totals are filled.
            strTemplateHtml = strTemplateHtml.Replace("[tbodyDetails]", str.ToString())
            RegType = New PharmacyStoreBLL().GetRegType()
            ' For registration type "U", the net total's string form is split at "." into whole
            ' and fractional parts for the business layer's word conversion. 180 passes ("180",
            ' "0"), and 180.75 passes ("180", "75"). Any other type uses the page's own
            ' NumberToWords on the numeric value.
            If RegType = "U" Then
                Dim strArr() As String = GrandNetTotal.ToString().Split(".")
                Rupeeword = New PharmacyStoreBLL().NumberToWords(strArr(0), If(strArr.Length > 1, strArr(1), "0"), RegType)
                strTemplateHtml = strTemplateHtml.Replace("[RupeeWords]", Rupeeword)
            Else
                strTemplateHtml = strTemplateHtml.Replace("[RupeeWords]", NumberToWords(GrandNetTotal))
            End If
            ' The session user name is HTML-encoded before it is inserted, like the other
            ' free-text values.
            strTemplateHtml = strTemplateHtml.Replace("[User]", HttpUtility.HtmlEncode(Session("Username")))

            ' The print area is assigned only after every substitution succeeds, so a failure
            ' part-way through never shows a half-filled template.
            PrintAreaDiv.InnerHtml = strTemplateHtml

        Catch ex As Exception
            ' Exceptions are logged with the method name, message and request URL and are not
            ' rethrown. The caller gets no signal, and PrintAreaDiv keeps whatever content it had
            ' before.
            objVBgen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
End Class
