<%@ Page Language="vb" AutoEventWireup="false" Codebehind="UserPortalInfo.aspx.vb" Inherits="PMS.UserPortalInfo" %>
<!DOCTYPE html>
<html>
<head>
    <title>User Portal</title>
    <style type="text/css">
        body { font-family: Arial; font-size: 9pt; }
        .head, .td3 { background-color: #D5E0E6; font-weight: bold; }
        .off, .td2, .td4 { background-color: #FFFFFF; }
        .on { background-color: #FFFFCC; }
        .tabLeftOn, .mnuon { background-color: #D5E0E6; font-weight: bold; }
        .tabOff, .mnuoff { background-color: #F0F0F0; }
        .udtoff { border: none; background: transparent; width: 7em; }
        .udton { border: 1px solid #808080; background: #FFFFFF; width: 7em; }
    </style>
    <script type="text/javascript">
        var sAlertMsg1 = '<%= HttpUtility.JavaScriptStringEncode(sAlertMsg1) %>';
        var sAlertMsg2 = '<%= HttpUtility.JavaScriptStringEncode(sAlertMsg2) %>';
        function getRef(id) { return document.getElementById(id); }
        function fnShow(i, display) {
            var ids = ['btnSave', 'btnCancel', 'sCal', 'eCal'];
            for (var k = 0; k < ids.length; k++) if (getRef(ids[k] + i)) getRef(ids[k] + i).style.display = display;
        }
        // The number of the row (the i of its ratio<i> input) that holds the element.
        function fnRowIndex(el) {
            while (el && el.tagName != 'TR') el = el.parentNode;
            var input = el ? el.querySelector("input[id^='ratio']") : null;
            return input ? input.id.substring(5) : null;
        }
        // A click on a task row opens its progress and actual dates for editing.
        function fnClickEdit() {
            var i = fnRowIndex(window.event.target);
            if (i == null) return;
            getRef('ratio' + i).className = 'udton';
            fnShow(i, '');
        }
        // A double click opens the task's sheet.
        function fnShowAttrib() {
            var row = window.event.target;
            while (row && row.tagName != 'TR') row = row.parentNode;
            var n = row.cells.length;
            window.open('TaskAttrib.aspx?oid=' + row.cells[n - 2].innerText.trim() + '&cid=' + row.cells[n - 1].innerText.trim());
        }
        function fnProgressChange(i) {
            var el = getRef('ratio' + i), v = el.value.trim();
            if (v != '' && (isNaN(v) || Number(v) < 0 || Number(v) > 100)) {
                alert(sAlertMsg1);
                el.value = el.defaultValue;
            }
        }
        // The actual end may not be earlier than the actual start.
        function fnCheckDate(i) {
            var s = getRef('asdate' + i).value.trim(), e = getRef('aedate' + i).value.trim();
            if (s != '' && e != '' && e < s) {
                alert(sAlertMsg2);
                return false;
            }
            return true;
        }
        // The calendar icon asks for the date (yyyy-mm-dd); an empty answer clears it.
        function fnSetDate(id) {
            var el = getRef(id), v = prompt('yyyy-mm-dd', el.value.trim());
            if (v == null) return;
            v = v.trim();
            if (v != '' && !/^\d{4}-\d{2}-\d{2}$/.test(v)) return;
            el.value = v == '' ? ' ' : v;
            fnCheckDate(fnRowIndex(el));
        }
        // Saves the row's progress and actual dates: the hidden fields go to lbnSubmit's postback.
        function fnSave(i) {
            if (!fnCheckDate(i)) return;
            var row = getRef('ratio' + i);
            while (row.tagName != 'TR') row = row.parentNode;
            var n = row.cells.length;
            getRef('ObjectId').value = row.cells[n - 2].innerText.trim();
            getRef('ClassId').value = row.cells[n - 1].innerText.trim();
            getRef('newRatio').value = getRef('ratio' + i).value;
            getRef('newAsDate').value = getRef('asdate' + i).value;
            getRef('newAeDate').value = getRef('aedate' + i).value;
            <%= Page.ClientScript.GetPostBackEventReference(lbnSubmit, "") %>;
        }
        function fnCancel(i) {
            var names = ['ratio', 'asdate', 'aedate'];
            for (var k = 0; k < names.length; k++) getRef(names[k] + i).value = getRef(names[k] + i).defaultValue;
            getRef('ratio' + i).className = 'udtoff';
            fnShow(i, 'none');
            window.event.stopPropagation();
        }
        function fnSetCount() {
            if (typeof strNumber != 'undefined') getRef('lblCount').innerText = strNumber;
        }
    </script>
</head>
<body>
    <form id="Form1" method="post" runat="server">
        <asp:Table id="tblOption" runat="server" CellSpacing="0" CellPadding="0" Width="100%" />
        <asp:Table id="tblList" runat="server" BorderWidth="1" CellSpacing="0" CellPadding="2" />
        <p id="lblCount"></p>
        <input type="hidden" id="ObjectId" name="ObjectId" />
        <input type="hidden" id="ClassId" name="ClassId" />
        <input type="hidden" id="newRatio" name="newRatio" />
        <input type="hidden" id="newAsDate" name="newAsDate" />
        <input type="hidden" id="newAeDate" name="newAeDate" />
        <asp:LinkButton id="lbnSubmit" runat="server" style="display:none" />
    </form>
</body>
</html>
