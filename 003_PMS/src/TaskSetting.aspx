<%@ Page Language="vb" AutoEventWireup="false" Codebehind="TaskSetting.aspx.vb" Inherits="PMS.TaskSetting" %>
<!DOCTYPE html>
<html>
<head>
    <title>Task Setting</title>
</head>
<%-- Frame page: the task sheet of the task named by the query string (oid, cid, nb). --%>
<frameset rows="*">
    <frame name="frTaskAttrib" src="TaskAttrib.aspx?<%= Server.HtmlEncode(Request.QueryString.ToString()) %>" />
</frameset>
</html>
