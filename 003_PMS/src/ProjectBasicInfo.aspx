<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ProjectBasicInfo.aspx.vb" Inherits="PMS.ProjectBasicInfo" %>
<!DOCTYPE html>
<html>
<head>
    <title>Project Basic Info</title>
</head>
<body>
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <table border="1" cellspacing="0" cellpadding="3">
            <tr><th><asp:Label id="lblProjectID" runat="server" /></th><td><input type="text" id="txtProjectID" runat="server" /></td></tr>
            <tr><th><asp:Label id="lblProjectNo" runat="server" /></th><td><input type="text" id="txtProjectNo" runat="server" /></td></tr>
            <tr><th><asp:Label id="lblProjectName" runat="server" /></th><td><input type="text" id="txtProjectName" runat="server" size="40" /></td></tr>
            <tr><th><asp:Label id="lblStartDate" runat="server" /></th><td><input type="text" id="txtStartDate" runat="server" /></td></tr>
            <tr><th><asp:Label id="lblEndDate" runat="server" /></th><td><input type="text" id="txtEndDate" runat="server" /></td></tr>
            <tr><th><asp:Label id="lblProductionDate" runat="server" Text="Production Date" /></th><td><input type="text" id="txtProductionDate" runat="server" /></td></tr>
            <tr><th><asp:Label id="lblRemark" runat="server" /></th><td><textarea id="txtRemark" runat="server" rows="4" cols="40"></textarea></td></tr>
        </table>
    </form>
</body>
</html>
