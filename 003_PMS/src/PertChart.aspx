<%@ Page Language="vb" AutoEventWireup="false" Codebehind="PertChart.aspx.vb" Inherits="PMS.WebForm1" %>
<!DOCTYPE html>
<html>
<head>
    <title>Project PERT Report</title>
</head>
<body style="font-family:Arial;font-size:9pt">
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>
        <asp:Literal id="LiteralPert" runat="server" />
    </form>
</body>
</html>
