<%@ Page Language="C#" Inherits="EvalutionPeriod" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Evaluation period</title></head>
<body>
    <form id="form1" runat="server">
        <p>This copy is running in its evaluation period: <asp:Label ID="lbl_Days" runat="server" /> day(s) left.</p>
        <asp:Button ID="btn_Continue" runat="server" Text="Continue" />
    </form>
</body>
</html>
