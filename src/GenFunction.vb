Imports System.Globalization
Imports System.IO
Imports System.Net.Mail

''' <summary>Helpers that the print page calls: session, log, client script, dates, print tables, mail and amounts in words.</summary>
Public Class GenFunction

    ''' <summary>Sends a request that has no signed-in session to the sign-in page, which returns to this page.</summary>
    Public Sub CheckSession()
        Dim ctx As HttpContext = HttpContext.Current
        If ctx.Session("UserCode") Is Nothing Then
            ctx.Response.Redirect(VirtualPathUtility.ToAbsolute("~/stubs/SignIn.aspx") & "?ReturnUrl=" & HttpUtility.UrlEncode(ctx.Request.RawUrl))
        End If
    End Sub

    ''' <summary>Appends a line, and the exception if any, to App_Data/StorePrint.log.</summary>
    Public Sub AddToLogFile(ByVal message As String, Optional ByVal ex As Exception = Nothing, Optional ByVal module1 As String = "", Optional ByVal module2 As String = "")
        Try
            Dim line As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message & If(ex Is Nothing, "", Environment.NewLine & ex.ToString())
            File.AppendAllText(Path.Combine(HttpRuntime.AppDomainAppPath, "App_Data", "StorePrint.log"), line & Environment.NewLine)
        Catch
        End Try
    End Sub

    ''' <summary>Registers a client script that runs when the page has loaded.</summary>
    Public Sub RunScript(ByVal page As Page, ByVal script As String, ByVal addScriptTags As Boolean)
        page.ClientScript.RegisterStartupScript(page.GetType(), Guid.NewGuid().ToString(), script, addScriptTags)
    End Sub

    Public Function GetDateString(ByVal value As Object, ByVal format As String) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return CDate(value).ToString(format, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Parses text in the given format into the date (a date is taken as it is); False when it is not such a date.</summary>
    Public Function ConvertToDate(ByVal value As Object, ByRef result As Date, ByVal format As String) As Boolean
        If TypeOf value Is Date Then result = CDate(value) : Return True
        Return Date.TryParseExact(value, format, CultureInfo.InvariantCulture, DateTimeStyles.None, result)
    End Function

    ''' <summary>Reads the print-table settings that the template holds.</summary>
    Public Function GetPrintTable(ByVal html As String) As PrintTableList
        Return PrintTableList.Parse(html)
    End Function

    ''' <summary>Mails the message with one attachment through the SMTP server of Web.config; False when it could not be sent.</summary>
    Public Function SendAttachedMail(ByVal toAddress As String, ByVal subject As String, ByVal body As String, ByVal cc As String, ByVal bcc As String,
                                     ByVal isBodyHtml As Boolean, ByVal attachment As Stream, ByVal fileName As String) As Boolean
        Try
            Using msg As New MailMessage()
                msg.To.Add(toAddress)
                If cc <> "" Then msg.CC.Add(cc)
                If bcc <> "" Then msg.Bcc.Add(bcc)
                msg.Subject = subject
                msg.Body = body
                msg.IsBodyHtml = isBodyHtml
                msg.Attachments.Add(New Attachment(attachment, fileName, "application/pdf"))
                Using client As New SmtpClient()
                    client.Send(msg)
                End Using
            End Using
            Return True
        Catch ex As Exception
            AddToLogFile("SendAttachedMail: " & ex.Message, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The amount, rounded to the given decimals, in words with Indian grouping:
    ''' 1250.5 gives "One Thousand Two Hundred Fifty Rupees and Fifty Paise Only".
    ''' </summary>
    Public Function NumberToWords(ByVal amount As Decimal, ByVal decimals As Integer, ByVal currency As String, ByVal coin As String) As String
        amount = Math.Round(amount, decimals, MidpointRounding.AwayFromZero)
        Dim whole As Long = CLng(Math.Floor(amount))
        Dim cents As Long = CLng(Math.Round((amount - whole) * 100))
        Dim words As String = If(whole = 0, "Zero", SpellWhole(whole)) & " " & currency
        If cents > 0 Then words &= " and " & SpellWhole(cents) & " " & coin
        Return Text.RegularExpressions.Regex.Replace(words, "\s+", " ").Trim() & " Only"
    End Function

    Private Shared ReadOnly Ones() As String = {"", "One", "Two", "Three", "Four", "Five", "Six", "Seven", "Eight", "Nine", "Ten", "Eleven", "Twelve",
        "Thirteen", "Fourteen", "Fifteen", "Sixteen", "Seventeen", "Eighteen", "Nineteen"}
    Private Shared ReadOnly Tens() As String = {"", "", "Twenty", "Thirty", "Forty", "Fifty", "Sixty", "Seventy", "Eighty", "Ninety"}

    Private Shared Function SpellWhole(ByVal n As Long) As String
        If n >= 10000000 Then Return SpellWhole(n \ 10000000) & " Crore " & SpellWhole(n Mod 10000000)
        If n >= 100000 Then Return SpellWhole(n \ 100000) & " Lakh " & SpellWhole(n Mod 100000)
        If n >= 1000 Then Return SpellWhole(n \ 1000) & " Thousand " & SpellWhole(n Mod 1000)
        If n >= 100 Then Return Ones(CInt(n \ 100)) & " Hundred " & SpellWhole(n Mod 100)
        If n >= 20 Then Return Tens(CInt(n \ 10)) & " " & Ones(CInt(n Mod 10))
        Return Ones(CInt(n))
    End Function
End Class
