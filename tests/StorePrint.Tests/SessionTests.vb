''' <summary>
''' Checks that a print request sent without signing in lands on the sign-in page and renders no
''' print area.
''' </summary>
Public Class SessionTests
    <Fact>
    Public Sub RequestWithoutSessionReachesSignInAndPrintsNothing()
        Dim client As New PrintClient(signIn:=False)
        Dim html As String = client.GetHtml("Page=ReturnStatement&Crcslno=1")
        Assert.Contains("Stand-in sign-in", html)
        Assert.DoesNotContain("PrintAreaDiv", html)
    End Sub
End Class
