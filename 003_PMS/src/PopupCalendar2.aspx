<%@ Page Language="vb" AutoEventWireup="false" Codebehind="PopupCalendar2.aspx.vb" Inherits="PMS.PopupCalendar2" %>
<!DOCTYPE html>
<html>
<head>
    <title>Calendar</title>
    <script type="text/javascript">
        // Hands the chosen date to the opener's field named by ?target=<id> and as the dialog's returnValue,
        // then closes.
        function fnSetDate(d) {
            var target = new URLSearchParams(window.location.search).get('target'), w = window.opener;
            if (target && w && !w.closed && w.document.getElementById(target)) w.document.getElementById(target).value = d;
            window.returnValue = d;
            window.close();
        }
    </script>
</head>
<body style="font-family:Arial;font-size:9pt">
    <form id="Form1" method="post" runat="server">
        <asp:Calendar id="Calendar1" runat="server" />
    </form>
</body>
</html>
