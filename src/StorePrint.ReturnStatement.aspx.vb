' Produces a return statement as a PDF for one serial number and streams it to the browser. It
' loads an HTML template from disk, passes the same strHTML to the hospital-information,
' return-details and licence/TIN helpers in turn, then converts the result with PDFGenerator.
' Failures are logged and reported to the user through client script.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.IO
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Datamate.Mediware.PdfGenerator.PdfGeneratorProperties
Imports Datamate.Mediware.PdfGenerator

Partial Class Store_StorePrint
    Inherits System.Web.UI.Page

#Region "Return Statement"
    Public Sub ReturnStatementDetails(ByVal crcSlno As String)
        Try
            Dim strHTML As String = ""
            Dim strPdfNm As String = ""
            Dim strPath As String
            ' The template must exist under PharmacyStore/html in the application root, otherwise
            ' OpenText throws and the catch block runs.
            strPath = Server.MapPath("~") & "/PharmacyStore/html/"
            Dim file As New FileInfo(strPath & "ReturnStatement.htm")
            Dim sr As StreamReader = file.OpenText()
            ' The template text is HTML-decoded before the helpers fill it.
            strHTML = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()

            Dim blnData As Boolean
            blnData = HospitalInformationIncReport(strHTML, "P")

            GetReturnStatementDetails(strHTML, crcSlno)
            GetLicNumAndTinNum(strHTML)

            Dim objPDFGen As PDFGenerator
            objPDFGen = New PDFGenerator
            objPDFGen.SourceHtmlString = strHTML
            ' The timestamp goes down to seconds, so two prints in the same second get the same
            ' file name.
            strPdfNm = "RES_" + DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") + ".pdf"

            Response.ContentType = "application/pdf"
            ' An inline disposition lets the browser display the PDF rather than download it.
            Response.AddHeader("content-disposition", "inline;filename=" & strPdfNm)
            Response.Write(objPDFGen.GeneratePdfDocument(True))
            ' A non-empty ErrorString means generation failed, so the error and the full HTML are
            ' both logged for diagnosis.
            If objPDFGen.ErrorString <> "" Then
                objGenFun.AddToLogFile("ReturnStatement ; Method Name : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & ", Exception Name: " & objPDFGen.ErrorString)
                objGenFun.AddToLogFile("ReturnStatement ; Method Name : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & ", Html Content: " & strHTML)
            End If
            objPDFGen.DebugMode = False

        Catch ex As Exception
            ' Any exception is logged with the request URL, and the user then sees a "Print
            ' Failed" message.
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

#End Region

End Class
