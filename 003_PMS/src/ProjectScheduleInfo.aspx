<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ProjectScheduleInfo.aspx.vb" Inherits="PMS.ProjectScheduleInfo" %>
<!DOCTYPE html>
<html>
<head>
    <title>Project Schedule</title>
</head>
<body>
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <table border="1" cellspacing="0" cellpadding="3">
            <tr>
                <th><asp:Label id="lblScheduleID" runat="server" /></th><td><input type="text" id="txtScheduleID" runat="server" /></td>
                <th><asp:Label id="lblRevision" runat="server" /></th><td><input type="text" id="txtRevision" runat="server" size="4" /></td>
                <th><asp:Label id="lblLCStatus" runat="server" /></th><td><select id="cboLCStatus" runat="server"></select></td>
            </tr>
            <tr><th><asp:Label id="lblScheduleName" runat="server" /></th><td colspan="5"><input type="text" id="txtScheduleName" runat="server" size="60" /></td></tr>
            <tr><th><asp:Label id="lblIssue" runat="server" /></th><td colspan="5"><textarea id="txtIssue" runat="server" rows="2" cols="60"></textarea></td></tr>
            <tr><th><asp:Label id="lblDirector" runat="server" /></th><td colspan="5"><textarea id="txtDirector" runat="server" rows="2" cols="60"></textarea></td></tr>
            <tr><th><asp:Label id="lblManager" runat="server" /></th><td colspan="5"><textarea id="txtManager" runat="server" rows="2" cols="60"></textarea></td></tr>
            <tr><th><asp:Label id="lblPMComment" runat="server" /></th><td colspan="5"><textarea id="txtPMComment" runat="server" rows="2" cols="60"></textarea></td></tr>
            <tr><th><asp:Label id="lblPLComment" runat="server" /></th><td colspan="5"><textarea id="txtPLComment" runat="server" rows="2" cols="60"></textarea></td></tr>
        </table>
    </form>
</body>
</html>
