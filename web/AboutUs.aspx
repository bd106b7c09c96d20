<%@ Page Language="C#" Inherits="AboutUs" %>
<%@ Register TagPrefix="owd" Namespace="OboutInc.Window" Assembly="Stubs" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>About</title></head>
<body>
    <form id="form1" runat="server">
        <owd:Window ID="AboutUsDialog" runat="server" Title="About">
            <table>
                <tr><td>Version</td><td><asp:Label ID="lbl_SoftwareVersion" runat="server" /></td></tr>
                <tr><td>Activation code</td><td><asp:TextBox ID="lbl_ActivationCode" runat="server" ReadOnly="true" /></td></tr>
                <tr><td>License key</td><td><asp:TextBox ID="txt_LicenceKey" runat="server" Columns="60" /></td></tr>
                <tr><td>Limits</td><td><asp:Label ID="lbl_Noofemployee" runat="server" /> <asp:Label ID="lbl_NoofDevice" runat="server" /></td></tr>
                <tr><td colspan="2"><asp:Label ID="lbl_Message" runat="server" ForeColor="Red" /></td></tr>
            </table>
            <input type="button" id="lnk_EditLicense" runat="server" value="Update License" onserverclick="lnk_EditLicense_onServerClick" />
            <input type="button" id="Button1" runat="server" value="Close" onclick="AboutUsDialog.Close();" />
        </owd:Window>
    </form>
</body>
</html>
