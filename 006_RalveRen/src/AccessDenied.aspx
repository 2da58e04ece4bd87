<%@ Page Language="C#" %>
<html>
<body>Access denied.</body>
</html>
