Imports System.Net
Imports System.Net.Http
Imports UglyToad.PdfPig

''' <summary>A user of the print page: signs in through the stand-in, then requests jobs.</summary>
Public Class PrintClient
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("STOREPRINT_URL"), "http://127.0.0.1:8080/")
    Private ReadOnly _http As HttpClient

    Public Sub New(Optional storeCounter As String = "ST1", Optional signIn As Boolean = True, Optional url As String = Nothing)
        _http = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {
            .BaseAddress = New Uri(If(url, BaseUrl)), .Timeout = TimeSpan.FromMinutes(3)}
        If signIn Then
            Dim r = _http.GetAsync("stubs/SignIn.aspx?UserCode=U1&UserName=Tester&HoCode=H1&StoreCounter=" & storeCounter &
                                   "&CounterName=Main%20Store&HospitalName=Test%20General%20Hospital").Result
            r.EnsureSuccessStatusCode()
        End If
    End Sub

    ''' <summary>GETs Store/StorePrint.aspx with the query given (without the "?").</summary>
    Public Function GetJob(query As String) As HttpResponseMessage
        Return _http.GetAsync("Store/StorePrint.aspx?" & query).Result
    End Function

    Public Function GetHtml(query As String) As String
        Dim r = GetJob(query)
        r.EnsureSuccessStatusCode()
        Return r.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>The text of the PDF that the job returns; fails when the response is not a PDF.</summary>
    Public Function GetPdfText(query As String) As String
        Dim r = GetJob(query)
        r.EnsureSuccessStatusCode()
        Assert.Equal("application/pdf", r.Content.Headers.ContentType?.MediaType)
        Return PdfText(r.Content.ReadAsByteArrayAsync().Result)
    End Function

    Public Shared Function PdfText(bytes As Byte()) As String
        Using doc = PdfDocument.Open(bytes)
            Return String.Join(" ", doc.GetPages().Select(Function(p) String.Join(" ", p.GetWords().Select(Function(w) w.Text))))
        End Using
    End Function
End Class
