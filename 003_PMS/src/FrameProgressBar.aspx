<%@ Page Language="vb" AutoEventWireup="false" Codebehind="FrameProgressBar.aspx.vb" Inherits="PMS.FrameProgressBar" %>
<!DOCTYPE html>
<html>
<head>
    <title>Smart Project</title>
</head>
<body>
    <p>Loading... <progress></progress></p>
</body>
</html>
