<%@ Page Language="vb" AutoEventWireup="false" Codebehind="TopCockpit.aspx.vb" Inherits="PMS.TopCockpit" %>
<!DOCTYPE html>
<html>
<head>
    <title>Cockpit</title>
</head>
<body>
    <form id="Form1" method="post" runat="server">
        <h3>Cockpit <%= intYear %></h3>
        <asp:Label id="lblRole" runat="server" Text="Role" /> <asp:DropDownList id="cboRole" runat="server" />
        <asp:DropDownList id="cboAndOr" runat="server"><asp:ListItem>And</asp:ListItem><asp:ListItem>Or</asp:ListItem></asp:DropDownList>
        <asp:Label id="lblGroup" runat="server" Text="Division" /> <asp:DropDownList id="cboDivision" runat="server" />
        <!-- The year's cockpit chart, fed from the (URL-encoded) data address. -->
        <div id="divCockpit" data-year="<%= intYear %>" data-url="<%= strDataURL %>"></div>
    </form>
</body>
</html>
