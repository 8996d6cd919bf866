<%@ Page Language="vb" AutoEventWireup="false" Codebehind="WBSOrderChange.aspx.vb" Inherits="PMS.WBSOrderChange" %>
<!DOCTYPE html>
<html>
<head>
    <title>Change WBS Code</title>
    <script type="text/javascript">
        function getRef(id) { return document.getElementById(id); }
        // Moves the checked row one place up (-1) or down (1) and numbers the rows again.
        function fnMove(step) {
            var rows = getRef('tblSchedules').tBodies[0].rows;
            for (var i = 0; i < rows.length; i++) {
                if (!rows[i].cells[0].getElementsByTagName('input')[0].checked) continue;
                var j = i + step;
                if (j < 0 || j >= rows.length) return;
                if (step < 0) rows[i].parentNode.insertBefore(rows[i], rows[j]);
                else rows[i].parentNode.insertBefore(rows[j], rows[i]);
                break;
            }
            for (var k = 0; k < rows.length; k++) rows[k].cells[1].innerText = (k < 9 ? '0' : '') + (k + 1);
        }
        // Posts the children in their new order.
        function fnSave() {
            var rows = getRef('tblSchedules').tBodies[0].rows, cids = [], oids = [];
            for (var i = 0; i < rows.length; i++) {
                cids.push(rows[i].getAttribute('data-cid')); oids.push(rows[i].getAttribute('data-oid'));
            }
            getRef('ClassIds').value = cids.join(',');
            getRef('ObjectIds').value = oids.join(',');
            return true;
        }
    </script>
</head>
<body style="font-family:Arial;font-size:9pt">
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>
        <table id="tblSchedules" border="1" cellspacing="0" cellpadding="3">
            <thead><tr><th></th><th id="lblGridHead1"></th><th id="lblGridHead2"></th><th id="lblGridHead3"></th></tr></thead>
            <tbody>
            <asp:Repeater id="rptSchedules" runat="server">
                <ItemTemplate>
                    <tr data-cid='<%# Eval("ClassId") %>' data-oid='<%# Eval("ObjectId") %>'>
                        <td><input type="radio" name="rdoRow" /></td>
                        <td><%# Eval("NewCode") %></td>
                        <td><%# Server.HtmlEncode(Eval("OldCode").ToString()) %></td>
                        <td><%# Server.HtmlEncode(Eval("Name").ToString()) %></td>
                    </tr>
                </ItemTemplate>
            </asp:Repeater>
            </tbody>
        </table>
        <p>
            <input type="button" value="Up" onclick="fnMove(-1)" /> <input type="button" value="Down" onclick="fnMove(1)" />
            <asp:ImageButton id="btnSave" runat="server" AlternateText="Save" />
        </p>
        <input type="hidden" id="ClassIds" name="ClassIds" /><input type="hidden" id="ObjectIds" name="ObjectIds" />
    </form>
</body>
</html>
