<%@ Page Language="vb" AutoEventWireup="false" Codebehind="TaskLinkOutput.aspx.vb" Inherits="PMS.TaskLinkOutput" %>
<!DOCTYPE html>
<html>
<head>
    <title>Documents Link Output</title>
    <script type="text/javascript">
        function getRef(id) { return document.getElementById(id); }
        // Hands the checked documents to the deliverables page that opened this dialog (its fnAddOutputs).
        function fnOk() {
            var list = [], boxes = document.getElementsByName('chkDoc');
            for (var i = 0; i < boxes.length; i++) {
                if (!boxes[i].checked) continue;
                var c = boxes[i].parentNode.parentNode.cells;
                list.push({ oid: boxes[i].getAttribute('data-oid'), cid: boxes[i].getAttribute('data-cid'), docNo: c[1].innerText,
                            revision: c[2].innerText, state: c[3].innerText, description: c[4].innerText });
            }
            if (list.length == 0) { alert('<%= sAlertMsg %>'); return; }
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
                <td><asp:Label id="lblRevision" runat="server" /></td><td><asp:TextBox id="txtRevision" runat="server" /></td></tr>
            <tr><td><asp:Label id="lblState" runat="server" /></td><td><asp:DropDownList id="cboState" runat="server" /></td>
                <td><asp:Label id="lblDescription" runat="server" /></td><td><asp:TextBox id="txtDescription" runat="server" /></td></tr>
        </table>
        <p><asp:ImageButton id="btnFind" runat="server" AlternateText="Find" /></p>
        <p><asp:Label id="lblSearchResult" runat="server" /></p>
        <table border="1" cellspacing="0" cellpadding="3">
            <tr><th></th><th id="lblTblHead1"></th><th id="lblTblHead2"></th><th id="lblTblHead3"></th><th id="lblTblHead4"></th></tr>
            <asp:Repeater id="rptOutput" runat="server">
                <ItemTemplate>
                    <tr>
                        <td><input type="checkbox" name="chkDoc" data-oid='<%# Eval("ObjectId") %>' data-cid='<%# Eval("ClassId") %>' /> <%# Eval("No") %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("DocNo")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("Revision")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("State")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("Description")) %></td>
                    </tr>
                </ItemTemplate>
            </asp:Repeater>
        </table>
        <p><input type="button" id="btnOk" value="OK" onclick="fnOk()" /> <input type="button" value="Cancel" onclick="window.close()" /></p>
    </form>
</body>
</html>
