<%@ Page Language="vb" AutoEventWireup="false" Codebehind="WorkCalendar.aspx.vb" Inherits="PMS.WorkCalendar" %>
<!DOCTYPE html>
<html>
<head>
    <title>Project Work Calendar</title>
    <script type="text/javascript">
        function confirm_delete() { return confirm("<%= sConfirmMsg %>"); }
    </script>
</head>
<body style="font-family:Arial;font-size:9pt">
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>
        <p>
            <asp:ImageButton id="btnSetDefault" runat="server" AlternateText="Default" />
            <asp:ImageButton id="btnSet5Days" runat="server" AlternateText="5 Days" />
            <asp:ImageButton id="btnInitCalendar" runat="server" AlternateText="Initialize" />
        </p>
        <asp:Calendar id="PWCalendar" runat="server" Width="100%" DayStyle-Height="60px" DayStyle-VerticalAlign="Top" />
        <script type="text/javascript">
            // The day's editor list posts the form when a value is picked (its AutoPostBack; Mono renders no
            // postback call for a list made while the calendar renders).
            if (document.getElementById('lstOffDay')) document.getElementById('lstOffDay').onchange = function () { document.forms[0].submit(); };
        </script>
    </form>
</body>
</html>
