<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SetParticipants.aspx.vb" Inherits="PMS.SetParticipants" %>
<!DOCTYPE html>
<html>
<head>
    <title>Project Participants Management</title>
    <script type="text/javascript">
        function getRef(id) { return document.getElementById(id); }
        var tables = { 1: 'tblPM', 2: 'tblPL', 6: 'tblPart' };
        function fnRowOf(tbl, oid) {
            var rows = getRef(tbl).tBodies[0].rows;
            for (var i = 0; i < rows.length; i++) if (rows[i].getAttribute('data-oid') == oid) return rows[i];
            return null;
        }
        // Opens the user picker for project managers (1), leaders (2) or participants (6); it hands the
        // chosen users to fnAddUsers.
        function fnAdd(mode) {
            window.open('UserSearch.aspx?AddMode=' + mode, 'UserSearch', 'width=900,height=600,resizable=yes,scrollbars=yes');
            return false;
        }
        // Puts the users in the list of the mode, taking them out of the other lists.
        function fnAddUsers(mode, users) {
            for (var i = 0; i < users.length; i++) {
                var u = users[i];
                for (var m in tables) { var r = fnRowOf(tables[m], u.id); if (r && m != mode) r.parentNode.removeChild(r); }
                if (fnRowOf(tables[mode], u.id)) continue;
                var row = getRef(tables[mode]).tBodies[0].insertRow(-1);
                row.setAttribute('data-oid', u.id); row.setAttribute('data-tasknum', '0');
                row.insertCell(-1).innerHTML = "<input type='checkbox' />";
                var texts = [u.login, u.name, u.title, u.division, mode == 1 ? 'Project Manager' : mode == 2 ? 'Project Leader' : 'PMS Engineer', u.skill1, u.skill2];
                for (var j = 0; j < texts.length; j++) row.insertCell(-1).innerText = texts[j] || '';
            }
        }
        // Takes the checked users off a list. A participant who holds tasks in the project goes through
        // DelParticipant, which removes the task assignments and then calls fnDelRow.
        function fnRemove(tbl) {
            var rows = getRef(tbl).tBodies[0].rows;
            for (var i = rows.length - 1; i >= 0; i--) {
                if (!rows[i].cells[0].getElementsByTagName('input')[0].checked) continue;
                var oid = rows[i].getAttribute('data-oid');
                if (oid == getRef('hidUserId').value) { alert("<%= AlertMsg10 %>"); continue; }
                if (parseInt(rows[i].getAttribute('data-tasknum'), 10) > 0)
                    window.open('DelParticipant.aspx?uid=' + oid + '&ProjectObjectId=' + getRef('hidProjectObjectId').value +
                        '&tblName=' + tbl + '&idx=' + oid, 'DelParticipant' + oid, 'width=800,height=500,resizable=yes,scrollbars=yes');
                else rows[i].parentNode.removeChild(rows[i]);
            }
            return false;
        }
        function fnDelRow(tbl, oid) { var r = fnRowOf(tbl, oid); if (r) r.parentNode.removeChild(r); }
        // Posts every list (",id,id") and the users taken off it since it was loaded.
        function fnLists(tbl, prefix) {
            var rows = getRef(tbl).tBodies[0].rows, cur = '', del = '';
            for (var i = 0; i < rows.length; i++) cur += ',' + rows[i].getAttribute('data-oid');
            var ori = getRef(prefix + 'OriList').value.split(',');
            for (var j = 0; j < ori.length; j++) if (ori[j] != '' && (cur + ',').indexOf(',' + ori[j] + ',') < 0) del += ',' + ori[j];
            getRef(prefix + 'CurList').value = cur;
            getRef(prefix + 'DelList').value = del;
        }
        function fnSave() {
            fnLists('tblPM', 'PM'); fnLists('tblPL', 'PL'); fnLists('tblPart', 'Part');
            return true;
        }
    </script>
