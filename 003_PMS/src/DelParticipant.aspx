<%@ Page Language="vb" AutoEventWireup="false" Codebehind="DelParticipant.aspx.vb" Inherits="PMS.DelParticipant" %>
<!DOCTYPE html>
<html>
<head>
    <title>Delete Project Participants</title>
    <script type="text/javascript">
        // OK takes the participant off the opener's list (row idx of table tbl) and posts, which deletes
        // the participant's task assignments; Cancel leaves both as they are.
        function fnOk(tbl, idx) {
            if (window.opener && !window.opener.closed && window.opener.fnDelRow) window.opener.fnDelRow(tbl, idx);
            return true;
        }
        function fnCancel(tbl, idx) { window.close(); return false; }
    </script>
</head>
<body style="font-family:Arial;font-size:9pt">
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>
        <p><asp:Label id="lblUser" runat="server" /></p>
        <p><asp:Label id="lblWarnning1" runat="server" /></p>
        <table border="1" cellspacing="0" cellpadding="3">
            <tr>
                <th><asp:Label id="lblTblHead1" runat="server" /></th><th><asp:Label id="lblTblHead2" runat="server" /></th>
                <th><asp:Label id="lblTblHead3" runat="server" /></th><th><asp:Label id="lblTblHead4" runat="server" /></th>
                <th><asp:Label id="lblTblHead5" runat="server" /></th>
            </tr>
            <asp:Repeater id="rptTask" runat="server">
                <ItemTemplate>
                    <tr>
                        <td><img src='<%# Eval("ICON") %>' alt="" /> <%# Server.HtmlEncode(Eval("SON_TASK_CODE").ToString()) %></td>
                        <td><%# Server.HtmlEncode(Eval("SON_TASK_NAME").ToString()) %></td>
                        <td><%# Server.HtmlEncode(Eval("PARTICIPANT_RATE").ToString()) %></td>
                        <td><%# Eval("SON_TASK_ID") %></td>
                        <td><%# Eval("SON_CLASS_ID") %></td>
                    </tr>
                </ItemTemplate>
            </asp:Repeater>
        </table>
        <p><asp:Label id="lblTotal" runat="server" /></p>
        <p><asp:Label id="lblWarnning2" runat="server" /></p>
        <p>
            <asp:ImageButton id="btnOk" runat="server" AlternateText="OK" />
            <asp:ImageButton id="btnCancel" runat="server" AlternateText="Cancel" />
        </p>
    </form>
</body>
</html>
