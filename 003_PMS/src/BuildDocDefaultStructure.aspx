<%@ Page Language="vb" AutoEventWireup="false" Codebehind="BuildDocDefaultStructure.aspx.vb" Inherits="PMS.BuildDocDefaultStructure" %>
<!DOCTYPE html>
<html>
<head>
    <title>Documents Copy</title>
    <script type="text/javascript">
        // Start asks first; Cancel closes the window without posting.
        function fnStart() { return confirm("<%= sAlertMsg3 %>"); }
        function fnCancel() { window.close(); return false; }
        // Shows the opener the copied structure.
        function refresh() { if (window.opener && !window.opener.closed) window.opener.location.reload(); }
    </script>
</head>
<body style="font-family:Arial;font-size:9pt">
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>
        <fieldset>
            <legend><asp:Label id="lblSourceProject" runat="server" /></legend>
            <p><asp:Label id="lblProjectGroup" runat="server" /> <asp:DropDownList id="cboSourceGroup" runat="server" AutoPostBack="True" /></p>
            <p><asp:Label id="lblProject" runat="server" /> <asp:DropDownList id="cboSourceProject" runat="server" /></p>
        </fieldset>
        <fieldset>
            <legend><asp:Label id="lblTargetProject" runat="server" /></legend>
            <p><asp:Label id="lblProjectID" runat="server" /> : <asp:Label id="lblDestProjectID" runat="server" /></p>
            <p><asp:Label id="lblProjectName" runat="server" /> : <asp:Label id="lblDestProjectName" runat="server" /></p>
        </fieldset>
        <p>
            <asp:ImageButton id="btnStart" runat="server" AlternateText="Start" />
            <asp:ImageButton id="btnCancel" runat="server" AlternateText="Cancel" />
        </p>
    </form>
</body>
</html>
