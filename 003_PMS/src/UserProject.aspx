<%@ Page Language="vb" AutoEventWireup="false" Codebehind="UserProject.aspx.vb" Inherits="PMS.UserProject" %>
<!DOCTYPE html>
<html>
<head>
    <title>User Project</title>
</head>
<frameset rows="100,*">
    <frame name="frUserProjectTop" src="UserProjectTop.aspx?<%= Server.HtmlEncode(Request.QueryString.ToString()) %>" />
    <frame name="frUserPortalInfo" src="UserPortalInfo.aspx?<%= Server.HtmlEncode(Request.QueryString.ToString()) %>" />
</frameset>
</html>
