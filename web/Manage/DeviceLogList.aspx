<%@ Page Language="C#" Inherits="Manage_DeviceLogList" %>
<%@ Register TagPrefix="obout" Namespace="Obout.Grid" Assembly="Stubs" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>Attendance logs</title></head>
<body>
    <form id="form1" runat="server">
        <table>
            <tr>
                <td>Terminal</td><td><asp:DropDownList ID="drp_Devices" runat="server" /></td>
                <td>Year</td><td><asp:TextBox ID="txtYear" runat="server" Columns="4" MaxLength="4" AutoPostBack="true" /></td>
                <td>Month</td>
                <td><asp:DropDownList ID="ddlMonth" runat="server" AutoPostBack="true">
                    <asp:ListItem Value="1" Text="January" /><asp:ListItem Value="2" Text="February" />
                    <asp:ListItem Value="3" Text="March" /><asp:ListItem Value="4" Text="April" />
                    <asp:ListItem Value="5" Text="May" /><asp:ListItem Value="6" Text="June" />
                    <asp:ListItem Value="7" Text="July" /><asp:ListItem Value="8" Text="August" />
                    <asp:ListItem Value="9" Text="September" /><asp:ListItem Value="10" Text="October" />
                    <asp:ListItem Value="11" Text="November" /><asp:ListItem Value="12" Text="December" />
                </asp:DropDownList></td>
                <td>From</td><td><asp:DropDownList ID="ddlFromDate" runat="server" /></td>
                <td>To</td><td><asp:DropDownList ID="ddlToDate" runat="server" /></td>
                <td><asp:Button ID="btnGo" runat="server" Text="Go" /></td>
                <td><asp:Button ID="btnLogsWithTemp" runat="server" Text="Logs with temperature and mask" /></td>
            </tr>
        </table>
        <asp:Label ID="lblError" runat="server" ForeColor="Red" />
        <obout:Grid ID="Dg_DeviceLogs1" runat="server" PageSize="50">
            <Columns>
                <obout:Column DataField="DeviceLogId" HeaderText="Id" Visible="false" />
                <obout:Column DataField="DownloadDate" HeaderText="Download Date" />
                <obout:Column DataField="DeviceId" HeaderText="Terminal Id" Visible="false" />
                <obout:Column DataField="UserId" HeaderText="User Id" />
                <obout:Column DataField="LogDate" HeaderText="Log Date" />
                <obout:Column DataField="DeviceSName" HeaderText="Terminal" />
                <obout:Column DataField="DeviceSNo" HeaderText="Serial Number" />
                <obout:Column DataField="C4" HeaderText="Attendance State" />
                <obout:Column DataField="C5" HeaderText="Verification Mode" />
                <obout:Column DataField="FileName" HeaderText="Photo" TemplateId="tplViewPhoto" />
            </Columns>
            <Templates>
                <obout:GridTemplate ID="tplViewPhoto" runat="server">
                    <Template><%# Convert.ToString(Container.Value) == "" ? "" : "<a href=\"ViewAttendancePhoto.aspx?TableName=" + Container.DataItem["TableName"] + "&amp;Id=" + Container.DataItem["DeviceLogId"] + "\" target=\"_blank\">View</a>" %></Template>
                </obout:GridTemplate>
            </Templates>
        </obout:Grid>
    </form>
</body>
</html>
