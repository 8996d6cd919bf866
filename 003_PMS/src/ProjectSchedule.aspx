<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ProjectSchedule.aspx.vb" Inherits="PMS.ProjectSchedule" %>
<!DOCTYPE html>
<html>
<head>
    <title>Project Schedule</title>
</head>
<frameset rows="260,*">
    <frame name="frScheduleInfo" src="ProjectScheduleInfo.aspx?<%= Server.HtmlEncode(Request.QueryString.ToString()) %>" />
    <frame name="frScheduleChart" src="ProjectScheduleChart.aspx?<%= Server.HtmlEncode(Request.QueryString.ToString()) %>" />
</frameset>
</html>
