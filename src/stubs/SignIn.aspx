<%-- STAND-IN for the hospital system's sign-in: it fills the session from what it is given, checks no password. --%>
<%@ Page Language="C#" AutoEventWireup="false" Inherits="Stubs_SignIn" %>
<!DOCTYPE html>
<html>
<head><title>Sign in (stand-in)</title></head>
<body>
    <form method="get" action="SignIn.aspx">
        <p>Stand-in sign-in: no password is checked.</p>
        <input type="hidden" name="ReturnUrl" value="<%= HttpUtility.HtmlAttributeEncode(Request["ReturnUrl"]) %>" />
        User code <input name="UserCode" /> User name <input name="UserName" /><br />
        Hospital code <input name="HoCode" /> Store counter <input name="StoreCounter" /> Counter name <input name="CounterName" /><br />
        Hospital name <input name="HospitalName" /> <input type="submit" value="Sign in" />
    </form>
</body>
</html>
