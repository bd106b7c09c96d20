<%@ Page Language="C#" Inherits="Manage_DeleteUsersFromDevice" %>
<%@ Register TagPrefix="uc" TagName="header" Src="~/header.ascx" %>
<%@ Register TagPrefix="obout" Namespace="Obout.Grid" Assembly="Stubs" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Delete users from terminals</title></head>
<body>
    <form id="form1" runat="server">
        <uc:header ID="MyHeader" runat="server" />
        <p>Terminals: <%= Server.HtmlEncode(Request.QueryString["DeviceName"]) %></p>
        <obout:Grid ID="Dg_Employees" runat="server" PageSize="50">
            <Columns>
                <obout:Column DataField="EmployeeId" HeaderText="Id" Visible="false" />
                <obout:Column DataField="EmployeeCodeInDevice" HeaderText="Device Code" />
                <obout:Column DataField="EmployeeName" HeaderText="Name" />
                <obout:Column DataField="DevicePassword" HeaderText="Password" TemplateId="DevicePassword_Template" />
                <obout:Column DataField="EmployeeDeviceGroup" HeaderText="Group" />
                <obout:Column DataField="EmployeeRFIDNumber" HeaderText="Card" />
            </Columns>
            <Templates>
                <obout:GridTemplate ID="DevicePassword_Template" runat="server">
                    <Template><%# Container.Value == "" ? "" : "****" %></Template>
                </obout:GridTemplate>
            </Templates>
        </obout:Grid>
        <asp:Button ID="btn_Delete" runat="server" Text="Delete from terminals" />
    </form>
</body>
</html>
