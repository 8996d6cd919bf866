<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ProjectSearchTop.aspx.vb" Inherits="PMS.ProjectSearchTop" %>
<!DOCTYPE html>
<html>
<head>
    <title>Project Search</title>
    <script type="text/javascript">
        // The search fields go to the result frame's ProjectList, which reads them by these names.
        function fnFind() {
            var f = document.getElementById('frmFind');
            var names = ['txtProjectNo', 'txtProjectName', 'txtPM', 'txtPL'];
            for (var i = 0; i < names.length; i++) f.elements[names[i]].value = document.getElementById(names[i]).value;
            f.submit();
            return false;
        }
    </script>
</head>
<body>
    <form id="Form1" method="post" runat="server" onsubmit="return fnFind();">
        <h3><input type="image" id="Image1" runat="server" src="images/search.gif" alt="" onclick="return false;" /> <asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>
        <fieldset>
            <legend><asp:Label id="lblSearch" runat="server" /></legend>
            <asp:Label id="lblProjectNo" runat="server" /> <asp:TextBox id="txtProjectNo" runat="server" />
            <asp:Label id="lblProjectName" runat="server" /> <asp:TextBox id="txtProjectName" runat="server" />
            <asp:Label id="lblPM" runat="server" /> <asp:TextBox id="txtPM" runat="server" />
            <asp:Label id="lblPL" runat="server" /> <asp:TextBox id="txtPL" runat="server" />
            <asp:ImageButton id="btnFind" runat="server" ImageUrl="images/btn_find.gif" AlternateText="Find" OnClientClick="return fnFind();" />
            <asp:ImageButton id="btnOk" runat="server" ImageUrl="images/btn_ok.gif" AlternateText="OK" OnClientClick="window.top.close(); return false;" />
        </fieldset>
        <p><asp:Label id="lblSearchResult" runat="server" /></p>
    </form>
    <form id="frmFind" method="post" action="ProjectList.aspx?<%= Server.HtmlEncode(Request.QueryString.ToString()) %>" target="frProjectList">
        <input type="hidden" name="txtProjectNo" /><input type="hidden" name="txtProjectName" />
        <input type="hidden" name="txtPM" /><input type="hidden" name="txtPL" />
    </form>
</body>
</html>
