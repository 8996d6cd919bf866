<%@ Page Language="vb" AutoEventWireup="false" Codebehind="TaskAttrib.aspx.vb" Inherits="PMS.TaskAttrib" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<!DOCTYPE html>
<html>
<head>
    <title>Task Attribute</title>
    <style type="text/css">
        body { font-family: Arial; font-size: 9pt; }
        .headInfo, .headTab3, .headTab4, .headTab5 { background-color: #D5E0E6; font-weight: bold; }
        .off { background-color: #FFFFFF; }
        .on { background-color: #FFFFCC; }
        li.selected > a { font-weight: bold; }
    </style>
    <script type="text/javascript">
        // Highlights the row that was clicked.
        function fnClick2() {
            var row = window.event ? window.event.currentTarget : null;
            if (!row) return;
            var rows = row.parentNode.rows;
            for (var i = 0; i < rows.length; i++)
                for (var j = 0; j < rows[i].cells.length; j++)
                    if (rows[i].cells[j].className == 'on') rows[i].cells[j].className = 'off';
            for (var k = 0; k < row.cells.length; k++) row.cells[k].className = 'on';
        }
        // Opens the object of a double-clicked row: a user's card for an operator, the sheet of a preceding task.
        function fnLinkURL(oid, cid) {
            var row = window.event ? window.event.currentTarget : null;
            var table = row ? row.parentNode.parentNode.id : '';
            if (table == 'tblOperator') window.open('Users.aspx?UserObjectId=' + oid);
            else if (table == 'tblPrecedence') window.open('TaskAttrib.aspx?oid=' + oid + '&cid=' + cid);
        }
    </script>
</head>
<body>
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /> <asp:Label id="lblDate" runat="server" /></p>
        <h4><asp:Label id="lblMenuInfo" runat="server" /></h4>
        <p><asp:Label id="lblMsg" runat="server" /></p>
        <asp:Table id="tblMsg" runat="server" BorderWidth="1" CellSpacing="0" CellPadding="3" />
        <h4><asp:Label id="lblMenuWBS" runat="server" /></h4>
        <iewc:TreeView id="tvWBS" runat="server" />
        <h4><asp:Label id="lblMenuCharger" runat="server" /></h4>
        <asp:Table id="tblOperator" runat="server" BorderWidth="1" CellSpacing="0" CellPadding="3" />
        <h4><asp:Label id="lblMenuPrec" runat="server" /></h4>
        <asp:Table id="tblPrecedence" runat="server" BorderWidth="1" CellSpacing="0" CellPadding="3" />
        <h4><asp:Label id="lblDeliver" runat="server" /></h4>
        <asp:Table id="tblDeliver" runat="server" BorderWidth="1" CellSpacing="0" CellPadding="3" />
        <h4><asp:Label id="lblTaskInfomation" runat="server" /></h4>
        <p><asp:Label id="lblPLComment" runat="server" /><br />
            <asp:TextBox id="txtCommentPL" runat="server" TextMode="MultiLine" ReadOnly="true" Rows="3" Columns="80" /></p>
        <p><asp:Label id="lblIssues" runat="server" /><br />
            <asp:TextBox id="txtCommentIssue" runat="server" TextMode="MultiLine" ReadOnly="true" Rows="3" Columns="80" /></p>
    </form>
</body>
</html>
