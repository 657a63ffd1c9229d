''' <summary>
''' STAND-IN for the sign-in of the rest of the hospital system, which fills the session that the print
''' page reads. It takes the session values from the request, checks no password, and returns to
''' ReturnUrl. Without a UserCode it shows its form.
''' </summary>
Partial Public Class Stubs_SignIn
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If String.IsNullOrEmpty(Request("UserCode")) Then Return
        For Each key As String In {"UserCode", "UserName", "HoCode", "StoreCounter", "CounterName", "HospitalName"}
            Session(key) = Request(key)
        Next
        Dim returnUrl As String = Request("ReturnUrl")
        Response.Redirect(If(String.IsNullOrEmpty(returnUrl), "~/Store/StorePrint.aspx", returnUrl))
    End Sub
End Class
