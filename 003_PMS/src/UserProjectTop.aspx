<%@ Page Language="vb" AutoEventWireup="false" Codebehind="UserProjectTop.aspx.vb" Inherits="PMS.UserProjectTop" %>
<!DOCTYPE html>
<html>
<head>
    <title>User Project</title>
</head>
<body>
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>
        <p><asp:Label id="lblProject" runat="server" /></p>
    </form>
</body>
</html>
