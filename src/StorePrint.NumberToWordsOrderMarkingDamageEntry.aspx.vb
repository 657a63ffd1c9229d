' Converts an amount to words with Indian grouping (crore, lakh, thousand) and renders two
' printable pages, a purchase order marking and a damage entry, into PrintAreaDiv. Both print
' routines follow one path: read an HTML template from the site's html folder, HTML-decode it,
' load rows for the request's query values through PharmacyStoreBLL, build table markup in a
' StringBuilder, substitute bracketed placeholders and assign the result to
' PrintAreaDiv.InnerHtml. Any exception is logged through GenFunction rather than thrown, and the
' print area is then left unassigned. NumberToWords depends only on the currency names in the
' first row returned by GetCurrency.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Text
Imports System.IO
Imports System.Web.UI
Imports System
Imports System.Reflection
Imports System.Web
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Pharmacy
Imports System.Globalization

Partial Class Store_StorePrint
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the words group by group from the largest scale down, then spells the paise part by
    ''' calling itself on the two-digit fraction and joins both with the currency and coin names.
    ''' </summary>
    Shared Function NumberToWords(ByVal Num As Decimal) As String
        Dim dt As DataTable
        Dim Words As New System.Text.StringBuilder()
        ' FormatNumber returns a string without digit grouping, which is converted back to
        ' Decimal, so the value is rounded to two places before it is split, for example 12.3456
        ' becomes 12.35.
        Num = FormatNumber(Num, 2, TriState.False, , TriState.False)

        Dim i As Integer

        ' Convert.ToInt32 throws an OverflowException for values above Int32.MaxValue. For
        ' 1234.56, intWhole is 1234 and decFrac is 56.
        Dim intWhole As Int32 = Convert.ToInt32(Math.Floor(Num))
        Dim intCounts As Int32 = intWhole
        Dim decFrac As Decimal = (Num - intWhole) * 100
        Dim intHundred As Int32
        ' we have four groups such as -  
        ' lacs, thousands, hundred and rest 
        ' ------------------------------------------ initialization -------- 
        Dim str1to9() As String = {"", "One ", "Two ", "Three ", "Four ", "Five ", "Six ", "Seven ", "Eight ", "Nine "}
        Dim str10to19() As String = {"Ten ", "Eleven ", "Twelve ", "Thirteen ", "Fourteen ", "Fifteen ", "Sixteen ", "Seventeen ", "Eighteen ", "Nineteen "}
        ' 20-30-40-50-60-70-80-90 
        Dim strGroup20to99() As String = {"Twenty ", "Thirty ", "Forty ", "Fifty ", "Sixty ", "Seventy ", "Eighty ", "Ninety "}
        ' Thousand, Lakh and Crore groups from right 
        Dim strGroup3() As String = {"Thousand ", "Lakh ", "Crore "}
        ' Only slots 0 to 3 are used: 0 holds the last three digits, 1 the thousands, 2 the lakhs
        ' and 3 the crores.
        Dim GroupCount As Int32() = New Int32(4) {}
        i = 0
        ' ------------------------------------------ initialization -------- 
        '-------------- main logic--------------- 
        If intWhole = 0 Then
            ' With no coins either, returns before the fraction and the currency table are read.
            If decFrac = 0 Then Return "Zero"
            Words.Append("Zero ")
        End If
        Dim intOnes As Int32
        ' Worked example for 12345678: slot 0 is 678, thousands 12345 minus 12300 gives 45, lakhs
        ' 123 minus 100 gives 23, and crores is 1, so the words read one crore, twenty three lakh,
        ' forty five thousand, six hundred and seventy eight.
        GroupCount(0) = Convert.ToInt32(Math.Floor(intCounts Mod 1000))

        GroupCount(1) = Math.Floor(intCounts / 1000)
        GroupCount(2) = Math.Floor(intCounts / 100000)

        GroupCount(1) = Convert.ToInt32(Math.Floor(GroupCount(1) - (100 * GroupCount(2))))
        GroupCount(3) = Math.Floor(intCounts / 10000000)
        GroupCount(2) = Convert.ToInt32(Math.Floor(GroupCount(2) - (100 * GroupCount(3))))
        Dim j As Integer
        ' Finds the highest non-zero group so the next loop starts there. When every group is
        ' zero, i stays 0 and the loop appends nothing.
        For j = 3 To 0 Step -1
            If GroupCount(j) <> 0 Then
                i = j
                Exit For
            End If
        Next

        For j = i To 0 Step -1
            If GroupCount(j) <> 0 Then
                '-------------------------------------------------------------------------------------------

                intOnes = Convert.ToInt32(Math.Floor(GroupCount(j) Mod 10))
                Dim intTens As Int32
                ' The tens digit is the group divided by 10 with the hundreds removed, for example
                ' 234 gives 23 minus 20, which is 3.
                intTens = Math.Floor(GroupCount(j) / 10)
                intHundred = Math.Floor(GroupCount(j) / 100)

                intTens = intTens - (10 * intHundred)

                ' Only slot 0 and the crore slot can reach 100. The crore slot is at most 214
                ' because of the Int32 limit, so str1to9 always covers the hundreds digit.
                If intHundred > 0 Then
                    Words.Append(str1to9(intHundred) & "Hundred ")
                End If

                ' Inserts " and " only when a hundreds word precedes the tens or ones, so 234
                ' yields "Two Hundred ", " and ", "Thirty ", "Four ".
                If intOnes > 0 Or intTens > 0 Then
                    If intHundred > 0 Then
                        Words.Append(" and ")
                    End If
                    If intTens = 0 Then
                        Words.Append(str1to9(intOnes))
                    ElseIf intTens = 1 Then
                        ' Within the teens the ones digit selects the word directly, so 15 picks
                        ' index 5, "Fifteen ".
                        Words.Append(str10to19(intOnes))

                    Else
                        ' The tens array starts at Twenty, so the tens digit is offset by 2, and
                        ' 47 picks index 2, "Forty ", followed by "Seven ".
                        Words.Append(strGroup20to99(intTens - 2) & str1to9(intOnes))
                    End If
                End If
                ' Group j takes scale word j - 1, so thousands, lakhs and crores get their names
                ' and the last three digits get none.
                If j <> 0 Then Words.Append(strGroup3(j - 1))
            End If
        Next
        '~~~~~~~~~~~~~~~~~~ main logic ending-------------
        Dim FracWords As String = ""
        If decFrac > 0 Then
            ' The fraction is a whole number from 1 to 99 after rounding, so the recursive call
            ' has no fraction of its own. It returns its words followed by the currency name,
            ' which is removed below.
            FracWords = NumberToWords(decFrac)
        End If
        Dim result As String = ""
        ' The currency table is read on every call, including the recursive one, and only its
        ' first row is used.
        dt = New PharmacyStoreBLL().GetCurrency()
        If (FracWords.Trim.Length > 0) Then
            ' Removes the currency name from the fraction words so it is not repeated before the
            ' coin name.
            If FracWords.Contains(dt.Rows(0)("CURRANCY")) Then
                FracWords = FracWords.Replace(dt.Rows(0)("CURRANCY"), "")
            End If
            ' For 1234.56 this gives "One Thousand Two Hundred  and Thirty Four ", the currency
            ' name, " and Fifty Six ", the coin name and " Only". A zero whole part with paise
            ' starts with "Zero ".
            result = Words.ToString() & dt.Rows(0)("CURRANCY") & " and " & FracWords & dt.Rows(0)("COINNOTATION") & " Only"

        Else
            ' Without paise the result ends at the currency name, with no coin name and no "
            ' Only".
            result = Words.ToString() & dt.Rows(0)("CURRANCY")
        End If
        '---------------------------------------------------------------------------------------------
        Return result
    End Function
    ''' <summary>
    ''' Lists the purchase order marking lines grouped by outlet, under a supplier block and a print
    ''' timestamp.
    ''' </summary>
    Private Sub Purchaseseordermarkingprint(Optional ByVal sucode As String = "")
        Dim strcontent As String = ""
        Dim i As Integer = 0
        Try

            Me.spTitle.InnerText = ""
            Dim strhtml As String = Server.MapPath("~") + "\html\"
            Dim strfile As New FileInfo(strhtml + "purchaseordermarking.htm")
            Dim reader As StreamReader
            reader = strfile.OpenText()

            Dim html As String = reader.ReadToEnd()
            ' The whole template is HTML-decoded before any placeholder is replaced, so inserted
            ' markup is not decoded again.
            strcontent = Server.HtmlDecode(html)

            reader.Close()
            Dim obj As New HospitalBLL
            Dim store As String = ""
            Dim Supplier As String = ""

            Dim Items As New PharmacyStoreBLL
            Dim dtPo As New DataTable
            Dim sb As New StringBuilder
            Dim sc As New StringBuilder
            Dim dispensedate As String = ""
            Dim count As Integer = 0
            Dim outlet As String = ""
            Dim outletcode As String = ""
            Dim gen As New GenFunction
            gen.RunScript(Me, "$('.TitleDisplay').hide();", True)
            ' The rows are selected by the sucode and counter query-string values.
            dtPo = Items.LoadpurchaseforPrint(Request("sucode"), Request("counter"))
            If dtPo.Rows.Count > 0 Then
                ' Runs only when rows exist, before the supplier, date and detail placeholders are
                ' filled.
                HospitalInformationIncReport(strcontent, "")

                sb.AppendLine("<table style='width:100%;'>")
                If Not IsDBNull(dtPo.Rows(0)("SUC_NAME")) Then
                    sb.AppendLine("<tr>")
                    ' Spaces are placed around each ampersand and the text is proper-cased before
                    ' HTML encoding, so "A&B" is shown as "A & B".
                    sb.AppendLine("<td> Supplier Name:</td><td><b>" + HttpUtility.HtmlEncode(StrConv(dtPo.Rows(0)("SUC_NAME").ToString.Replace("&", " & "), VbStrConv.ProperCase)) + "</b></td></tr>")
                End If
                If Not IsDBNull(dtPo.Rows(0)("address1")) Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Address:</td><td><b>" + HttpUtility.HtmlEncode(StrConv(dtPo.Rows(0)("address1").ToString.Replace("&", " & "), VbStrConv.ProperCase)) + "</b></td></tr>")

                End If
                If Not IsDBNull(dtPo.Rows(0)("address2")) Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td></td><td><b>" + HttpUtility.HtmlEncode(StrConv(dtPo.Rows(0)("address2").ToString.Replace("&", " & "), VbStrConv.ProperCase)) + "</b></td></tr>")
                End If
                If Not IsDBNull(dtPo.Rows(0)("contact")) Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Contact:</td><td><b>" + HttpUtility.HtmlEncode(StrConv(dtPo.Rows(0)("contact"), VbStrConv.ProperCase)) + "</b></td></tr>")
                End If
                sb.AppendLine("</table>")
                strcontent = strcontent.Replace("[Supplier1]", sb.ToString)
                ' The print time uses the invariant culture with a 12-hour clock and AM/PM marker,
                ' for example 05/03/2024 02:07:09 PM.
                dispensedate = System.DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)
                strcontent = strcontent.Replace("[Date]", dispensedate)
                sc.AppendLine("<h1 style='text-align:center;'>Purchase Order Marking</h1>")
                sc.AppendLine("<div style='height:150px;overflow:auto;'>")
                sc.AppendLine("<table class='TableData' style='width:100%;border: 1px solid gray;overflow:scroll;'>")
                sc.AppendLine("<tr style='border-bottom: 1px solid gray;'>")
                sc.AppendLine("<th class='TableHead' align='left' style='font-weight:bold;font-size:14px; height:30px;'>Item Description</th>")
                sc.AppendLine("<th class='TableHead' align='left' style='width:15%;font-weight:bold;font-size:14px;height:30px; width:80px;'>Store Stock</th>")
                sc.AppendLine("<th class='TableHead' align='left' style='font-weight:bold;font-size:14px;height:30px;width:100px;' >Outlet Stock</th>")
                sc.AppendLine("<th class='TableHead' align='left' style='font-weight:bold;font-size:14px;height:30px;width:60px;' >Quantity</th>")
                sc.AppendLine("<th class='TableHead' align='left' style='font-weight:bold;font-size:14px;height:30px;width:60px;' >Free</th>")
                sc.AppendLine("<th class='TableHead' align='left' style='font-weight:bold;font-size:14px;height:30px;width:60px;'>Rate</th>")
                sc.AppendLine("</tr>")
                ' An outlet heading row is emitted whenever OU_CODE differs from the previous
                ' row's. The rows must therefore arrive sorted by outlet, or the same outlet
                ' heading repeats.
                For i = 0 To dtPo.Rows.Count - 1

                    outletcode = dtPo.Rows(i)("OU_CODE")
                    If outlet <> outletcode Then
                        sc.AppendLine("<tr>")
                        sc.AppendLine("<td colspan='6' class='TableData' style='font-size:12px;height:20px;'>Outlet:<Span style='font-size:14px; font-weight:bold;'>" + HttpUtility.HtmlEncode(StrConv(dtPo.Rows(i)("OUC_DESC").ToString, VbStrConv.ProperCase)) + "</span></td>")
                        sc.AppendLine("</tr>")
                        sc.AppendLine("<tr>")
                        sc.AppendLine("<td class='TableData' style='height:20px;'>" + HttpUtility.HtmlEncode(dtPo.Rows(i)("ITC_DESC").ToString.Replace("&", " & ")) + "</td>")
                        ' The "##.00" format always shows two decimals but no leading zero, so 0.5
                        ' prints as .50 and 0 as .00.
                        sc.AppendLine("<td class='TableData' style='height:20px;text-align:right'>" + Format(dtPo.Rows(i)("ORN_QOH"), "##.00") + "</td>")
                        sc.AppendLine("<td class='TableData' style='height:20px;text-align:right'>" + Format(dtPo.Rows(i)("orn_phqoh"), "##.00") + "</td>")
                        sc.AppendLine("<td class='TableData' style='height:20px;text-align:right'>" + Format(dtPo.Rows(i)("ORN_MANUAL"), "##.00") + "</td>")
                        sc.AppendLine("<td class='TableData' style='height:20px;text-align:right'>" + Format(dtPo.Rows(i)("ORN_Free"), "##.00") + "</td>")
                        sc.AppendLine("<td class='TableData' style='height:20px;text-align:right'>" + Format(dtPo.Rows(i)("PDN_RATE"), "##.00") + "</td>")
                    Else

                        sc.AppendLine("<tr>")
                        sc.AppendLine("<td class='TableData' style='height:20px;'>" + HttpUtility.HtmlEncode(dtPo.Rows(i)("ITC_DESC").ToString.Replace("&", " & ")) + "</td>")
                        sc.AppendLine("<td class='TableData' style='height:20px;text-align:right'>" + Format(dtPo.Rows(i)("ORN_QOH"), "##.00") + "</td>")
                        sc.AppendLine("<td class='TableData' style='height:20px;text-align:right'>" + Format(dtPo.Rows(i)("orn_phqoh"), "##.00") + "</td>")
                        sc.AppendLine("<td class='TableData' style='height:20px;text-align:right'>" + Format(dtPo.Rows(i)("ORN_MANUAL"), "##.00") + "</td>")
                        sc.AppendLine("<td class='TableData' style='height:20px;text-align:right'>" + Format(dtPo.Rows(i)("ORN_Free"), "##.00") + "</td>")
                        sc.AppendLine("<td class='TableData' style='height:20px;text-align:right'>" + Format(dtPo.Rows(i)("PDN_RATE"), "##.00") + "</td>")
                    End If
                    ' Remembers this row's outlet for the heading check on the next row.
                    outlet = outletcode
                Next
                sc.AppendLine(" </tr>  </table>")
                sc.AppendLine("</div>")

            End If
            Dim stringWriter As New StringWriter()
            Dim writer As New HtmlTextWriter(stringWriter)

            ' With no rows, sc is empty, so [Details] becomes blank while [Supplier1] and [Date]
            ' stay as literal text.
            strcontent = strcontent.Replace("[Details]", sc.ToString)

            PrintAreaDiv.InnerHtml = strcontent

        Catch ex As Exception
            Dim gen As New GenFunction
            ' Logs the method name, the message and the raw request URL. The page still renders,
            ' with PrintAreaDiv not updated.
            gen.AddToLogFile("Method : " + MethodBase.GetCurrentMethod().Name + " , " + "Exception: " & ex.Message & " " + "Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Lists damaged items with serial numbers, batch and expiry details, and quantity and amount
    ''' totals. A cancelled entry is marked in red beside the heading.
    ''' </summary>
    Private Sub DamageEntryprint(Optional ByVal counter As String = "", Optional ByVal slno As String = "", Optional ByVal No As String = "", Optional ByVal canceld As String = "")
        Dim strcontent As String = ""
        Dim i As Integer = 0
        Try

            Me.spTitle.InnerText = ""
            Dim strhtml As String = Server.MapPath("~") + "\html\"
            Dim strfile As New FileInfo(strhtml + "DamageEntry.htm")
            Dim reader As StreamReader
            reader = strfile.OpenText()

            Dim html As String = reader.ReadToEnd()
            strcontent = Server.HtmlDecode(html)

            reader.Close()
            Dim obj As New HospitalBLL
            Dim str As String = ""
            Dim Items As New PharmacyStoreBLL
            Dim Details As New DataTable
            Dim sb As New StringBuilder
            Dim sc As New StringBuilder
            Dim dispensedate As String = ""
            Dim cnt As Integer = 0
            Dim indentno As String = ""
            Dim itemcode As String = ""
            Dim canc As String = ""
            Dim gen As New GenFunction
            Dim totamt As Double = 0
            Dim totqty As Double = 0
            gen.RunScript(Me, "$('.TitleDisplay').hide();", True)
            ' The cancellation label is driven by the canceld query-string value, and only an
            ' exact "C" sets it.
            If Request("canceld") = "C" Then
                canc = "Cancelled"
            End If
            ' The rows are selected by the slno and counter query-string values.
            Details = Items.LoadDamageEntryforPrint(Request("slno"), Request("counter"))
            If Details.Rows.Count > 0 Then
                HospitalInformationIncReport(strcontent, "")

                If Not IsDBNull(Details.Rows(0)("STC_DESC")) Then
                    strcontent = strcontent.Replace("[store]", HttpUtility.HtmlEncode(StrConv(Details.Rows(0)("STC_DESC"), VbStrConv.ProperCase)))
                End If
                ' The displayed number comes from the No argument, and [slno] is left untouched
                ' when No is empty.
                If No <> "" Then
                    strcontent = strcontent.Replace("[slno]", HttpUtility.HtmlEncode(No))
                End If

                ' String.Replace is case-sensitive, so the lowercase [date] receives the entry
                ' date while [Date] receives the print time below.
                If Not IsDBNull(Details.Rows(0)("DMD_DATE")) Then
                    strcontent = strcontent.Replace("[date]", gen.GetDateString(Details.Rows(0)("DMD_DATE"), "dd/MM/yyyy"))
                End If
                sc.AppendLine("<h1 style='text-align:center;'>Damage Item<span style='color:red; font-size:12px;'>&nbsp;&nbsp;" + canc + "</span></h1>")
                sc.AppendLine("<hr style='width: 15%;margin-left: 42.5%;' /><br />")
                sc.AppendLine("<div style='height:250px;overflow:auto;'>")
                sc.AppendLine("<table class='TableData' style='width:100%;border: 1px solid gray;overflow:scroll;'>")
                sc.AppendLine("<tr style='border-bottom: 1px solid gray;'>")
                sc.AppendLine("<th class='TableHead' align='left' style='width:15px;font-weight:bold;'>SL#</th>")
                sc.AppendLine("<th class='TableHead' align='left' style='font-weight:bold;font-size:14px; height:30px; width:20px;'>Category</th>")
                sc.AppendLine("<th class='TableHead' align='left' style='width:15%;font-weight:bold;font-size:14px;height:30px; width:30px;'>Description</th>")
                sc.AppendLine("<th class='TableHead' align='left' style='font-weight:bold;font-size:14px;height:30px;width:30px;' >Batch No.</th>")
                sc.AppendLine("<th class='TableHead' align='left' style='font-weight:bold;font-size:14px;height:30px;width:30px;' >Exp.Date</th>")

                sc.AppendLine("<th class='TableHead' align='right' style='font-weight:bold;font-size:14px;height:30px;width:30px;' >Quantity</th>")
                sc.AppendLine("<th class='TableHead' align='right' style='font-weight:bold;font-size:14px;height:30px;width:30px;'>Purchase Rate</th>")
                sc.AppendLine("<th class='TableHead' align='right' style='font-weight:bold;font-size:14px;height:30px;width:30px;'>Amount</th>")
                sc.AppendLine("</tr>")


                For i = 0 To Details.Rows.Count - 1

                    ' Serial numbers start at 1 and follow the row order returned by
                    ' LoadDamageEntryforPrint.
                    cnt = cnt + 1
                    sc.AppendLine("<tr>")
                    sc.AppendLine("<td class='TableData'>" & cnt & "</td>")
                    sc.AppendLine("<td class='TableData' style='height:20px;'>" + HttpUtility.HtmlEncode(Details.Rows(i)("MCC_ALIAS").ToString.Replace("&", " & ")) + "</td>")
                    sc.AppendLine("<td class='TableData' style='height:20px;'>" + HttpUtility.HtmlEncode(Details.Rows(i)("itc_desc").ToString.Replace("&", " & ")) + "</td>")
                    sc.AppendLine("<td class='TableData' style='height:20px;'>" + HttpUtility.HtmlEncode(Details.Rows(i)("ITC_BATCHNO").ToString) + "</td>")
                    sc.AppendLine("<td class='TableData' style='height:20px;'>" + HttpUtility.HtmlEncode(Details.Rows(i)("ITD_EXPDATE").ToString) + "</td>")
                    sc.AppendLine("<td class='TableData' style='height:20px;text-align:right'>" + Format(Details.Rows(i)("DAN_QTY"), "##.00") + "</td>")
                    ' The purchase rate is written as stored, without the two-decimal format used
                    ' for the other numbers.
                    sc.AppendLine("<td class='TableData' style='height:20px;text-align:right'>" & Details.Rows(i)("ITN_PRATE") & "</td>")
                    sc.AppendLine("<td class='TableData' style='height:20px;text-align:right'>" + Format(Details.Rows(i)("DAN_AMOUNT"), "##.00") + "</td>")
                    ' The totals are summed as Double through Val on each row's values,
                    ' independently of the formatted cells above.
                    totamt = totamt + Val(Details.Rows(i)("DAN_AMOUNT"))
                    totqty = totqty + Val(Details.Rows(i)("DAN_QTY"))
                Next
                sc.AppendLine(" </tr>")
                ' Four empty cells plus the label fill the first five columns, so the quantity
                ' total lands under Quantity and the amount under Amount, with a blank cell under
                ' Purchase Rate.
                sc.AppendLine("<tr><td></td><td></td><td></td><td></td><td style='font-size:14px;font-weight:bold;text-align:right;'> Total:</td>")
                sc.AppendLine("<td class='TableData' style='height:20px;text-align:right;font-size:14px;font-weight:bold;'>" + Format(totqty, "##.00") + "</td><td></td>")
                sc.AppendLine("<td class='TableData' style='height:20px;text-align:right; font-size:14px; font-weight:bold;'>" + Format(totamt, "##.00") + "</td>")
                sc.AppendLine(" </tr>  </table>")

                sc.AppendLine("</div>")

            End If
            Dim stringWriter As New StringWriter()
            Dim writer As New HtmlTextWriter(stringWriter)
            ' User and print time are filled even when no rows are found. A missing UserCode
            ' session value becomes an empty string through Convert.ToString.
            strcontent = strcontent.Replace("[User]", HttpUtility.HtmlEncode(Convert.ToString(Session("UserCode"))))
            strcontent = strcontent.Replace("[Date]", System.DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))

            strcontent = strcontent.Replace("[Details]", sc.ToString)

            PrintAreaDiv.InnerHtml = strcontent

        Catch ex As Exception
            Dim gen As New GenFunction
            gen.AddToLogFile("Method : " + MethodBase.GetCurrentMethod().Name + " , " + "Exception: " & ex.Message & " " + "Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
End Class
