<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Approve.aspx.vb" Inherits="PMS.Approve" %>
<!DOCTYPE html>
<html>
<head>
    <title>Sending E-Mail</title>
</head>
<body>
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="Label1" runat="server" /></h3>
        <table border="0" cellspacing="0" cellpadding="3">
            <tr><th><asp:Label id="Label2" runat="server" /></th><td><input type="text" id="Text1" runat="server" size="80" /></td></tr>
            <tr><th><asp:Label id="Label3" runat="server" /></th><td><input type="text" id="Text2" runat="server" size="80" /></td></tr>
            <tr><th><asp:Label id="Label4" runat="server" /></th><td><select id="Select1" runat="server"><option value="1">Normal</option><option value="2">High</option><option value="0">Low</option></select></td></tr>
            <tr><th></th><td><textarea id="TEXTAREA1" runat="server" rows="14" cols="80"></textarea></td></tr>
        </table>
        <asp:ImageButton id="ImageButton1" runat="server" ImageUrl="images/btn_send.gif" AlternateText="Send" />
        <asp:ImageButton id="btnCancel" runat="server" ImageUrl="images/btn_cancel.gif" AlternateText="Cancel" OnClientClick="window.close(); return false;" />
    </form>
</body>
</html>
