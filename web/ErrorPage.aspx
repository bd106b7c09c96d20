<%@ Page Language="C#" Inherits="ErrorPage" %>
<!DOCTYPE html>
<html>
<head><title>Error</title></head>
<body>
    <form id="form1" runat="server">
        <p>An error occurred. <asp:LinkButton ID="lnlLogin" runat="server" Text="Sign in again" PostBackUrl="~/Default.aspx" /></p>
        <asp:LinkButton ID="DetailLinkButton" runat="server" Text="Show Details" />
        <asp:Panel ID="MessagePanel" runat="server" Visible="false">
            <asp:TextBox ID="MessageTextBox" runat="server" TextMode="MultiLine" Rows="10" Columns="100" ReadOnly="true" />
        </asp:Panel>
    </form>
</body>
</html>
