<%@ Page Language="vb" AutoEventWireup="false" Codebehind="RetrieveOutputs.aspx.vb" Inherits="PMS.RetrieveOutputs" %>
<!DOCTYPE html>
<html>
<head>
    <title>Deliverables</title>
    <script type="text/javascript">
        function getRef(id) { return document.getElementById(id); }
        // Opens the document search; its OK calls fnAddOutputs with the chosen documents.
        function fnAdd() {
            window.open('TaskLinkOutput.aspx?oid=<%= TaskObjectId %>&cid=<%= TaskClassId %>', 'TaskLinkOutput');
        }
        function fnAddOutputs(list) {
            var table = getRef('tblOutputs');
            for (var i = 0; i < list.length; i++) {
                var d = list[i];
                if (getRef('row' + d.oid + '_' + d.cid)) { alert('<%= sAlertMsg6 %>'); continue; }
                var row = table.insertRow(-1);
                row.id = 'row' + d.oid + '_' + d.cid;
                row.setAttribute('data-oid', d.oid); row.setAttribute('data-cid', d.cid);
                row.insertCell(-1).innerHTML = "<input type='checkbox' name='chkDoc' />";
                row.insertCell(-1).innerText = d.docNo;
                row.insertCell(-1).innerHTML = "<input type='text' name='txtWeight' size='4' />";
                row.insertCell(-1).innerText = d.revision;
                row.insertCell(-1).innerText = d.state;
                row.insertCell(-1).innerText = d.description;
            }
        }
        // Takes the checked documents off the list; Save unlinks them.
        function fnRemove() {
            var boxes = document.getElementsByName('chkDoc');
            for (var i = boxes.length - 1; i >= 0; i--)
                if (boxes[i].checked) { var row = boxes[i].parentNode.parentNode; row.parentNode.removeChild(row); }
        }
        // Posts the documents left on the list with their weights, which must add up to 100.
        function fnSave() {
            var rows = getRef('tblOutputs').rows, ids = [], cids = [], weights = [], sum = 0;
            for (var i = 1; i < rows.length; i++) {
                var w = rows[i].cells[2].getElementsByTagName('input')[0].value;
                ids.push(rows[i].getAttribute('data-oid')); cids.push(rows[i].getAttribute('data-cid')); weights.push(w);
                sum += parseFloat(w) || 0;
            }
            if (ids.length > 0 && sum > 100) { alert('<%= sAlertMsg4 %>'); return false; }
            if (ids.length > 0 && sum < 100) { alert('<%= sAlertMsg5 %>'); return false; }
            getRef('hidObjectIds').value = ids.join(',');
            getRef('hidClassIds').value = cids.join(',');
            getRef('hidWeights').value = weights.join(',');
            return true;
        }
    </script>
</head>
<body style="font-family:Arial;font-size:9pt">
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>
        <p><asp:Label id="lblTask" runat="server" /></p>
        <p><asp:Label id="lblLeftPanelTitle" runat="server" /> <asp:Label id="lblRightPanelTitle" runat="server" /></p>
        <table id="tblOutputs" border="1" cellspacing="0" cellpadding="3">
            <tr><th></th><th id="lblTblHead1"></th><th id="lblTblHead2"></th><th id="lblTblHead3"></th><th id="lblTblHead4"></th><th id="lblTblHead5"></th></tr>
            <asp:Repeater id="rptOutputs" runat="server">
                <ItemTemplate>
                    <tr id='row<%# Eval("ObjectId") %>_<%# Eval("ClassId") %>' data-oid='<%# Eval("ObjectId") %>' data-cid='<%# Eval("ClassId") %>'>
                        <td><input type="checkbox" name="chkDoc" /> <img src='<%# Eval("Icon") %>' alt="" /> <%# Eval("No") %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("DocNo")) %></td>
                        <td><input type="text" name="txtWeight" size="4" value='<%# HttpUtility.HtmlEncode(Eval("Weight")) %>' /></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("Revision")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("State")) %></td>
                        <td><%# HttpUtility.HtmlEncode(Eval("Description")) %></td>
                    </tr>
                </ItemTemplate>
            </asp:Repeater>
        </table>
        <p>
            <input type="button" value="Add" onclick="fnAdd()" /> <input type="button" value="Remove" onclick="fnRemove()" />
            <asp:ImageButton id="btnSave" runat="server" AlternateText="Save" />
        </p>
        <input type="hidden" id="hidObjectIds" runat="server" /><input type="hidden" id="hidClassIds" runat="server" />
        <input type="hidden" id="hidWeights" runat="server" />
        <input type="hidden" id="DocCurList" runat="server" /><input type="hidden" id="DocDelList" runat="server" />
        <input type="hidden" id="WeightList" runat="server" /><input type="hidden" id="hidFolderClassId" runat="server" />
        <input type="hidden" id="hidUserId" runat="server" /><input type="hidden" id="hidProjectObjectId" runat="server" />
        <input type="hidden" id="hidObjectId" runat="server" /><input type="hidden" id="hidTaskClassId" runat="server" />
    </form>
</body>
</html>