</head>
<body style="font-family:Arial;font-size:9pt">
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>

        <p><asp:Label id="lblProjectManager" runat="server" />
            <input type="button" value="Add" onclick="fnAdd(1)" /> <input type="button" value="Remove" onclick="fnRemove('tblPM')" /></p>
        <table id="tblPM" border="1" cellspacing="0" cellpadding="3">
            <thead><tr><th></th><th id="lblTblPMHead1"></th><th id="lblTblPMHead2"></th><th id="lblTblPMHead3"></th><th id="lblTblPMHead4"></th><th id="lblTblPMHead5"></th><th id="lblTblPMHead6"></th><th id="lblTblPMHead7"></th></tr></thead>
            <tbody>
            <asp:Repeater id="rptPM" runat="server">
                <ItemTemplate>
                    <tr data-oid='<%# Eval("OBJECT_ID") %>' data-tasknum='<%# Eval("TASKNUM") %>'>
                        <td><input type="checkbox" /></td><td><%# Server.HtmlEncode(Eval("LOGIN").ToString()) %></td><td><%# Server.HtmlEncode(Eval("USER_NAME").ToString()) %></td>
                        <td><%# Server.HtmlEncode(Eval("USER_TITLE").ToString()) %></td><td><%# Server.HtmlEncode(Eval("USER_DIVISION").ToString()) %></td><td><%# Eval("ROLE") %></td>
                        <td><%# Server.HtmlEncode(Eval("CN_SKILL_CATEGORY1").ToString()) %></td><td><%# Server.HtmlEncode(Eval("CN_SKILL_CATEGORY2").ToString()) %></td>
                    </tr>
                </ItemTemplate>
            </asp:Repeater>
            </tbody>
        </table>

        <p><asp:Label id="lblProjectLeader" runat="server" />
            <asp:ImageButton id="btnAddPL" runat="server" AlternateText="Add" OnClientClick="return fnAdd(2);" />
            <input type="button" value="Remove" onclick="fnRemove('tblPL')" /></p>
        <table id="tblPL" border="1" cellspacing="0" cellpadding="3">
            <thead><tr><th></th><th id="lblTblPLHead1"></th><th id="lblTblPLHead2"></th><th id="lblTblPLHead3"></th><th id="lblTblPLHead4"></th><th id="lblTblPLHead5"></th><th id="lblTblPLHead6"></th><th id="lblTblPLHead7"></th></tr></thead>
            <tbody>
            <asp:Repeater id="rptPL" runat="server">
                <ItemTemplate>
                    <tr data-oid='<%# Eval("OBJECT_ID") %>' data-tasknum='<%# Eval("TASKNUM") %>'>
                        <td><input type="checkbox" /></td><td><%# Server.HtmlEncode(Eval("LOGIN").ToString()) %></td><td><%# Server.HtmlEncode(Eval("USER_NAME").ToString()) %></td>
                        <td><%# Server.HtmlEncode(Eval("USER_TITLE").ToString()) %></td><td><%# Server.HtmlEncode(Eval("USER_DIVISION").ToString()) %></td><td><%# Eval("ROLE") %></td>
                        <td><%# Server.HtmlEncode(Eval("CN_SKILL_CATEGORY1").ToString()) %></td><td><%# Server.HtmlEncode(Eval("CN_SKILL_CATEGORY2").ToString()) %></td>
                    </tr>
                </ItemTemplate>
            </asp:Repeater>
            </tbody>
        </table>

        <p><asp:Label id="lblParticipants" runat="server" />
            <input type="button" value="Add" onclick="fnAdd(6)" />
            <asp:ImageButton id="btnDeletePart" runat="server" AlternateText="Remove" OnClientClick="return fnRemove('tblPart');" /></p>
        <table id="tblPart" border="1" cellspacing="0" cellpadding="3">
            <thead><tr><th></th><th id="lblTblPartHead1"></th><th id="lblTblPartHead2"></th><th id="lblTblPartHead3"></th><th id="lblTblPartHead4"></th><th id="lblTblPartHead5"></th><th id="lblTblPartHead6"></th><th id="lblTblPartHead7"></th></tr></thead>
            <tbody>
            <asp:Repeater id="rptParticipants" runat="server">
                <ItemTemplate>
                    <tr data-oid='<%# Eval("OBJECT_ID") %>' data-tasknum='<%# Eval("TASKNUM") %>'>
                        <td><input type="checkbox" /></td><td><%# Server.HtmlEncode(Eval("LOGIN").ToString()) %></td><td><%# Server.HtmlEncode(Eval("USER_NAME").ToString()) %></td>
                        <td><%# Server.HtmlEncode(Eval("USER_TITLE").ToString()) %></td><td><%# Server.HtmlEncode(Eval("USER_DIVISION").ToString()) %></td><td><%# Eval("ROLE") %></td>
                        <td><%# Server.HtmlEncode(Eval("CN_SKILL_CATEGORY1").ToString()) %></td><td><%# Server.HtmlEncode(Eval("CN_SKILL_CATEGORY2").ToString()) %></td>
                    </tr>
                </ItemTemplate>
            </asp:Repeater>
            </tbody>
        </table>

        <p><asp:ImageButton id="btnSave" runat="server" AlternateText="Save" /></p>
        <input type="hidden" id="Hidden1" runat="server" />
        <input type="hidden" id="hidUserId" runat="server" /><input type="hidden" id="hidProjectObjectId" runat="server" />
        <input type="hidden" id="PMOriList" runat="server" /><input type="hidden" id="PMCurList" runat="server" /><input type="hidden" id="PMDelList" runat="server" />
        <input type="hidden" id="PLOriList" runat="server" /><input type="hidden" id="PLCurList" runat="server" /><input type="hidden" id="PLDelList" runat="server" />
        <input type="hidden" id="PartOriList" runat="server" /><input type="hidden" id="PartCurList" runat="server" /><input type="hidden" id="PartDelList" runat="server" />
    </form>
</body>
</html>
