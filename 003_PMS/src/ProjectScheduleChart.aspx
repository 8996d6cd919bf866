<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ProjectScheduleChart.aspx.vb" Inherits="PMS.ProjectScheduleChart" %>
<!DOCTYPE html>
<html>
<head>
    <title>Project Schedule Chart</title>
</head>
<body style="margin:0">
    <iframe name="frGanttBar" src="GanttBar2.aspx?cid=<%= cid %>&amp;oid=<%= oid %>" width="100%" height="600" frameborder="0"></iframe>
</body>
</html>
