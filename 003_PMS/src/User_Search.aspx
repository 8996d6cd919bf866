<%@ Page Language="vb" AutoEventWireup="false" Codebehind="User_Search.aspx.vb" Inherits="PMS.User_Search" %>
<!DOCTYPE html>
<html>
<head>
    <title>User Search</title>
</head>
<frameset rows="*">
    <frame name="frUserSearch" src="UserSearch.aspx?<%= Server.HtmlEncode(Request.QueryString.ToString()) %>" />
</frameset>
</html>
