<%@ Page Language="C#" %>
<!DOCTYPE html>
<html>
<head><title>Permission</title></head>
<body><p id="lblPermission">You do not have permission to open this page.</p></body>
</html>
