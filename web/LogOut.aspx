<%@ Page Language="C#" Inherits="LogOut" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Logged out</title>
    <script type="text/javascript">function DisableHistory() { window.history.forward(); }</script>
</head>
<body>
    <form id="form1" runat="server">
        <p>You have been logged out. <a href="Default.aspx" target="_top">Sign in again</a></p>
    </form>
</body>
</html>
