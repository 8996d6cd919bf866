<%@ Page Language="vb" AutoEventWireup="false" Codebehind="AssignEngineer.aspx.vb" Inherits="PMS.AssignEngineer" %>
<!DOCTYPE html>
<html>
<head>
    <title>Assign Engineer</title>
    <script type="text/javascript">
        function getRef(id) { return document.getElementById(id); }
        function fnChecked(tbl) {
            var rows = getRef(tbl).tBodies[0].rows, list = [];
            for (var i = 0; i < rows.length; i++) if (rows[i].cells[0].getElementsByTagName('input')[0].checked) list.push(rows[i]);
            return list;
        }
        function fnOperator(oid) {
            var rows = getRef('tblOperators').tBodies[0].rows;
            for (var i = 0; i < rows.length; i++) if (rows[i].getAttribute('data-oid') == oid) return rows[i];
            return null;
        }
        // Adds the checked participants to the task's engineers, with no ratio yet.
        function fnAddOperators() {
            var list = fnChecked('tblParticipants');
            for (var i = 0; i < list.length; i++) {
                var oid = list[i].getAttribute('data-oid');
                if (fnOperator(oid)) continue;
                var c = list[i].cells, row = getRef('tblOperators').tBodies[0].insertRow(-1);
                row.setAttribute('data-oid', oid);
                row.insertCell(-1).innerHTML = "<input type='checkbox' />";
                for (var j = 1; j <= 4; j++) row.insertCell(-1).innerText = c[j].innerText;
                row.insertCell(-1).innerHTML = "<input type='text' size='4' value='0' />";
                row.insertCell(-1).innerHTML = "<input type='radio' name='rdoCharge' value='" + oid + "' />";
                row.insertCell(-1).innerText = oid;
            }
        }
        function fnUserInfo() {
            var list = fnChecked('tblParticipants');
            if (list.length > 0) window.open('Users.aspx?UserObjectId=' + list[0].getAttribute('data-oid'), 'Users', 'width=500,height=400');
        }
        function fnChangeRatio() {
            var list = fnChecked('tblOperators');
            if (list.length == 0) return;
            var r = prompt(getRef('lblRatio').innerText, list[0].cells[5].getElementsByTagName('input')[0].value);
            if (r != null) for (var i = 0; i < list.length; i++) list[i].cells[5].getElementsByTagName('input')[0].value = r;
        }
        // Shares 100 equally among the engineers, the rounding rest going to the first one.
        function fnEqualize() {
            var rows = getRef('tblOperators').tBodies[0].rows, n = rows.length;
            if (n == 0) return;
            var each = Math.floor(100 / n);
            for (var i = 0; i < n; i++) rows[i].cells[5].getElementsByTagName('input')[0].value = i == 0 ? 100 - each * (n - 1) : each;
        }
        function fnRemoveOperators() {
            var list = fnChecked('tblOperators');
            for (var i = 0; i < list.length; i++) list[i].parentNode.removeChild(list[i]);
        }
        // Posts the engineers (hidObjectID), their ratios (hidRatio) and the person in charge (hidCheckbox).
        function fnSave() {
            var rows = getRef('tblOperators').tBodies[0].rows, ids = [], ratios = [], sum = 0, charge = '';
            for (var i = 0; i < rows.length; i++) {
                var r = rows[i].cells[5].getElementsByTagName('input')[0].value;
                ids.push(rows[i].getAttribute('data-oid')); ratios.push(r); sum += parseFloat(r) || 0;
                if (rows[i].cells[6].getElementsByTagName('input')[0].checked) charge = rows[i].getAttribute('data-oid');
            }
            if (rows.length > 0) {
                if (charge == '') { alert("<%= sAlertMsg1 %>"); return false; }
                if (sum > 100) { alert("<%= sAlertMsg2 %>"); return false; }
                if (sum < 100) { alert("<%= sAlertMsg3 %>"); return false; }
            }
            getRef('hidObjectID').value = ids.join(',');
            getRef('hidRatio').value = ratios.join(',');
            getRef('hidCheckbox').value = charge;
            return true;
        }
    </script>
