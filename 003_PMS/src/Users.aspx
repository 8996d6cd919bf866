<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Users.aspx.vb" Inherits="PMS.Users" %>
<!DOCTYPE html>
<html>
<head>
    <title>User Information</title>
</head>
<body>
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>
        <table border="1" cellspacing="0" cellpadding="3">
            <tr><th><asp:Label id="lblLogonID" runat="server" /></th><td><asp:Label id="lblLoginValue" runat="server" /></td></tr>
            <tr><th><asp:Label id="lblName" runat="server" /></th><td><asp:Label id="lblNameValue" runat="server" /></td></tr>
            <tr><th><asp:Label id="lblTitle" runat="server" /></th><td><asp:Label id="lblTitleValue" runat="server" /></td></tr>
            <tr><th><asp:Label id="lblDivision" runat="server" /></th><td><asp:Label id="lblDivisionValue" runat="server" /></td></tr>
            <tr><th><asp:Label id="lblSkillGroup" runat="server" /></th><td><asp:Label id="lblLevel1Skill" runat="server" /></td></tr>
            <tr><th><asp:Label id="lblSkill" runat="server" /></th><td><asp:Label id="lblLevel2Skill" runat="server" /></td></tr>
            <tr><th><asp:Label id="lblSubSkillGroup" runat="server" /></th><td><asp:Label id="lblSubLevel1Skill" runat="server" /><asp:Label id="lblSubSkillGroupValue" runat="server" /></td></tr>
            <tr><th><asp:Label id="lblSubSkill" runat="server" /></th><td><asp:Label id="lblSubLevel2Skill" runat="server" /></td></tr>
            <tr><th><asp:Label id="lblAdditionalSkill" runat="server" /></th><td><asp:Label id="lblLevel3Skill" runat="server" /></td></tr>
        </table>
    </form>
</body>
</html>
