<%@ Page Language="C#" Inherits="Blank" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>eBioServer</title></head>
<body>
    <form id="form1" runat="server">
        <a href="Manage/DeviceList.aspx" target="content">Terminals</a> |
        <a href="Manage/Manage_Employees.aspx" target="content">Employees</a> |
        <a href="Manage/UploadUsersToMultipleDevice.aspx" target="content">Upload users to terminals</a> |
        <a href="Manage/DeviceLogList.aspx" target="content">Attendance logs</a> |
        <a href="AboutUs.aspx" target="content">About</a> |
        <a href="LogOut.aspx" target="_top">Log out</a>
    </form>
    <iframe name="content" src="Blank.aspx" style="width:100%;height:90vh;border:0"></iframe>
</body>
</html>
