<%@ Page Language="C#" Inherits="Manage_RegisterEmployeeFinger" %>
<%@ Register TagPrefix="uc" TagName="header" Src="~/header.ascx" %>
<%@ Register TagPrefix="fp" Namespace="FingerprintSensor" Assembly="Stubs" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>Register fingerprints</title></head>
<body>
    <form id="form1" runat="server">
        <uc:header ID="MyHeader" runat="server" />
        <a href="Manage_Employees.aspx">Employees</a>
        <h3>Fingerprints of <asp:Label ID="lbl_EmpName" runat="server" /></h3>
        <input type="hidden" id="fingerTemplate10DB" runat="server" />
        <input type="hidden" id="fingerIdDB" runat="server" />
        <input type="hidden" id="fingerTemplate10" runat="server" />
        <input type="hidden" id="fingerId" runat="server" />
        <fp:Sensor ID="FingerSensor" runat="server" />
        <p><asp:Button ID="btn_Save" runat="server" Text="Save" />
            <asp:Label ID="lblResult" runat="server" ForeColor="Red" /></p>
    </form>
</body>
</html>
