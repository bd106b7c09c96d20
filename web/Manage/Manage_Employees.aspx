<%@ Page Language="C#" Inherits="Manage_Employees" %>
<%@ Register TagPrefix="obout" Namespace="Obout.Grid" Assembly="Stubs" %>
<%@ Register TagPrefix="ofl" Namespace="OboutInc.Flyout2" Assembly="Stubs" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Employees</title>
    <script type="text/javascript">
        function setDate(prefix, value) {
            var p = (value || '').split('-');
            if (p.length != 3) return;
            document.getElementById('drp_' + prefix[0]).value = p[0];
            document.getElementById('drp_' + prefix[1]).value = p[1];
            document.getElementById('drp_' + prefix[2]).value = p[2];
        }
        function fillForm(d) {
            document.getElementById('Hdn_EmployeeId').value = d.id || '0';
            document.getElementById('txt_employeeName').value = d.name || '';
            document.getElementById('txt_Employeecode').value = d.code || '';
            document.getElementById('txt_DeviceCode').value = d.devicecode || '';
            document.getElementById('txt_CardNumber').value = d.card || '';
            document.getElementById('txt_EmpDevicePassword').value = d.password || '';
            document.getElementById('chk_DeviceExpiryRule').checked = d.rule == '1';
            setDate(['StartYear', 'Startmonth', 'Startday'], d.start || '2000-01-01');
            setDate(['EndYear', 'EndMonth', 'Endday'], d.end || '2025-01-01');
            document.getElementById('img_BioPic').src = d.photo ? 'data:image/jpeg;base64,' + d.photo : '';
            document.getElementById('tdBioPic').style.display = d.photo ? '' : 'none';
            document.getElementById('EmployeeForm').style.display = 'block';
        }
        function newEmployee() { fillForm({}); }
        function editEmployee(btn) { fillForm(btn.dataset); }
        function saveEmployee() {
            if (document.getElementById('Hdn_EmployeeId').value == '0') Dg_Employee.insert({});
            else Dg_Employee.update({});
        }
        function deleteEmployee(btn) {
            if (!confirm('Delete ' + btn.dataset.name + '?')) return;
            document.getElementById('Hdn_EmployeeId').value = btn.dataset.id;
            Dg_Employee.remove({ EmployeeId: btn.dataset.id, EmployeeCodeInDevice: btn.dataset.devicecode });
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <h3>Employees</h3>
        <asp:Label ID="lblError" runat="server" ForeColor="Red" />
        <obout:Grid ID="Dg_Employee" runat="server" PageSize="50" OnInsertCommand="InsertRecord"
            OnUpdateCommand="InsertRecord" OnDeleteCommand="DeleteRecord" OnRebind="Page_Load">
            <Columns>
                <obout:Column DataField="EmployeeId" HeaderText="Id" Visible="false" />
                <obout:Column DataField="EmployeeCode" HeaderText="Code" />
                <obout:Column DataField="EmployeeName" HeaderText="Name" />
                <obout:Column DataField="EmployeeCodeInDevice" HeaderText="Device Code" />
                <obout:Column DataField="EmployeeRFIDNumber" HeaderText="Card" />
                <obout:Column DataField="DeviceExpiryStartDate" HeaderText="Valid From" TemplateId="TP_ExpiryStartDateFormat" />
                <obout:Column DataField="DeviceExpiryEndDate" HeaderText="Valid To" TemplateId="TP_ExpiryEndDateFormat" />
                <obout:Column DataField="EmployeeId" HeaderText="Fingerprints" TemplateId="tplFPRegisterBtn" />
                <obout:Column DataField="EmployeeId" HeaderText="" TemplateId="tplEditBtn" />
            </Columns>
            <Templates>
                <obout:GridTemplate ID="TP_ExpiryStartDateFormat" runat="server">
                    <Template><%# Container.DataItem["DeviceExpiryRule"].ToString() == "1" ? Container.Value : "" %></Template>
                </obout:GridTemplate>
                <obout:GridTemplate ID="TP_ExpiryEndDateFormat" runat="server">
                    <Template><%# Container.DataItem["DeviceExpiryRule"].ToString() == "1" ? Container.Value : "" %></Template>
                </obout:GridTemplate>
                <obout:GridTemplate ID="tplFPRegisterBtn" runat="server">
                    <Template><a href="RegisterEmployeeFinger.aspx?EmployeeId=<%# Container.DataItem["EmployeeId"] %>&amp;EmployeeName=<%# Server.UrlEncode(Container.DataItem["EmployeeName"].ToString()) %>">Register Finger</a></Template>
                </obout:GridTemplate>
                <obout:GridTemplate ID="tplEditBtn" runat="server">
                    <Template><input type="button" value="Edit" onclick="editEmployee(this)"
                        data-id="<%# Container.DataItem["EmployeeId"] %>"
                        data-name="<%# Server.HtmlEncode(Container.DataItem["EmployeeName"].ToString()) %>"
                        data-code="<%# Server.HtmlEncode(Container.DataItem["EmployeeCode"].ToString()) %>"
                        data-devicecode="<%# Server.HtmlEncode(Container.DataItem["EmployeeCodeInDevice"].ToString()) %>"
                        data-card="<%# Server.HtmlEncode(Container.DataItem["EmployeeRFIDNumber"].ToString()) %>"
                        data-password="<%# Server.HtmlEncode(Container.DataItem["EmployeeDevicePassword"].ToString()) %>"
                        data-rule="<%# Container.DataItem["DeviceExpiryRule"] %>"
                        data-start="<%# Server.HtmlEncode(Container.DataItem["DeviceExpiryStartDate"].ToString()) %>"
                        data-end="<%# Server.HtmlEncode(Container.DataItem["DeviceExpiryEndDate"].ToString()) %>"
                        data-photo="<%# Server.HtmlEncode(Container.DataItem["BIOPhoto1"].ToString()) %>" />
                        <input type="button" value="Delete" onclick="deleteEmployee(this)"
                        data-id="<%# Container.DataItem["EmployeeId"] %>"
                        data-name="<%# Server.HtmlEncode(Container.DataItem["EmployeeName"].ToString()) %>"
                        data-devicecode="<%# Server.HtmlEncode(Container.DataItem["EmployeeCodeInDevice"].ToString()) %>" /></Template>
                </obout:GridTemplate>
            </Templates>
        </obout:Grid>
        <input type="button" value="Add Employee" onclick="newEmployee()" />
        <ofl:Flyout ID="Flyout1" runat="server">
            <div id="EmployeeForm" style="display:none">
                <table>
                    <tr><td>Name</td><td><asp:TextBox ID="txt_employeeName" runat="server" /></td></tr>
                    <tr><td>Code</td><td><asp:TextBox ID="txt_Employeecode" runat="server" /></td></tr>
                    <tr><td>Device Code</td><td><asp:TextBox ID="txt_DeviceCode" runat="server" /></td></tr>
                    <tr><td>Card Number</td><td><asp:TextBox ID="txt_CardNumber" runat="server" /></td></tr>
                    <tr><td>Device Password</td><td><asp:TextBox ID="txt_EmpDevicePassword" runat="server" /></td></tr>
                    <tr><td colspan="2"><asp:CheckBox ID="chk_DeviceExpiryRule" runat="server" Text="Valid only between these dates" /></td></tr>
                    <tr><td>From</td><td><select id="drp_Startday" runat="server"></select>
                        <select id="drp_Startmonth" runat="server"></select>
                        <select id="drp_StartYear" runat="server"></select></td></tr>
                    <tr><td>To</td><td><select id="drp_Endday" runat="server"></select>
                        <select id="drp_EndMonth" runat="server"></select>
                        <select id="drp_EndYear" runat="server"></select></td></tr>
                    <tr id="tdBioPic" runat="server" style="display:none"><td>Picture</td><td><img id="img_BioPic" alt="" src="" /></td></tr>
                </table>
                <asp:HiddenField ID="Hdn_EmployeeId" runat="server" Value="0" />
                <asp:Label ID="Lbl_InvalidError" runat="server" ForeColor="Red" />
                <input type="button" value="Save" onclick="saveEmployee()" />
                <input type="button" value="Cancel" onclick="document.getElementById('EmployeeForm').style.display='none'" />
            </div>
        </ofl:Flyout>
    </form>
</body>
</html>
