<%@ Page Language="C#" Inherits="Manage_ViewAttendancePhoto" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Attendance photo</title></head>
<body>
    <form id="form1" runat="server">
        <asp:Image ID="img_Photo" runat="server" AlternateText="Attendance photo" />
    </form>
</body>
</html>