</head>
<body style="font-family:Arial;font-size:9pt">
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>
        <p><asp:Label id="lblTask" runat="server" /></p>
        <p><asp:Label id="lblLeftPaneTitle" runat="server" />
            <button type="button" onclick="fnAddOperators()"><span id="lblCMenuPart1"></span></button>
            <button type="button" onclick="fnUserInfo()"><span id="lblCMenuPart2"></span></button></p>
        <table id="tblParticipants" border="1" cellspacing="0" cellpadding="3">
            <thead><tr><th></th><th id="lblLoginP"></th><th id="lblNameP"></th><th id="lblTitleP"></th><th id="lblDeptP"></th><th id="lblAuthorityP"></th><th id="lblObjectP"></th></tr></thead>
            <tbody>
            <asp:Repeater id="rptParticipants" runat="server">
                <ItemTemplate>
                    <tr data-oid='<%# Eval("ObjectId") %>'>
                        <td><input type="checkbox" /></td><td><%# Server.HtmlEncode(Eval("Login").ToString()) %></td><td><%# Server.HtmlEncode(Eval("KoreanName").ToString()) %></td>
                        <td><%# Server.HtmlEncode(Eval("UserTitle").ToString()) %></td><td><%# Server.HtmlEncode(Eval("UserDivision").ToString()) %></td>
                        <td><%# Server.HtmlEncode(Eval("UserRole").ToString()) %></td><td><%# Eval("ObjectId") %></td>
                    </tr>
                </ItemTemplate>
            </asp:Repeater>
            </tbody>
        </table>

        <p><asp:Label id="lblRightPaneTitle" runat="server" />
            <button type="button" onclick="fnChangeRatio()"><span id="lblCMenuEng1"></span></button>
            <button type="button" onclick="fnEqualize()"><span id="lblCMenuEng2"></span></button>
            <button type="button" onclick="fnRemoveOperators()"><span id="lblCMenuEng3"></span></button></p>
        <table id="tblOperators" border="1" cellspacing="0" cellpadding="3">
            <thead><tr><th></th><th id="lblLogin"></th><th id="lblName"></th><th id="lblTitle"></th><th id="lblDept"></th><th id="lblRatio"></th><th>*</th><th id="lblObject"></th></tr></thead>
            <tbody>
            <asp:Repeater id="rptOperators" runat="server">
                <ItemTemplate>
                    <tr data-oid='<%# Eval("RelUserId") %>'>
                        <td><input type="checkbox" /></td><td><%# Server.HtmlEncode(Eval("Login").ToString()) %></td><td><%# Server.HtmlEncode(Eval("KoreanName").ToString()) %></td>
                        <td><%# Server.HtmlEncode(Eval("UserTitle").ToString()) %></td><td><%# Server.HtmlEncode(Eval("UserDivision").ToString()) %></td>
                        <td><input type="text" size="4" value='<%# Server.HtmlEncode(Eval("PRate").ToString()) %>' /></td>
                        <td><input type="radio" name="rdoCharge" value='<%# Eval("RelUserId") %>'<%# Eval("BChecked") %> /></td>
                        <td><%# Eval("RelUserId") %></td>
                    </tr>
                </ItemTemplate>
            </asp:Repeater>
            </tbody>
        </table>
        <p>* <asp:Label id="lblComment" runat="server" /></p>
        <p><asp:ImageButton id="btnSave" runat="server" AlternateText="Save" /></p>
        <input type="hidden" id="hidObjectID" name="hidObjectID" /><input type="hidden" id="hidRatio" name="hidRatio" />
        <input type="hidden" id="hidCheckbox" name="hidCheckbox" />
    </form>
</body>
</html>
