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
    </form>
</body>
</html>
