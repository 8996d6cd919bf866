<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SetWeight.aspx.vb" Inherits="PMS.SetWeight" %>
<!DOCTYPE html>
<html>
<head>
    <title>Set Weight</title>
    <script type="text/javascript">
        function getRef(id) { return document.getElementById(id); }
        function fnSum() {
            var boxes = document.querySelectorAll("input[name^='txtWeight_']"), sum = 0;
            for (var i = 0; i < boxes.length; i++) sum += parseFloat(boxes[i].value) || 0;
            return sum;
        }
        // Shows what is left of 100 after the typed weights.
        function fnRate() { getRef('spnRate').innerText = Math.round((100 - fnSum()) * 100) / 100; }
        function fnSave() {
            if (fnSum() > 100) { alert("<%= sAlertMsg %>"); return false; }
            return true;
        }
    </script>
</head>
<body style="font-family:Arial;font-size:9pt" onload="fnRate()">
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>
        <p><asp:Label id="lblParentSchedule" runat="server" /> <asp:Label id="lblTotal" runat="server" /></p>
        <table border="1" cellspacing="0" cellpadding="3">
            <tr><th id="lblTblHead1"></th><th id="lblTblHead2"></th><th id="lblTblHead3"></th><th id="lblTblHead4"></th></tr>
            <asp:Repeater id="Repeater1" runat="server">
                <ItemTemplate>
                    <tr>
                        <td><%# Eval("Number") %></td>
                        <td><%# Server.HtmlEncode(Eval("ScheduleName").ToString()) %></td>
                        <td><%# Eval("Duration") %></td>
                        <td><input type="text" size="6" name="txtWeight_<%# Eval("ObjectId") %>" value="<%# Server.HtmlEncode(Eval("Weight").ToString()) %>" oninput="fnRate()" /></td>
                    </tr>
                </ItemTemplate>
            </asp:Repeater>
        </table>
        <p><asp:Label id="lblAvailabeRate" runat="server" /> <span id="spnRate"></span></p>
        <p><asp:Label id="lblMsg" runat="server" /></p>
        <p><asp:ImageButton id="btnSave" runat="server" AlternateText="Save" OnClientClick="return fnSave();" /></p>
    </form>
</body>
</html>
