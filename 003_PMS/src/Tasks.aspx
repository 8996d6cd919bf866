<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Tasks.aspx.vb" Inherits="PMS.Tasks" %>
<!DOCTYPE html>
<html>
<head>
    <title>Task Information</title>
    <script type="text/javascript">
        function getRef(id) { return document.getElementById(id); }
    </script>
</head>
<body>
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>
        <p><asp:Label id="lblUser" runat="server" /></p>
        <table border="1" cellspacing="0" cellpadding="3">
            <tr>
                <th id="lblTblHead1"></th><th id="lblTblHead2"></th><th id="lblTblHead3"></th><th id="lblTblHead4"></th>
                <th id="lblTblHead5"></th><th id="lblTblHead6"></th><th id="lblTblHead7"></th><th id="lblTblHead8"></th>
                <th id="lblTblHead9"></th><th id="lblTblHead10"></th><th id="lblTblHead11"></th><th id="lblTblHead12"></th>
            </tr>
            <asp:Repeater id="rptTasks" runat="server">
                <ItemTemplate>
                    <tr>
                        <td><img src='<%# Eval("ICON") %>' alt="" /> <%# HttpUtility.HtmlEncode(Eval("SON_TASK_CODE")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("PAR_TASK_NAME")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("SON_TASK_NAME")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("PARTICIPANT_RATE")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("SON_PLAN_START")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("SON_PLAN_END")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("SON_TERM")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("SON_RESULT_START")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("SON_RESULT_END")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("SON_PROGRESS")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("SON_TASK_ID")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("SON_CLASS_ID")) %></td>
                    </tr>
                </ItemTemplate>
            </asp:Repeater>
        </table>
        <p><asp:Label id="lblTotal" runat="server" /></p>
    </form>
</body>
</html>
