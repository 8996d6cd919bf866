<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ProjectSearch.aspx.vb" Inherits="PMS.ProjectSearch" %>
<!DOCTYPE html>
<html>
<head>
    <title>Project Search</title>
</head>
<frameset rows="170,*">
    <frame name="frProjectSearchTop" src="ProjectSearchTop.aspx?<%= Server.HtmlEncode(Request.QueryString.ToString()) %>" />
    <frameset cols="35%,*">
        <frame name="frProjectList" src="ProjectList.aspx?<%= Server.HtmlEncode(Request.QueryString.ToString()) %>" />
        <frame name="frProjectDetail" src="about:blank" />
    </frameset>
</frameset>
</html>
