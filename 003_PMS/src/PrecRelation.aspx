<%@ Page Language="vb" AutoEventWireup="false" Codebehind="PrecRelation.aspx.vb" Inherits="PMS.PrecRelation" %>
<!DOCTYPE html>
<html>
<head>
    <title>Precedence Relation</title>
    <script type="text/javascript">
        // Hands the chosen relation (FS, FF, SS or SF) back to the window that opened this dialog.
        function fnOk() {
            var r = document.querySelector('input[name=rdoRelation]:checked').value;
            window.returnValue = r;
            if (window.opener && window.opener.fnSetRelation) window.opener.fnSetRelation(r);
            window.close();
        }
    </script>
</head>
<body style="font-family:Arial;font-size:9pt">
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>
        <p><input type="radio" name="rdoRelation" value="FS" checked="checked" /><asp:Label id="lblPrec1" runat="server" /></p>
        <p><input type="radio" name="rdoRelation" value="FF" /><asp:Label id="lblPrec2" runat="server" /></p>
        <p><input type="radio" name="rdoRelation" value="SS" /><asp:Label id="lblPrec3" runat="server" /></p>
        <p><input type="radio" name="rdoRelation" value="SF" /><asp:Label id="lblPrec4" runat="server" /></p>
        <p><input type="button" value="OK" onclick="fnOk()" /> <input type="button" value="Cancel" onclick="window.close()" /></p>
    </form>
</body>
</html>
