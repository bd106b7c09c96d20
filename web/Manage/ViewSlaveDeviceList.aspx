<%@ Page Language="C#" Inherits="Manage_ViewSlaveDeviceList" %>
<%@ Register TagPrefix="uc" TagName="header" Src="~/header.ascx" %>
<%@ Register TagPrefix="obout" Namespace="Obout.Grid" Assembly="Stubs" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Slave terminals</title>
    <script type="text/javascript">
        function DeleteSlave(id) {
            document.getElementById('hdn_DeleteDeviceId').value = id;
            grid_Devices.remove({ DeviceId: id });
            return false;
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <uc:header ID="MyHeader" runat="server" />
        <p>Slaves of <asp:Label ID="lbl_DeviceName" runat="server" /></p>
        <obout:Grid ID="grid_Devices" runat="server" PageSize="50" OnDeleteCommand="DeleteRecord" OnRebind="RebindGrid">
            <Columns>
                <obout:Column DataField="DeviceId" HeaderText="Id" Visible="false" />
                <obout:Column DataField="DeviceSName" HeaderText="Short Name" TemplateId="tplDeviceName" />
                <obout:Column DataField="SerialNumber" HeaderText="Serial Number" />
                <obout:Column DataField="DeviceLocation" HeaderText="Location" />
                <obout:Column DataField="TimeOut" HeaderText="Time Out" />
                <obout:Column DataField="LastPing" HeaderText="Last Ping" TemplateId="LastPing_Template" />
                <obout:Column DataField="DeviceStatus" HeaderText="Status" TemplateId="DeviceStatus_Template" />
                <obout:Column HeaderText="Delete" TemplateId="tplAddBtn" />
            </Columns>
            <Templates>
                <obout:GridTemplate ID="tplDeviceName" runat="server">
                    <Template><%# Server.HtmlEncode(Container.Value) %></Template>
                </obout:GridTemplate>
                <obout:GridTemplate ID="LastPing_Template" runat="server">
                    <Template><%# Container.Value == "" ? "Never" : Container.Value %></Template>
                </obout:GridTemplate>
                <obout:GridTemplate ID="DeviceStatus_Template" runat="server">
                    <Template><span class="<%# Container.Value %>"><%# Container.Value %></span></Template>
                </obout:GridTemplate>
                <obout:GridTemplate ID="tplAddBtn" runat="server">
                    <Template><a href="#" onclick="return DeleteSlave('<%# Container.DataItem["DeviceId"] %>')">Delete</a></Template>
                </obout:GridTemplate>
            </Templates>
        </obout:Grid>
        <asp:Label ID="Lbl_InvalidError" runat="server" ForeColor="Red" />
        <asp:HiddenField ID="hdn_DeviceSName" runat="server" />
        <asp:HiddenField ID="hdn_DeviceId" runat="server" />
        <asp:HiddenField ID="hdn_DeleteDeviceId" runat="server" />
        <asp:HiddenField ID="hdn_LoginEmpName" runat="server" />
    </form>
</body>
</html>
