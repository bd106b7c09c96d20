<%@ Page Language="C#" Inherits="Manage_UploadUsersToMultipleDevice" %>
<%@ Register TagPrefix="uc" TagName="header" Src="~/header.ascx" %>
<%@ Register TagPrefix="obout" Namespace="Obout.Grid" Assembly="Stubs" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Upload users to terminals</title></head>
<body>
    <form id="form1" runat="server">
        <uc:header ID="MyHeader" runat="server" />
        <table>
            <tr>
                <td valign="top">
                    <asp:CheckBox ID="Chk_ListEmpWithBioDetails" runat="server" Text="Only employees with templates" AutoPostBack="true" />
                    <obout:Grid ID="Dg_Employees" runat="server" PageSize="50">
                        <Columns>
                            <obout:Column DataField="EmployeeId" HeaderText="Id" Visible="false" />
                            <obout:Column DataField="EmployeeCodeInDevice" HeaderText="Device Code" />
                            <obout:Column DataField="EmployeeName" HeaderText="Name" />
                            <obout:Column DataField="DevicePassword" HeaderText="Password" TemplateId="DevicePassword_Template" />
                            <obout:Column DataField="EmployeeDeviceGroup" HeaderText="Group" />
                            <obout:Column DataField="EmployeeRFIDNumber" HeaderText="Card" />
                            <obout:Column DataField="FPCount" HeaderText="Fingerprints" />
                            <obout:Column DataField="PalmCount" HeaderText="Palms" TemplateId="PalmCount_Template" />
                            <obout:Column DataField="FaceCount" HeaderText="Faces" TemplateId="FaceCount_Template" />
                            <obout:Column DataField="DeviceExpiryRule" HeaderText="Expiry" Visible="false" />
                            <obout:Column DataField="DeviceExpiryStartDate" HeaderText="Valid from" />
                            <obout:Column DataField="DeviceExpiryEndDate" HeaderText="Valid to" />
                            <obout:Column DataField="BIOPhoto1" HeaderText="Picture" Visible="false" />
                            <obout:Column DataField="BIOPhoto2" HeaderText="Picture" Visible="false" />
                        </Columns>
                        <Templates>
                            <obout:GridTemplate ID="DevicePassword_Template" runat="server">
                                <Template><%# Container.Value == "" ? "" : "****" %></Template>
                            </obout:GridTemplate>
                            <obout:GridTemplate ID="PalmCount_Template" runat="server">
                                <Template><%# Container.Value %></Template>
                            </obout:GridTemplate>
                            <obout:GridTemplate ID="FaceCount_Template" runat="server">
                                <Template><%# Container.Value %></Template>
                            </obout:GridTemplate>
                        </Templates>
                    </obout:Grid>
                </td>
                <td id="Td1" runat="server" valign="top">
                    Location: <asp:DropDownList ID="drp_FilterLocation" runat="server" AutoPostBack="true" />
                    <obout:Grid ID="grid_Devices" runat="server" PageSize="50" OnRebind="RebindGrid">
                        <Columns>
                            <obout:Column DataField="DeviceId" HeaderText="Id" Visible="false" />
                            <obout:Column DataField="SerialNumber" HeaderText="Serial Number" />
                            <obout:Column DataField="DeviceSName" HeaderText="Short Name" />
                            <obout:Column DataField="DeviceLocation" HeaderText="Location" />
                            <obout:Column DataField="FaceDeviceType" HeaderText="Face Device Type" />
                            <obout:Column DataField="MasterId" HeaderText="MasterId" Visible="false" />
                            <obout:Column DataField="LastPing" HeaderText="Last Ping" TemplateId="LastPing_Template" />
                            <obout:Column DataField="DeviceStatus" HeaderText="Status" TemplateId="DeviceStatus_Template" />
                        </Columns>
                        <Templates>
                            <obout:GridTemplate ID="LastPing_Template" runat="server">
                                <Template><%# Container.Value == "" ? "Never" : Container.Value %></Template>
                            </obout:GridTemplate>
                            <obout:GridTemplate ID="DeviceStatus_Template" runat="server">
                                <Template><span class="<%# Container.Value %>"><%# Container.Value %></span></Template>
                            </obout:GridTemplate>
                        </Templates>
                    </obout:Grid>
                </td>
            </tr>
        </table>
        <p>
            Group: <asp:DropDownList ID="drp_ToGroup" runat="server"><asp:ListItem Text="1" /><asp:ListItem Text="2" /><asp:ListItem Text="3" /></asp:DropDownList>
            Verification: <asp:DropDownList ID="ddl_Verification" runat="server">
                <asp:ListItem Value="0" Text="Terminal default" /><asp:ListItem Value="1" Text="Fingerprint" />
                <asp:ListItem Value="2" Text="Card" /><asp:ListItem Value="3" Text="Password" /></asp:DropDownList>
        </p>
        <p>
            <asp:CheckBox ID="Chk_UserInfo" runat="server" Text="User" Checked="true" Enabled="false" />
            <asp:CheckBox ID="chk_Card" runat="server" Text="Card" />
            <asp:CheckBox ID="chk_Password" runat="server" Text="Password" />
            <asp:CheckBox ID="chk_UserPic" runat="server" Text="Picture" />
            <asp:CheckBox ID="chk_FingerPrints" runat="server" Text="Fingerprints" />
            <asp:CheckBox ID="chk_Palms" runat="server" Text="Palms" />
            <asp:CheckBox ID="chk_Face" runat="server" Text="Faces" />
        </p>
        <asp:Button ID="btn_Upload" runat="server" Text="Upload" />
    </form>
</body>
</html>
