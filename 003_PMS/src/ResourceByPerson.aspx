<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ResourceByPerson.aspx.vb" Inherits="PMS.ResourceByPerson" %>
<!DOCTYPE html>
<html>
<head>
    <title>Individual Resource Report</title>
    <style type="text/css">
        /* Every task is a table of its own: a fixed layout of the same width keeps the columns in line. */
        #Form1 table { table-layout: fixed; width: <%= ScreenWidth + 550 %>px; }
        #Form1 td[width='40%'] { width: 200px; overflow: hidden; }
        #Form1 td[width='60%'] { width: 300px; overflow: hidden; }
    </style>
</head>
<body style="font-family:Arial;font-size:9pt">
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>
        <p>
            <input type="text" id="txtStartDate" runat="server" size="10" />
            ~
            <input type="text" id="txtEndDate" runat="server" size="10" />
            <asp:ImageButton id="btnFind" runat="server" AlternateText="Find" />
            <asp:Label id="Label1" runat="server" Visible="false" />
        </p>
        <asp:Literal id="Literal2" runat="server" />
    </form>
</body>
</html>
