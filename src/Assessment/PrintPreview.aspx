<%@ Page AutoEventWireup="false" Inherits="Assessment_PrintPreview" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Print Preview</title>
    <script src="/javascript/jquery/jquery.min.js"></script>
    <script>
        function ShowError(title, message) {
            $('#divError').text(title + ': ' + message).show();
        }
    </script>
</head>
<body>
    <form id="frmPrintPreview" runat="server">
        <asp:ScriptManager runat="server" />
        <input type="button" id="imgbtnclose" value="Close" onclick="window.close();" />
        <h2><span id="spTitle" runat="server"></span></h2>
        <div id="divError" style="display:none;color:red;"></div>
        <div id="PrintAreaDiv" runat="server"></div>
        <asp:GridView ID="grdList" runat="server" />
    </form>
</body>
</html>
