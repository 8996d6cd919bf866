<%@ Page Language="vb" AutoEventWireup="false" Codebehind="UserPortalList.aspx.vb" Inherits="PMS.UserPortalList" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<!DOCTYPE html>
<html>
<head>
    <title>User Portal</title>
    <style type="text/css">
        li.selected > a { font-weight: bold; }
    </style>
    <script type="text/javascript">
        // A node's NodeData is the key of the tasks to show (ALLTASKS, S<project>) in the portal's info frame.
        function fnNodeClick(e) {
            var li = e.target;
            while (li && li.tagName != 'LI') li = li.parentNode;
            if (!li || !li.getAttribute('nodedata')) return true;
            var url = 'UserPortalInfo.aspx?uid=<%= Server.UrlEncode(Request.QueryString("uid")) %>&key=' + encodeURIComponent(li.getAttribute('nodedata'));
            if (parent.frUserPortalInfo) parent.frUserPortalInfo.location.href = url; else window.location.href = url;
            return false;
        }
    </script>
</head>
<body>
    <form id="Form1" method="post" runat="server">
        <iewc:TreeView id="tvNav" runat="server" onclick="return fnNodeClick(event);" />
    </form>
</body>
</html>
