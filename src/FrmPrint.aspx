<%@ Page Language="vb" AutoEventWireup="false" Inherits="UI.CarryOver.Web.FrmPrint" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>歲出保留申請表</title>
    <style>.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <div>
            <asp:Label ID="LBAcmYear" runat="server" />
            <asp:Label ID="Label2" runat="server" Text="截止日期" />
            <asp:TextBox ID="TBEDate" runat="server" Width="90px" />
            <asp:Button ID="BtnPrint" runat="server" Text="列印" />
        </div>
    </form>
</body>
</html>
