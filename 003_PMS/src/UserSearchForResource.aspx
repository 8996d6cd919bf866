<%@ Page Language="vb" AutoEventWireup="false" Codebehind="UserSearchForResource.aspx.vb" Inherits="PMS.UserSearchForResource" %>
<!DOCTYPE html>
<html>
<head>
    <title>User Search</title>
    <script type="text/javascript">
        function getRef(id) { return document.getElementById(id); }
        // Hands the checked users to the window that opened the picker (its fnAddUsers(mode, users), else the
        // dialog's returnValue) and closes the picker.
        function fnAddUser(mode) {
            var users = [], boxes = document.getElementsByName('chkUser');
            for (var i = 0; i < boxes.length; i++) {
                if (!boxes[i].checked) continue;
                var c = boxes[i].parentNode.parentNode.cells;
                users.push({ id: boxes[i].value, login: c[1].innerText, name: c[2].innerText, title: c[3].innerText,
                    division: c[4].innerText, skill1: c[5].innerText, skill2: c[6].innerText });
            }
            if (users.length == 0) { alert('<%= sAlertMsg %>'); return false; }
            var w = window.top;
            if (w.opener && !w.opener.closed && w.opener.fnAddUsers) w.opener.fnAddUsers(mode, users);
            w.returnValue = users;
            w.close();
            return false;
        }
    </script>
</head>
<body>
    <form id="Form1" method="post" runat="server">
        <h3><asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>
        <p>
            <asp:Label id="lblRole" runat="server" /> <asp:DropDownList id="cboRole" runat="server" />
            <asp:DropDownList id="cboAndOr" runat="server"><asp:ListItem>And</asp:ListItem><asp:ListItem>Or</asp:ListItem></asp:DropDownList>
            <asp:Label id="lblDivision" runat="server" /> <asp:DropDownList id="cboDivision" runat="server" />
        </p>
        <p>
            <asp:Label id="lblLogonID" runat="server" /> <asp:TextBox id="txtSearchID" runat="server" />
            <asp:Label id="lblName" runat="server" /> <asp:TextBox id="txtSearchName" runat="server" />
            <asp:ImageButton id="btnFind" runat="server" ImageUrl="images/btn_find.gif" AlternateText="Find" />
        </p>
        <p><asp:Label id="lblSearchResult" runat="server" /></p>
        <table border="1" cellspacing="0" cellpadding="3">
            <tr>
                <th></th><th id="lblTblHead1"></th><th id="lblTblHead2"></th><th id="lblTblHead3"></th>
                <th id="lblTblHead4"></th><th id="lblTblHead5"></th><th id="lblTblHead6"></th>
            </tr>
            <asp:Repeater id="rptUser" runat="server">
                <ItemTemplate>
                    <tr>
                        <td><input type="checkbox" name="chkUser" value='<%# Server.HtmlEncode(Eval("OBJECT_ID", "{0}")) %>' /></td>
                        <td><%# Server.HtmlEncode(Eval("LOGIN", "{0}")) %></td>
                        <td><%# Server.HtmlEncode(Eval("USER_NAME", "{0}")) %></td>
                        <td><%# Server.HtmlEncode(Eval("USER_TITLE", "{0}")) %></td>
                        <td><%# Server.HtmlEncode(Eval("USER_DIVISION", "{0}")) %></td>
                        <td><%# Server.HtmlEncode(Eval("CN_SKILL_CATEGORY1", "{0}")) %></td>
                        <td><%# Server.HtmlEncode(Eval("CN_SKILL_CATEGORY2", "{0}")) %></td>
                    </tr>
                </ItemTemplate>
            </asp:Repeater>
        </table>
        <p><input type="button" value="OK" onclick="return fnAddUser(<%= AddMode %>);" />
            <asp:HyperLink id="HyperLink1" runat="server" NavigateUrl="javascript:window.top.close();" Text="Close" /></p>
        <input type="hidden" id="hidAddMode" runat="server" />
    </form>
</body>
</html>
