<%@ Page Language="C#" Inherits="Manage_AddSlaveDevices" %>
<%@ Register TagPrefix="uc" TagName="header" Src="~/header.ascx" %>
<%@ Register TagPrefix="obout" Namespace="Obout.Grid" Assembly="Stubs" %>
<%@ Register TagPrefix="ofl" Namespace="OboutInc.Flyout2" Assembly="Stubs" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>Add slave terminals</title></head>
<body>
    <form id="form1" runat="server">
        <uc:header ID="MyHeader" runat="server" />
        <p>Master terminal: <asp:Label ID="lbl_DeviceName" runat="server" /></p>
        <obout:Grid ID="Dg_Employees" runat="server" PageSize="50">
            <Columns>
                <obout:Column DataField="DeviceId" HeaderText="Id" Visible="false" />
                <obout:Column DataField="DeviceSName" HeaderText="Short Name" />
                <obout:Column DataField="SerialNumber" HeaderText="Serial Number" />
                <obout:Column DataField="DeviceLocation" HeaderText="Location" />
                <obout:Column DataField="LastPing" HeaderText="Last Ping" />
            </Columns>
        </obout:Grid>
        <asp:Label ID="lbl_Message" runat="server" ForeColor="Red" />
        <asp:LinkButton ID="lnk_DisplayError" runat="server" Text="Display Error" Enabled="false" OnClientClick="document.getElementById('Flyout1').style.display='block';return false;" />
        <asp:HiddenField ID="hdn_DeviceSName" runat="server" />
        <asp:HiddenField ID="hdn_DeviceId" runat="server" />
        <asp:HiddenField ID="hdn_LoginEmpName" runat="server" />
        <p><asp:Button ID="btn_AddDevice" runat="server" Text="Add as slaves" /></p>
        <ofl:Flyout ID="Flyout1" runat="server" style="display:none">
            <asp:TextBox ID="lbl_DisplayError" runat="server" TextMode="MultiLine" ReadOnly="true" Rows="5" Columns="80" />
        </ofl:Flyout>
    </form>
</body>
</html>
