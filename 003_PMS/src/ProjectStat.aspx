<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ProjectStat.aspx.vb" Inherits="PMS.ProjectStat" %>
<!DOCTYPE html>
<html>
<head>
    <title>Project Progress Status</title>
</head>
<body>
    <form id="Form1" method="post" runat="server">
        <h3><img id="IMG1" runat="server" src="images/search.gif" alt="" /> <asp:Label id="lblPageSubject" runat="server" /></h3>
        <p><asp:Label id="lblPageNav" runat="server" /></p>
        <fieldset>
            <legend><asp:Label id="lblSearch" runat="server" /></legend>
            <asp:Label id="lblProjectNo" runat="server" /> <input type="text" id="txtProjectNo" runat="server" />
            <asp:Label id="lblProjectName" runat="server" /> <input type="text" id="txtProjectName" runat="server" />
            <asp:Label id="lblPM" runat="server" /> <input type="text" id="txtPM" runat="server" />
            <asp:Label id="lblPL" runat="server" /> <input type="text" id="txtPL" runat="server" />
            <asp:Label id="lblType" runat="server" /> <asp:DropDownList id="ddlType" runat="server" />
            <asp:Label id="FinishedOrNot" runat="server" /> <asp:DropDownList id="Finish" runat="server" />
            <asp:ImageButton id="btnFind" runat="server" ImageUrl="images/btn_find.gif" AlternateText="Find" />
            <asp:ImageButton id="btnOk" runat="server" ImageUrl="images/btn_ok.gif" AlternateText="OK" OnClientClick="window.close(); return false;" />
        </fieldset>
        <p><asp:Label id="lblSearchResult" runat="server" /></p>
        <asp:Literal id="LiteralResult" runat="server" />
    </form>
</body>
</html>
