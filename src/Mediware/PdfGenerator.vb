Imports System.IO
Imports System.Text.RegularExpressions
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf
Imports TheArtOfDev.HtmlRenderer.PdfSharp

Namespace Cylaza.Mediware.PdfGenerator
    ''' <summary>Turns the filled HTML of a print into a PDF (HtmlRenderer.PdfSharp) and sends it.</summary>
    Public Class PDFGenerator
        Public Property SourceHtmlString As String = ""
        Public Property ErrorString As String = ""
        Public Property DebugMode As Boolean

        ''' <summary>HtmlRenderer keeps shared caches that are not thread-safe: one PDF is laid out at a time.</summary>
        Private Shared ReadOnly RenderLock As New Object()
        ''' <summary>The page margin, in points, of an A4 page.</summary>
        Private Const Margin As Integer = 20

        Shared Sub New()
            If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New DejaVuFontResolver()
        End Sub

        ''' <summary>The PDF of SourceHtmlString; Nothing, with ErrorString set, when it cannot be made.</summary>
        Public Function GeneratePdfDocumentAsByte(ByVal landscapeA4 As Boolean) As Byte()
            Try
                ' HtmlRenderer lays out table rows and cells that are display:none: leave them out, as a browser does.
                Dim html As String = Regex.Replace(SourceHtmlString, "<(t[dhr])\b[^>]*display\s*:\s*none[^>]*>.*?</\1>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
                SyncLock RenderLock
                    ' As a browser's print does, HTML wider than the page is laid out at its own width, then shrunk onto A4.
                    Dim a4 As XSize = PdfSharp.PageSizeConverter.ToSize(PdfSharp.PageSize.A4)
                    Dim scale As Double = Math.Min(1, (a4.Width - 2 * Margin) / FittingWidth(html, a4.Width - 2 * Margin))
                    Dim config As New PdfGenerateConfig With {.PageSize = PdfSharp.PageSize.Undefined, .ManualPageSize = New XSize(a4.Width / scale, a4.Height / scale)}
                    config.SetMargins(CInt(Margin / scale))
                    Using doc = TheArtOfDev.HtmlRenderer.PdfSharp.PdfGenerator.GeneratePdf(html, config), ms As New MemoryStream()
                        doc.Save(ms, False)
                        If scale = 1 Then Return ms.ToArray()
                        Using form = XPdfForm.FromStream(ms), a4Doc As New PdfDocument(), a4Ms As New MemoryStream()
                            For i As Integer = 1 To form.PageCount
                                form.PageNumber = i
                                Dim page As PdfPage = a4Doc.AddPage()
                                page.Size = PdfSharp.PageSize.A4
                                Using g = XGraphics.FromPdfPage(page)
                                    g.DrawImage(form, 0, 0, page.Width.Point, page.Height.Point)
                                End Using
                            Next
                            a4Doc.Save(a4Ms, False)
                            Return a4Ms.ToArray()
                        End Using
                    End Using
                End SyncLock
            Catch ex As Exception
                ErrorString = ex.ToString()
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The width, from the given one up, at which the HTML fits. HtmlRenderer's tables widen with the width given them,
        ''' and clip cells when laid out at their least width: HTML wider than the given width gets 10% more.
        ''' </summary>
        Private Shared Function FittingWidth(ByVal html As String, ByVal width As Double) As Double
            Dim given As Double = width
            Using container As New HtmlContainer()
                container.SetHtml(html, Nothing)
                Do
                    container.MaxSize = New XSize(width, 0)
                    container.PerformLayout(XGraphics.CreateMeasureContext(New XSize(width, width), XGraphicsUnit.Point, XPageDirection.Downwards))
                    If container.ActualSize.Width <= width + 1 Then Return If(width > given, width * 1.1, width)
                    width = container.ActualSize.Width
                Loop
            End Using
        End Function

        ''' <summary>Makes the PDF the whole response, shown in place; returns "" so that the caller's Response.Write adds nothing.</summary>
        Public Function GeneratePdfDocument(ByVal a4 As Boolean) As String
            SendPdf(GeneratePdfDocumentAsByte(a4), Nothing)
            Return ""
        End Function

        ''' <summary>Makes the PDF the whole response, as a download under the given file name.</summary>
        Public Sub GenerateAndDownloadPdf(ByVal fileName As String, ByVal landscape As Boolean, ByVal openInline As Boolean)
            SendPdf(GeneratePdfDocumentAsByte(True), fileName)
        End Sub

        Private Sub SendPdf(ByVal bytes As Byte(), ByVal downloadName As String)
            If bytes Is Nothing Then Return
            Dim ctx As HttpContext = HttpContext.Current
            ctx.Response.Clear()
            ctx.Response.ContentType = "application/pdf"
            If downloadName IsNot Nothing Then ctx.Response.AddHeader("content-disposition", "attachment;filename=" & downloadName)
            ctx.Response.BinaryWrite(bytes)
            ctx.Response.Flush()
            ctx.Response.SuppressContent = True
            ctx.ApplicationInstance.CompleteRequest()
        End Sub
    End Class

    ''' <summary>Gives PDFsharp the TTF files of Debian's DejaVu fonts for every font family the HTML names.</summary>
    Friend Class DejaVuFontResolver
        Implements IFontResolver

        Private Const Folder As String = "/usr/share/fonts/truetype/dejavu/"

        Public Function ResolveTypeface(ByVal familyName As String, ByVal isBold As Boolean, ByVal isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Dim face As String = If(familyName.ToLower().Contains("mono") OrElse familyName.ToLower().Contains("courier"), "DejaVuSansMono", "DejaVuSans")
            Return New FontResolverInfo(face & If(isBold, "-Bold", ""))
        End Function

        Public Function GetFont(ByVal faceName As String) As Byte() Implements IFontResolver.GetFont
            Return File.ReadAllBytes(Folder & faceName & ".ttf")
        End Function
    End Class
End Namespace
