<%@ Page Language="vb" AutoEventWireup="false" Codebehind="GanttBar2.aspx.vb" Inherits="PMS.GanttBar2" %>
<!DOCTYPE html>
<html>
<head>
    <title>Project Schedule Report</title>
    <style type="text/css">
        body { font-family: Arial; font-size: 9pt; }
        .trigger { cursor: pointer; }
        .branch { display: block; }
        /* Every row is a table of its own: a fixed layout of the same width keeps the columns in line. */
        #Form1 table { table-layout: fixed; width: <%= ScreenWidth + 640 %>px; }
        #Form1 td[width='100%'] { width: 300px; overflow: hidden; }
    </style>
    <script type="text/javascript">
        // Shows or hides the rows below a WBS item (the span that DrawBarGraph names B<wbs code>).
        function showBranch(id) {
            var b = document.getElementById(id);
            if (b) b.style.display = (b.style.display == 'none') ? 'block' : 'none';
        }
        // Marks a folded WBS item by dimming its folder icon.
        function swapFolder(id) {
            var f = document.getElementById(id);
            if (f) f.style.opacity = (f.style.opacity == '0.4') ? '1' : '0.4';
        }
    </script>
</head>
<body>
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>
        <p>
            <asp:ImageButton id="ibBack" runat="server" AlternateText="&lt;&lt;" />
            <input type="text" id="txtStartDate" runat="server" size="10" onchange="this.form.submit()" />
            ~
            <input type="text" id="txtEndDate" runat="server" size="10" onchange="this.form.submit()" />
            <asp:ImageButton id="ibForward" runat="server" AlternateText="&gt;&gt;" />
            <asp:ImageButton id="btAll" runat="server" AlternateText="All" />
            <asp:ImageButton id="btMonth" runat="server" AlternateText="Month" />
            <asp:ImageButton id="btWeek" runat="server" AlternateText="Week" />
            <asp:ImageButton id="ImageButton1" runat="server" Visible="false" />
            <asp:Label id="LabelWBS" runat="server" Visible="false" /><asp:Label id="LabelCharger" runat="server" Visible="false" />
            <asp:Label id="LabelSPlan" runat="server" Visible="false" /><asp:Label id="LabelEPlan" runat="server" Visible="false" />
            <asp:Label id="LabelSResult" runat="server" Visible="false" /><asp:Label id="LabelEResult" runat="server" Visible="false" />
        </p>
        <table cellspacing="0" cellpadding="0" border="1" style="font-size:8pt;font-family:Arial;border-collapse:collapse">
            <asp:Literal id="LiteralHeader" runat="server" />
        </table>
        <asp:Literal id="LiteralBar" runat="server" />
    </form>
</body>
</html>
