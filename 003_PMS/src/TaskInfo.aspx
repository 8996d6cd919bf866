<%@ Page Language="vb" AutoEventWireup="false" Codebehind="TaskInfo.aspx.vb" Inherits="PMS.TaskInfo" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<!DOCTYPE html>
<html>
<head>
    <title>Task Location Infomation</title>
    <style type="text/css">
        li.selected > a { font-weight: bold; }
    </style>
</head>
<body style="font-family:Arial;font-size:9pt">
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>
        <iewc:TreeView id="tvWBS" runat="server" />
        <p><input type="button" value="Close" onclick="window.close()" /></p>
    </form>
</body>
</html>
