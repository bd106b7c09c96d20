<%@ Page Language="C#" Inherits="_Default" %>
<%@ Register TagPrefix="MSCaptcha" Namespace="MSCaptcha" Assembly="Stubs" %>
<%@ Register TagPrefix="owd" Namespace="OboutInc.Window" Assembly="Stubs" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Sign in</title>
    <script type="text/javascript">
        function DisableHistory() { window.history.forward(); }
        function EncodePassword() {
            var pwd = document.getElementById('Txt_Password');
            if (pwd.value != '') {
                pwd.value = '<%= Session["rnumb"] %>' + btoa(unescape(encodeURIComponent(pwd.value)));
            }
            return true;
        }
    </script>
</head>
<body>
    <form id="form1" runat="server" onsubmit="return EncodePassword();">
        <owd:Dialog ID="StaffloginDialog" runat="server" VisibleOnLoad="true" Title="Sign in">
            <table>
                <tr><td><asp:Label ID="Label1" runat="server" Text="Login Name" /></td>
                    <td><asp:TextBox ID="txt_LoginName" runat="server" /></td></tr>
                <tr><td><asp:Label ID="Label2" runat="server" Text="Password" /></td>
                    <td><asp:TextBox ID="Txt_Password" runat="server" TextMode="Password" /></td></tr>
                <tr><td></td><td><MSCaptcha:CaptchaControl ID="Captcha1" runat="server" /></td></tr>
                <tr><td>Code</td><td><asp:TextBox ID="txtCaptcha" runat="server" /></td></tr>
                <tr><td colspan="2"><asp:Label ID="lbl_InValidError" runat="server" ForeColor="Red" /></td></tr>
                <tr><td></td><td><asp:Button ID="Btn_Ok" runat="server" Text="Login" /></td></tr>
            </table>
        </owd:Dialog>
        <owd:Dialog ID="wnd_UpdateLicesnseMessageWindow" runat="server" Title="License">
            <p>Your evaluation period has ended. Please update your license key.</p>
            <asp:Label ID="lbl_DelError" runat="server" />
            <asp:Button ID="Btn_LicenseYes" runat="server" Text="Yes" />
            <input type="button" value="No" onclick="wnd_UpdateLicesnseMessageWindow.Close();" />
        </owd:Dialog>
    </form>
</body>
</html>
