<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ResourceBar.aspx.vb" Inherits="PMS.ResourceBar" %>
<!DOCTYPE html>
<html>
<head>
    <title>Project Resource Report</title>
    <style type="text/css">
        /* The user rows are as high as the rows of the chart image (RowHeight 20). */
        #Form1 td { height: 20px; padding: 0; white-space: nowrap; }
        #Form1 td div { height: 20px !important; line-height: 20px; overflow: hidden !important; }
        #Form1 td img { display: block; }
    </style>
</head>
<body style="font-family:Arial;font-size:9pt">
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>
        <%-- The literals hold table cells: the year row, the month row, then the first user's cells with the
             chart image (Images.aspx?Type=RSRC) and one row for each further user; the image's last row, the
             monthly sums, stands beside the Sum row. --%>
        <table cellspacing="0" cellpadding="0" border="1" style="font-size:8pt;font-family:Arial;border-collapse:collapse">
            <tr><asp:Literal id="LiteralHeader" runat="server" /></tr>
            <tr><asp:Literal id="LiteralHeader2" runat="server" /></tr>
            <tr><asp:Literal id="LiteralBar" runat="server" />
            <tr><td colspan="4">Sum</td></tr>
        </table>
        <asp:Image id="Image1" runat="server" Visible="false" />
        <asp:Table id="Table1" runat="server" Visible="false" />
    </form>
</body>
</html>
