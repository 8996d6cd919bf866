<%@ Page Language="vb" AutoEventWireup="false" Codebehind="DocTree.aspx.vb" Inherits="PMS.DocTree" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<!DOCTYPE html>
<html>
<head>
    <title>Documents</title>
    <script type="text/javascript">
        // A document node's NodeData is ID, revision, state and name, joined by the separator DocTree writes.
        function fnNodeClick(e) {
            var li = e.target;
            while (li && li.tagName != 'LI') li = li.parentNode;
            if (!li || !li.getAttribute('nodedata')) return false;
            var d = li.getAttribute('nodedata').split('\u00a4\u00fd');
            document.getElementById('docInfo').innerText = d[0] + ' / ' + d[1] + ' / ' + d[2] + ' / ' + d[3];
            return false;
        }
    </script>
</head>
<body>
    <form id="Form1" method="post" runat="server">
        <iewc:TreeView id="tvDocTree" runat="server" onclick="return fnNodeClick(event);" />
        <p id="docInfo"></p>
    </form>
</body>
</html>
