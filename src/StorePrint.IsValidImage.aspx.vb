' Reports whether a byte array decodes as an image by loading it through System.Drawing, returning
' False and writing a log entry when decoding throws ArgumentException.
Imports System
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.UI
Imports System.Web
Imports System.Drawing
Imports System.Web.HttpContext


Partial Class Store_StorePrint
    Inherits System.Web.UI.Page

#Region "Functions/Methods"

    Public Shared Function IsValidImage(ByVal bytes As Byte()) As Boolean

        Dim gen As New GenFunction
        Try
            Using ms As New MemoryStream(bytes)
                ' The decoded image is disposed at once, because only whether FromStream throws
                ' matters here.
                Image.FromStream(ms).Dispose()
            End Using
        Catch ex As ArgumentException
            ' Only ArgumentException is caught, so other exceptions reach the caller.
            gen.AddToLogFile("Method Name : " & System.Reflection.MethodInfo.GetCurrentMethod().Name() & " , Exception Name: " + ex.Message() + " Exception Source : " + ex.Source(), Nothing, "", "")
            Return False
        End Try
        Return True
    End Function

#End Region


End Class
