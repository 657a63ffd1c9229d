<%@ Page Language="C#" AutoEventWireup="false" Inherits="Store_StorePrint" %>
<!DOCTYPE html>
<html>
<head>
    <title>Store Print</title>
    <script type="text/javascript">
        function ShowError(title, message) {
            document.getElementById('divError').innerHTML = title + ': ' + message;
        }
    </script>
</head>
<body>
    <form id="frmPrintPreview" runat="server">
        <div>
            <span id="spTitle" runat="server"></span>
            <img id="imgbtnclose" runat="server" src="" alt="Close" />
        </div>
        <div id="divError"></div>
        <input type="hidden" id="hidCIN" runat="server" />
        <div id="PrintAreaDiv" runat="server"></div>
    </form>
</body>
</html>
