<%@ Page Language="vb" AutoEventWireup="false" Codebehind="TaskInfoCall.aspx.vb" Inherits="PMS.TaskInfoCall" %>
<!DOCTYPE html>
<html>
<head>
    <title>Task Location</title>
    <script type="text/javascript">
        // Browsers without modal dialogs open the dialog page in a new window instead.
        if (!window.showModalDialog) window.showModalDialog = function (url, args, features) { return window.open(url, '_blank'); };
    </script>
</head>
<body>
    <form id="Form1" method="post" runat="server">
    </form>
</body>
</html>
