<%@ Page Language="vb" AutoEventWireup="false" Codebehind="FrameBottom.aspx.vb" Inherits="PMS.FrameBottom" %>
<!DOCTYPE html>
<html>
<head>
    <title>Smart Project</title>
</head>
<body style="margin:0">
    <hr />
</body>
</html>
