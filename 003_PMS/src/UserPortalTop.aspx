<%@ Page Language="vb" AutoEventWireup="false" Codebehind="UserPortalTop.aspx.vb" Inherits="PMS.UserPortalTop" %>
<!DOCTYPE html>
<html>
<head>
    <title>User Portal</title>
</head>
<body>
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /> <asp:Label id="lblDate" runat="server" /></p>
    </form>
</body>
</html>
