<%@ Page Language="C#" AutoEventWireup="false" Inherits="Manage_DeviceList" %>
<%@ Register TagPrefix="uc" TagName="header" Src="~/header.ascx" %>
<%@ Register TagPrefix="obout" Namespace="Obout.Grid" Assembly="Stubs" %>
<%@ Register TagPrefix="owd" Namespace="OboutInc.Window" Assembly="Stubs" %>
<%@ Register TagPrefix="oem" Namespace="OboutInc.EasyMenu_Pro" Assembly="Stubs" %>
<%@ Register TagPrefix="ofl" Namespace="OboutInc.Flyout2" Assembly="Stubs" %>
<%@ Register TagPrefix="obc" Namespace="OboutInc.Combobox" Assembly="Stubs" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Terminals</title>
    <script type="text/javascript">
        function el(id) { return document.getElementById(id); }
        var directions = { "in": "In Device", "out": "Out Device", "altinout": "Alternate In/Out Device", "inout": "System Direction(In/Out) Device" };
        function deviceType() {
            var r = document.querySelector('#rbtn_DeviceType input:checked');
            return r ? r.value : '';
        }
        function NewDevice() {
            el('form1').reset();
            el('Hdn_DeviceId').value = '0';
            el('Hdn_SerialNumber').value = '';
            el('Hdn_DeviceName').value = '';
        }
        function EditDevice(a) {
            var d = a.dataset;
            el('Hdn_DeviceId').value = d.id;
            el('Hdn_SerialNumber').value = d.serial;
            el('Hdn_DeviceName').value = d.sname;
            el('txt_DeviceFName').value = d.fname;
            el('txt_DeviceShortName').value = d.sname;
            el('txt_SerialNo').value = d.serial;
            el('drp_ConnectionType').value = d.conn;
            el('txt_IpAddress').value = d.ip;
            el('drp_Location').value = d.loc;
            el('txt_TimeZone').value = d.tz;
            el('txt_TimeOut').value = d.timeout;
            el('drp_DeviceDiretion').value = directions[d.dir] || '';
            el('drp_FaceDeviceType').value = d.face;
            var r = document.querySelector('#rbtn_DeviceType input[value="' + d.type + '"]');
            if (r) r.checked = true;
            el('txt_DeviceActivationCode').value = d.code;
            return false;
        }
        function SaveDevice() {
            if (el('txt_SerialNo').value.trim() == '' || el('txt_DeviceShortName').value.trim() == '') {
                el('Lbl_InvalidError').innerHTML = 'Please enter the short name and the serial number.';
                return false;
            }
            var record = { Location: el('drp_Location').value, ShiftType: deviceType(), DeviceActivationCode: el('txt_DeviceActivationCode').value };
            if (el('Hdn_DeviceId').value == '0') grid_Devices.insert(record); else grid_Devices.update(record);
            return false;
        }
        function DeleteDevice(id, name) {
            if (!confirm('Delete device ' + name + '?')) return false;
            el('Hdn_DeviceId').value = id;
            grid_Devices.remove({ DeviceId: id });
            return false;
        }
        function OpenCommand(ddl) {
            var cmd = ddl.value;
            ddl.selectedIndex = 0;
            if (cmd == '') return;
            el('hidSelectedCommand').value = cmd;
            var wnd = cmd == 'Enroll User FP' ? 'WndEnrollUser' : 'WndClearLogs';
            el('HiddenSelectedCommandWindow').value = wnd;
            if (wnd == 'WndClearLogs') el('Label3').innerHTML = cmd;
            window[wnd].Open();
        }
        function OpenSettings(setting) {
            el('hdn_DeviceComm').value = setting;
            el('lbl_ChangeName').innerHTML = setting;
            el('HiddenSelectedCommandWindow').value = 'Wnd_ChangeDeviceDetails';
            Wnd_ChangeDeviceDetails.Open();
            return false;
        }
        function OnlyOne(ev, other) { var t = ev.target; if (t.type == 'checkbox' && t.checked) el(other).checked = false; }
        var refreshTimer = null;
        function AutoRefresh(ddl) {
            if (refreshTimer) clearInterval(refreshTimer);
            refreshTimer = ddl.value == '0' ? null : setInterval(function () { grid_Devices.refresh(); }, ddl.value * 1000);
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <uc:header ID="MyHeader" runat="server" />
        <div class="toolbar">
            Auto refresh:
            <asp:DropDownList ID="ddlAutoRefresh" runat="server" onchange="AutoRefresh(this)">
                <asp:ListItem Value="0" Text="Off" />
                <asp:ListItem Value="30" Text="30 seconds" />
                <asp:ListItem Value="60" Text="1 minute" />
                <asp:ListItem Value="300" Text="5 minutes" />
            </asp:DropDownList>
            Location: <asp:DropDownList ID="drp_FilterLocation" runat="server" AutoPostBack="true" />
            Page size: <asp:TextBox ID="txtPageSize" runat="server" Text="10" Columns="3" onchange="grid_Devices.refresh()" />
            Command:
            <asp:DropDownList ID="ddlCommand" runat="server" onchange="OpenCommand(this)">
                <asp:ListItem Value="" Text="Select command" />
                <asp:ListItem Text="Clear Logs From Device" />
                <asp:ListItem Text="Reset Transaction Stamp" />
                <asp:ListItem Text="Reset OpStamp" />
                <asp:ListItem Text="Reset AttPhoto Stamp" />
                <asp:ListItem Text="Restart Device" />
                <asp:ListItem Text="Unlock Door" />
                <asp:ListItem Text="Upload Users To Device" />
                <asp:ListItem Text="Delete Users From Device" />
                <asp:ListItem Text="Block Users From Device" />
                <asp:ListItem Text="UnBlock Users From Device" />
                <asp:ListItem Text="Enroll User FP" />
            </asp:DropDownList>
        </div>

        <oem:EasyMenu ID="EasyMenu1" runat="server" CssClass="menu">
            <oem:MenuItem ID="menuItem4" runat="server"><a id="btn_ClearLogsFromDevice" runat="server" href="#" onserverclick="btn_ClearLogsFromDevice_onserverclick">Clear Logs</a></oem:MenuItem>
            <oem:MenuSeparator ID="menuSeparator2" runat="server" />
            <oem:MenuItem ID="btn_ChangeIpAddress" runat="server">Settings:
                <a href="#" onclick="return OpenSettings('Ip Address')">Ip Address</a>
                <a href="#" onclick="return OpenSettings('SubnetMask')">SubnetMask</a>
                <a href="#" onclick="return OpenSettings('GateWay')">GateWay</a>
                <a href="#" onclick="return OpenSettings('Card Key')">Card Key</a>
                <a href="#" onclick="return OpenSettings('WebServerIP')">WebServerIP</a>
                <a href="#" onclick="return OpenSettings('WebServerPort')">WebServerPort</a></oem:MenuItem>
            <oem:MenuSeparator ID="menuSeparator3" runat="server" />
            <oem:MenuItem ID="menuItem3" runat="server"><a id="btn_ResetTransactionStamp" runat="server" href="#" onserverclick="btn_ResetTransactionStamp_onserverclick">Reset Transaction Stamp</a></oem:MenuItem>
            <oem:MenuSeparator ID="menuSeparator4" runat="server" />
            <oem:MenuItem ID="menuItem5" runat="server"><a id="btn_ResetOpStamp" runat="server" href="#" onserverclick="btn_ResetOpStamp_onserverclick">Reset OpStamp</a></oem:MenuItem>
            <oem:MenuSeparator ID="menuSeparator5" runat="server" />
            <oem:MenuItem ID="menuItem6" runat="server"><a id="A1" runat="server" href="#" onserverclick="btn_ClearAdminPrivilege_onserverclick">Clear Admin Privilege</a></oem:MenuItem>
            <oem:MenuSeparator ID="menuSeparator6" runat="server" />
            <oem:MenuItem ID="menuItem7" runat="server"><a id="btn_UnlockDoor" runat="server" href="#" onserverclick="btn_UnlockDoor_onserverclick">Unlock Door</a></oem:MenuItem>
            <oem:MenuSeparator ID="menuSeparator7" runat="server" />
            <oem:MenuItem ID="menuItem8" runat="server"><a id="btn_RestartDevice" runat="server" href="#" onserverclick="btn_RestartDevice_onserverclick">Restart Device</a></oem:MenuItem>
            <oem:MenuSeparator ID="menuSeparator8" runat="server" />
            <oem:MenuItem ID="menuItem9" runat="server"><a href="#" onclick="el('hidSelectedCommand').value='Enroll User FP';el('HiddenSelectedCommandWindow').value='WndEnrollUser';WndEnrollUser.Open();return false;">Enroll User FP</a></oem:MenuItem>
            <oem:MenuSeparator ID="menuSeparator9" runat="server" />
            <oem:MenuItem ID="menuItem11" runat="server"><a id="A2" runat="server" href="#" onserverclick="btn_UploadUsersToDevice_onserverclick">Upload Users To Device</a></oem:MenuItem>
            <oem:MenuSeparator ID="menuSeparator11" runat="server" />
            <oem:MenuItem ID="menuItem12" runat="server"><a id="A3" runat="server" href="#" onserverclick="btn_DeleteUsersFromDevice_onserverclick">Delete Users From Device</a></oem:MenuItem>
            <oem:MenuSeparator ID="menuSeparator13" runat="server" />
            <oem:MenuItem ID="menuItem13" runat="server"><a id="A4" runat="server" href="#" onserverclick="btn_BlockUsersFromDevice_onserverclick">Block Users From Device</a></oem:MenuItem>
            <oem:MenuItem ID="menuItem14" runat="server"><a id="A5" runat="server" href="#" onserverclick="btn_UnblockUsersFromDevice_onserverclick">Unblock Users From Device</a></oem:MenuItem>
        </oem:EasyMenu>

        <obout:Grid ID="grid_Devices" runat="server" PageSize="10" OnInsertCommand="InsertRecord"
            OnUpdateCommand="InsertRecord" OnDeleteCommand="DeleteRecord" OnRebind="RebindGrid">
            <Columns>
                <obout:Column DataField="DeviceId" HeaderText="Id" Visible="false" />
                <obout:Column DataField="SerialNumber" HeaderText="SerialNumber" Visible="false" />
                <obout:Column DataField="MasterId" HeaderText="MasterId" Visible="false" />
                <obout:Column DataField="DeviceFName" HeaderText="Device Name" />
                <obout:Column DataField="DeviceSName" HeaderText="Short Name" />
                <obout:Column DataField="SerialNumber1" HeaderText="Serial Number" />
                <obout:Column DataField="IpAddress" HeaderText="Ip Address" />
                <obout:Column DataField="DeviceLocation" HeaderText="Location" />
                <obout:Column DataField="FaceDeviceType" HeaderText="Face Device Type" />
                <obout:Column DataField="TimeOut" HeaderText="Time Out" />
                <obout:Column DataField="LastPing" HeaderText="Last Ping" TemplateId="LastPing_Template" />
                <obout:Column DataField="DeviceStatus" HeaderText="Status" TemplateId="DeviceStatus_Template" />
                <obout:Column HeaderText="Edit" TemplateId="tplEditBtn" />
                <obout:Column HeaderText="Delete" TemplateId="tplDeleteBtn" />
                <obout:Column HeaderText="Slaves" TemplateId="tplAddBtn" />
                <obout:Column HeaderText="View Slaves" TemplateId="tplViewUsersInDeviceBtn" />
            </Columns>
            <Templates>
                <obout:GridTemplate ID="LastPing_Template" runat="server">
                    <Template><%# Container.Value == "" ? "Never" : Container.Value %></Template>
                </obout:GridTemplate>
                <obout:GridTemplate ID="DeviceStatus_Template" runat="server">
                    <Template><span class="<%# Container.Value %>"><%# Container.Value %></span></Template>
                </obout:GridTemplate>
                <obout:GridTemplate ID="tplEditBtn" runat="server">
                    <Template><a href="#" onclick="return EditDevice(this)" data-id="<%# Container.DataItem["DeviceId"] %>"
                        data-fname="<%# Server.HtmlEncode((string)Container.DataItem["DeviceFName"]) %>"
                        data-sname="<%# Server.HtmlEncode((string)Container.DataItem["DeviceSName"]) %>"
                        data-serial="<%# Server.HtmlEncode((string)Container.DataItem["SerialNumber"]) %>"
                        data-conn="<%# Server.HtmlEncode((string)Container.DataItem["ConnectionType"]) %>"
                        data-ip="<%# Server.HtmlEncode((string)Container.DataItem["IpAddress"]) %>"
                        data-loc="<%# Server.HtmlEncode((string)Container.DataItem["DeviceLocation"]) %>"
                        data-tz="<%# Server.HtmlEncode((string)Container.DataItem["TimeZone"]) %>"
                        data-timeout="<%# Server.HtmlEncode((string)Container.DataItem["TimeOut"]) %>"
                        data-dir="<%# Server.HtmlEncode((string)Container.DataItem["DeviceDirection"]) %>"
                        data-face="<%# Server.HtmlEncode((string)Container.DataItem["FaceDeviceType"]) %>"
                        data-type="<%# Server.HtmlEncode((string)Container.DataItem["DeviceType"]) %>"
                        data-code="<%# Server.HtmlEncode((string)Container.DataItem["DeviceActivationCode"]) %>">Edit</a></Template>
                </obout:GridTemplate>
                <obout:GridTemplate ID="tplDeleteBtn" runat="server">
                    <Template><a href="#" onclick="return DeleteDevice('<%# Container.DataItem["DeviceId"] %>', this.dataset.name)" data-name="<%# Server.HtmlEncode((string)Container.DataItem["DeviceSName"]) %>">Delete</a></Template>
                </obout:GridTemplate>
                <obout:GridTemplate ID="tplAddBtn" runat="server">
                    <Template><a href="AddSlaveDevices.aspx?DeviceSName=<%# Server.UrlEncode((string)Container.DataItem["DeviceSName"]) %>&amp;DeviceId=<%# Container.DataItem["DeviceId"] %>">Add Slaves</a></Template>
                </obout:GridTemplate>
                <obout:GridTemplate ID="tplViewUsersInDeviceBtn" runat="server">
                    <Template><a href="ViewSlaveDeviceList.aspx?DeviceSName=<%# Server.UrlEncode((string)Container.DataItem["DeviceSName"]) %>&amp;DeviceId=<%# Container.DataItem["DeviceId"] %>">View Slaves</a></Template>
                </obout:GridTemplate>
            </Templates>
        </obout:Grid>

        <ofl:Flyout ID="Flyout1" runat="server" CssClass="deviceform">
            <h3>Terminal</h3>
            <table>
                <tr><td>Full name</td><td><asp:TextBox ID="txt_DeviceFName" runat="server" /></td></tr>
                <tr><td>Short name</td><td><asp:TextBox ID="txt_DeviceShortName" runat="server" /></td></tr>
                <tr><td>Serial number</td><td><asp:TextBox ID="txt_SerialNo" runat="server" /></td></tr>
                <tr><td>Connection type</td><td><select id="drp_ConnectionType" runat="server">
                    <option>Tcp/IP</option><option>RS232/485</option><option>USB</option></select></td></tr>
                <tr><td>IP address</td><td><asp:TextBox ID="txt_IpAddress" runat="server" /></td></tr>
                <tr><td>Location</td><td><obc:Combobox ID="drp_Location" runat="server" /></td></tr>
                <tr><td>Time zone</td><td><asp:TextBox ID="txt_TimeZone" runat="server" /></td></tr>
                <tr><td>Time-out (seconds)</td><td><asp:TextBox ID="txt_TimeOut" runat="server" /></td></tr>
                <tr><td>Direction</td><td><select id="drp_DeviceDiretion" runat="server">
                    <option>In Device</option><option>Out Device</option><option>Alternate In/Out Device</option><option>System Direction(In/Out) Device</option></select></td></tr>
                <tr><td>Face device type</td><td><select id="drp_FaceDeviceType" runat="server">
                    <option>None</option><option>Android</option><option>FaceTMP</option></select></td></tr>
                <tr><td>Device type</td><td><asp:RadioButtonList ID="rbtn_DeviceType" runat="server" RepeatDirection="Horizontal">
                    <asp:ListItem Text="Attendance" Selected="True" /><asp:ListItem Text="Access Control" /></asp:RadioButtonList></td></tr>
                <tr><td>Activation code</td><td><asp:TextBox ID="txt_DeviceActivationCode" runat="server" /></td></tr>
            </table>
            <asp:Label ID="Lbl_InvalidError" runat="server" ForeColor="Red" />
            <asp:HiddenField ID="Hdn_DeviceId" runat="server" Value="0" />
            <asp:HiddenField ID="Hdn_SerialNumber" runat="server" />
            <asp:HiddenField ID="Hdn_DeviceName" runat="server" />
            <input type="button" value="New" onclick="NewDevice()" />
            <input type="button" value="Save" onclick="SaveDevice()" />
        </ofl:Flyout>

        <owd:Window ID="Wnd_ChangeDeviceDetails" runat="server" Title="Change device settings">
            <asp:Label ID="lbl_ChangeName" runat="server" Text="Ip Address" />
            <asp:TextBox ID="txt_ChangeIpAddress" runat="server" />
            <asp:HiddenField ID="hdn_DeviceComm" runat="server" Value="Ip Address" /><br />
            <asp:CheckBox ID="chkSelected1" runat="server" Text="Selected devices" onclick="OnlyOne(event,'chkAll1')" />
            <asp:CheckBox ID="chkAll1" runat="server" Text="All devices" onclick="OnlyOne(event,'chkSelected1')" /><br />
            <asp:Button ID="btn_SaveChange" runat="server" Text="Save" />
            <input type="button" value="Cancel" onclick="Wnd_ChangeDeviceDetails.Close()" />
            <asp:Label ID="lbl_Error" runat="server" ForeColor="Red" />
        </owd:Window>

        <owd:Window ID="WndClearLogs" runat="server" Title="Device command">
            <asp:Label ID="Label3" runat="server" /><br />
            <asp:CheckBox ID="chkSelected" runat="server" Text="Selected devices" onclick="OnlyOne(event,'chkAll')" />
            <asp:CheckBox ID="chkAll" runat="server" Text="All devices" onclick="OnlyOne(event,'chkSelected')" /><br />
            <asp:Button ID="btnOk" runat="server" Text="OK" />
            <input type="button" value="Cancel" onclick="WndClearLogs.Close()" />
        </owd:Window>

        <owd:Window ID="WndEnrollUser" runat="server" Title="Enroll user finger">
            <asp:Label ID="Label2" runat="server" Text="Select one device, then enter the user's code and finger." /><br />
            Device code: <asp:TextBox ID="txtDeviceCode" runat="server" /><br />
            Finger id (0-9): <asp:TextBox ID="txtFingerId" runat="server" /><br />
            <asp:CheckBox ID="chkOverwrite" runat="server" Text="Overwrite" /><br />
            <asp:Button ID="btnEnrollOk" runat="server" Text="OK" />
            <input type="button" value="Cancel" onclick="WndEnrollUser.Close()" />
        </owd:Window>

        <asp:HiddenField ID="hidSelectedCommand" runat="server" />
        <asp:HiddenField ID="HiddenSelectedCommandWindow" runat="server" />
        <asp:Button ID="btnClearGridSelection" runat="server" Text="Clear selection" />
    </form>
</body>
</html>
