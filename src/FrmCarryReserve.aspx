<%@ Page Language="vb" AutoEventWireup="false" Inherits="UI.CarryOver.Web.FrmCarryReserve" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>保留數作業</title>
    <style>.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <div>
            年度 <asp:TextBox ID="TBYear" runat="server" Width="50px" AutoPostBack="true" />
            計畫 <asp:DropDownList ID="DDLPlan" runat="server" />
            業務單位 <asp:DropDownList ID="DDLWorkDep" runat="server" />
            科目 <asp:DropDownList ID="DDLOul" runat="server" />
            動支編號 <asp:TextBox ID="TBacmWordNum" runat="server" Width="80px" />
            <asp:Button ID="BtnList" runat="server" Text="列出" />
            <asp:Button ID="BtnSave" runat="server" Text="存檔" />
        </div>
        <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="false">
            <Columns>
                    <asp:TemplateColumn HeaderText="選取／刪除">
                        <ItemTemplate>
                            <asp:CheckBox ID="CBdgSelect" runat="server" />
                            <asp:CheckBox ID="CBDel" runat="server" ToolTip="刪除" />
                        </ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:BoundColumn DataField="acmMarkDate" HeaderText="日期" />
                    <asp:BoundColumn DataField="acmYear" HeaderText="年度" />
                    <asp:BoundColumn DataField="acmWordNum" HeaderText="動支編號" />
                    <asp:BoundColumn DataField="dptName" HeaderText="業務單位" />
                    <asp:BoundColumn DataField="acmMemo" HeaderText="摘要" />
                    <asp:BoundColumn DataField="acvMoney" HeaderText="動支金額" />
                    <asp:BoundColumn DataField="TotalMoneyUnPaid" HeaderText="剩餘金額" />
                    <asp:TemplateColumn HeaderText="保留金額">
                        <ItemTemplate><asp:TextBox ID="TBdgMoney" runat="server" Width="80px" /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:BoundColumn DataField="TotalPaid" HeaderText="已付金額" />
                    <asp:BoundColumn DataField="DoneFlag" HeaderText="DoneFlag" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="acmNo" HeaderText="acmNo" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="acmNo1" HeaderText="acmNo1" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="acmNo2" HeaderText="acmNo2" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="acpPayNo" HeaderText="acpPayNo" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="acvNo" HeaderText="acvNo" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="acvNo1" HeaderText="acvNo1" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="acvNo2" HeaderText="acvNo2" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="acmNoPrv" HeaderText="acmNoPrv" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="acmWorkUserNo" HeaderText="acmWorkUserNo" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="acvPlanCode" HeaderText="計畫" />
                    <asp:BoundColumn DataField="acvOutlayYear" HeaderText="科目年度" />
                    <asp:BoundColumn DataField="acvOutlayCode" HeaderText="科目" />
                    <asp:BoundColumn DataField="acvBgtSourceCode" HeaderText="acvBgtSourceCode" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="acvAccKind" HeaderText="acvAccKind" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="acvBizCode" HeaderText="acvBizCode" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>
