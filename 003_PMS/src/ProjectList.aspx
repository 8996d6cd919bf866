<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ProjectList.aspx.vb" Inherits="PMS.ProjectList" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<!DOCTYPE html>
<html>
<head>
    <title>Project List</title>
    <script type="text/javascript">
        // A project node (NodeData P) opens its basic info, a schedule node (S) its schedule, in the detail frame.
        function fnNodeClick(e) {
            var li = e.target;
            while (li && li.tagName != 'LI') li = li.parentNode;
            if (!li || !li.getAttribute('nodeid')) return true;
            var page = li.getAttribute('nodedata') == 'S' ? 'ProjectSchedule.aspx' : 'ProjectBasicInfo.aspx';
            parent.frProjectDetail.location.href = page + '?coid=' + li.getAttribute('nodeid');
            return false;
        }
    </script>
</head>
<body>
    <form id="Form1" method="post" runat="server">
        <iewc:TreeView id="tvProject" runat="server" onclick="return fnNodeClick(event);" />
        <iewc:TreeView id="TreeView1" runat="server" />
    </form>
</body>
</html>
