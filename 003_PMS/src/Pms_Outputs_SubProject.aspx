<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Pms_Outputs_SubProject.aspx.vb" Inherits="PMS.SubProject" %>
<!DOCTYPE html>
<html>
<head>
    <title>Retrieve Sub Projects</title>
    <script type="text/javascript">
        function getRef(id) { return document.getElementById(id); }
        // Fits the window to the list after a save.
        function fnResize() {
            window.resizeTo(Math.max(document.body.scrollWidth + 40, 400), Math.max(document.body.scrollHeight + 80, 300));
        }
        // Opens the schedule search; its OK calls fnAddOutputs with the chosen schedule.
        function fnAdd() {
            window.open('TaskLinkSubProject.aspx?oid=<%= TaskObjectId %>&cid=<%= TaskClassId %>', 'TaskLinkSubProject');
        }
        function fnAddOutputs(list) {
            var table = getRef('tblOutputs');
            for (var i = 0; i < list.length; i++) {
                var d = list[i];
                if (getRef('row' + d.oid + '_' + d.cid)) continue;
                var row = table.insertRow(-1);
                row.id = 'row' + d.oid + '_' + d.cid;
                row.setAttribute('data-oid', d.oid); row.setAttribute('data-cid', d.cid);
                row.insertCell(-1).innerHTML = "<input type='checkbox' name='chkDoc' />";
                row.insertCell(-1).innerText = d.docNo;
                row.insertCell(-1).innerHTML = "<input type='text' name='txtWeight' size='4' />";
                row.insertCell(-1).innerText = d.duration;
                row.insertCell(-1).innerText = d.cost;
                row.insertCell(-1).innerText = d.progress;
                row.insertCell(-1).innerText = d.description;
            }
        }
        // Takes the checked schedules off the list; Save unlinks those that were linked.
        function fnRemove() {
            var boxes = document.getElementsByName('chkDoc');
            for (var i = boxes.length - 1; i >= 0; i--) {
                if (!boxes[i].checked) continue;
                var row = boxes[i].parentNode.parentNode;
                getRef('DocDelList').value += ',' + row.getAttribute('data-oid') + '|' + row.getAttribute('data-cid');
                row.parentNode.removeChild(row);
            }
        }
        // Posts the schedules on the list (",oid|cid,...") with their weights (",w,...") and the removed ones.
        function fnSave() {
            var rows = getRef('tblOutputs').rows, cur = '', weights = '';
            for (var i = 1; i < rows.length; i++) {
                cur += ',' + rows[i].getAttribute('data-oid') + '|' + rows[i].getAttribute('data-cid');
                weights += ',' + rows[i].cells[2].getElementsByTagName('input')[0].value;
            }
            getRef('DocCurList').value = cur;
            getRef('WeightList').value = weights;
            return true;
        }
    </script>
</head>
<body style="font-family:Arial;font-size:9pt">
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>
        <p><asp:Label id="lblLinkOutputs" runat="server" /></p>
        <table id="tblOutputs" border="1" cellspacing="0" cellpadding="3">
            <tr><th></th><th id="lblTblHead1"></th><th>%</th><th id="lblTblHead2"></th><th id="lblTblHead3"></th><th id="lblTblHead4"></th><th id="lblTblHead5"></th></tr>
            <asp:Repeater id="rptOutputs" runat="server">
                <ItemTemplate>
                    <tr id='row<%# Eval("ObjectId") %>_<%# Eval("ClassId") %>' data-oid='<%# Eval("ObjectId") %>' data-cid='<%# Eval("ClassId") %>'>
                        <td><input type="checkbox" name="chkDoc" /> <%# Eval("No") %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("DocNo")) %></td>
                        <td><input type="text" name="txtWeight" size="4" value='<%# HttpUtility.HtmlEncode(Eval("Weight")) %>' /></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("Duration")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("Cost")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("Progress")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("Description")) %></td>
                    </tr>
                </ItemTemplate>
            </asp:Repeater>
        </table>
        <p>
            <input type="button" value="Add" onclick="fnAdd()" /> <input type="button" value="Remove" onclick="fnRemove()" />
            <asp:ImageButton id="btnSave" runat="server" AlternateText="Save" />
        </p>
        <input type="hidden" id="DocCurList" runat="server" /><input type="hidden" id="DocDelList" runat="server" />
        <input type="hidden" id="WeightList" runat="server" />
    </form>
</body>
</html>
