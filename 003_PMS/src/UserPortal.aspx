<%@ Page Language="vb" AutoEventWireup="false" Codebehind="UserPortal.aspx.vb" Inherits="PMS.UserPortal" %>
<!DOCTYPE html>
<html>
<head>
    <title>User Portal</title>
</head>
<frameset rows="100,*">
    <frame name="frUserPortalTop" src="UserPortalTop.aspx?<%= Server.HtmlEncode(Request.QueryString.ToString()) %>" />
    <frameset cols="25%,*">
        <frame name="frUserPortalList" src="UserPortalList.aspx?<%= Server.HtmlEncode(Request.QueryString.ToString()) %>" />
        <frame name="frUserPortalInfo" src="UserPortalInfo.aspx?<%= Server.HtmlEncode(Request.QueryString.ToString()) %>" />
    </frameset>
</frameset>
</html>
