<%@ Page Language="C#" Inherits="LicenseKeyViolation" %>
<%@ Register TagPrefix="owd" Namespace="OboutInc.Window" Assembly="Stubs" %>
<!DOCTYPE html>
<html>
<head><title>License</title></head>
<body>
    <form id="form1" runat="server">
        <owd:Window ID="UserPermissionsWindow" runat="server" VisibleOnLoad="true" Title="License">
            <asp:Label ID="lblPermission" runat="server" Text="Your license does not allow this. Please update your license key." />
        </owd:Window>
    </form>
</body>
</html>
