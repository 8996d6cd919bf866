<%@ Page Language="vb" AutoEventWireup="false" Codebehind="TaskLinkSubProject.aspx.vb" Inherits="PMS.TaskLinkSubProject" %>
<!DOCTYPE html>
<html>
<head>
    <title>SubProject Link</title>
    <script type="text/javascript">
        function getRef(id) { return document.getElementById(id); }
        // Hands the one checked schedule to the sub-project page that opened this dialog (its fnAddOutputs).
        function fnOk() {
            var list = [], boxes = document.getElementsByName('chkDoc');
            for (var i = 0; i < boxes.length; i++) {
                if (!boxes[i].checked) continue;
                var c = boxes[i].parentNode.parentNode.cells;
                list.push({ oid: boxes[i].getAttribute('data-oid'), cid: boxes[i].getAttribute('data-cid'), docNo: c[1].innerText,
                            duration: c[2].innerText, cost: c[3].innerText, progress: c[4].innerText, description: c[5].innerText });
            }
            if (list.length == 0) { alert('<%= sAlertMsg %>'); return; }
            if (list.length > 1) { alert('<%= sAlertMsg2 %>'); return; }
            if (window.opener && window.opener.fnAddOutputs) window.opener.fnAddOutputs(list);
            window.close();
        }
    </script>
</head>
<body style="font-family:Arial;font-size:9pt">
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>
        <table>
            <tr><td><asp:Label id="lblDocNo" runat="server" /></td><td><asp:TextBox id="txtDocNo" runat="server" /></td>
                <td><asp:Label id="lblCost" runat="server" /></td><td><asp:TextBox id="txtCost" runat="server" /></td></tr>
            <tr><td><asp:Label id="lblProgress" runat="server" /></td><td><asp:TextBox id="txtProgress" runat="server" /></td>
                <td><asp:Label id="lblDescription" runat="server" /></td><td><asp:TextBox id="txtDescription" runat="server" /></td></tr>
        </table>
        <asp:Label id="lblRevision" runat="server" Visible="false" /><asp:TextBox id="txtRevision" runat="server" Visible="false" />
        <asp:TextBox id="cboProgress" runat="server" Visible="false" />
        <p><asp:ImageButton id="btnFind" runat="server" AlternateText="Find" /></p>
        <p><asp:Label id="lblSearchResult" runat="server" /></p>
        <table border="1" cellspacing="0" cellpadding="3">
            <tr><th></th><th id="lblTblHead1"></th><th id="lblTblHead5"></th><th id="lblTblHead2"></th><th id="lblTblHead3"></th><th id="lblTblHead4"></th></tr>
            <asp:Repeater id="rptOutput" runat="server">
                <ItemTemplate>
                    <tr>
                        <td><input type="checkbox" name="chkDoc" data-oid='<%# Eval("ObjectId") %>' data-cid='<%# Eval("ClassId") %>' /> <%# Eval("No") %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("DocNo")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("Duration")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("Cost")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("Progress")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("Description")) %></td>
                    </tr>
                </ItemTemplate>
            </asp:Repeater>
        </table>
        <p><input type="button" id="btnOk" value="OK" onclick="fnOk()" /> <input type="button" value="Cancel" onclick="window.close()" /></p>
    </form>
</body>
</html>
