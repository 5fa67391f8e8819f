<%@ Page Language="vb" AutoEventWireup="false" Inherits="UI.CarryOver.Web.FrmCarryOver" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>結轉作業</title>
    <style>.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <div>
            <asp:Label ID="Label1" runat="server" Text="年度" />
            <asp:TextBox ID="TBYear" runat="server" Width="50px" />
            <asp:Label ID="Label2" runat="server" Text="下年度科目年度" />
            <asp:TextBox ID="TBNextYear" runat="server" Width="50px" />
            計畫 <asp:DropDownList ID="DDLPlan" runat="server" />
            業務單位 <asp:DropDownList ID="DDLWorkDep" runat="server" />
            科目 <asp:DropDownList ID="DDLOul" runat="server" />
            動支編號 <asp:TextBox ID="TBacmWordNum" runat="server" Width="80px" />
            <asp:Button ID="BtnList" runat="server" Text="列出" />
            <asp:Button ID="BtnCarryNext" runat="server" Text="結轉至下年度" />
            <asp:Button ID="BtnPrint" runat="server" Text="列印" UseSubmitBehavior="false" OnClientClick="window.open('FrmPrint.aspx?MenuID=103'); return false;" />
        </div>
        <div>
            動支金額合計 <asp:Label ID="LBVisaTotal" runat="server" Text="0" />
            剩餘金額合計 <asp:Label ID="LBVisaLeftTotal" runat="server" Text="0" />
        </div>
        <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="false">
            <Columns>
                    <asp:TemplateColumn HeaderText="選取">
                        <ItemTemplate><asp:CheckBox ID="CBdgSelect" runat="server" /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:TemplateColumn HeaderText="保留原因">
                        <ItemTemplate><asp:TextBox ID="TBReason" runat="server" Text='<%# Eval("acmReason") %>' /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:BoundColumn DataField="acmMarkDate" HeaderText="日期" />
                    <asp:BoundColumn DataField="acmyear" HeaderText="年度" />
                    <asp:BoundColumn DataField="acmWordNum" HeaderText="動支編號" />
                    <asp:BoundColumn DataField="dptName" HeaderText="業務單位" />
                    <asp:BoundColumn DataField="acmMemo" HeaderText="摘要" />
                    <asp:BoundColumn DataField="acvMoney" HeaderText="動支金額" />
                    <asp:BoundColumn DataField="TotalMoneyUnPaid" HeaderText="剩餘金額" />
                    <asp:BoundColumn DataField="TotalTempPayLeft" HeaderText="暫付未沖" />
                    <asp:BoundColumn DataField="acmReason" HeaderText="保留原因" />
                    <asp:BoundColumn DataField="DoneFlag" HeaderText="DoneFlag" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="acmNo" HeaderText="acmNo" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="acmNo1" HeaderText="acmNo1" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
            </Columns>
        </asp:DataGrid>
        <div>
            <asp:CheckBoxList ID="CBLOutlay" runat="server" RepeatDirection="Horizontal" />
            <asp:Button ID="BtnDelete" runat="server" Text="刪除" />
            下年度合計 <asp:Label ID="LBCarryTotal" runat="server" Text="0" />
        </div>
        <asp:DataGrid ID="DataGrid2" runat="server" AutoGenerateColumns="false">
            <Columns>
                    <asp:TemplateColumn HeaderText="選取">
                        <ItemTemplate><asp:CheckBox ID="CBdgSelect2" runat="server" /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:TemplateColumn HeaderText="" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid"><ItemTemplate></ItemTemplate></asp:TemplateColumn>
                    <asp:BoundColumn DataField="acmMarkDate" HeaderText="日期" />
                    <asp:BoundColumn DataField="acmyear" HeaderText="年度" />
                    <asp:BoundColumn DataField="acmWordNum" HeaderText="動支編號" />
                    <asp:BoundColumn DataField="dptName" HeaderText="業務單位" />
                    <asp:BoundColumn DataField="acmMemo" HeaderText="摘要" />
                    <asp:BoundColumn DataField="acvMoney" HeaderText="動支金額" />
                    <asp:BoundColumn DataField="TotalMoneyUnPaid" HeaderText="剩餘金額" />
                    <asp:BoundColumn DataField="TotalTempPayLeft" HeaderText="暫付未沖" />
                    <asp:BoundColumn DataField="acmReason" HeaderText="保留原因" />
                    <asp:BoundColumn DataField="DoneFlag" HeaderText="DoneFlag" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="acmNo" HeaderText="acmNo" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="acmNo1" HeaderText="acmNo1" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="acvNo" HeaderText="acvNo" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="PayCount" HeaderText="PayCount" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="acmNo2" HeaderText="acmNo2" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="acvNo1" HeaderText="acvNo1" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="acmBgtYear" HeaderText="acmBgtYear" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="acmBgtAcmNo" HeaderText="acmBgtAcmNo" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>
