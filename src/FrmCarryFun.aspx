<%@ Page Language="vb" AutoEventWireup="false" Inherits="UI.CarryOver.Web.FrmCarryFun" %>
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
            預算單位 <asp:DropDownList ID="DDLBgtDep" runat="server" />
            科目 <asp:DropDownList ID="DDLOul" runat="server" />
            動支編號 <asp:TextBox ID="TBacmWordNum" runat="server" Width="80px" />
            <asp:Button ID="BtnList" runat="server" Text="列出" />
            <asp:Button ID="BtnCarryNext" runat="server" Text="結轉至下年度" />
            <asp:Button ID="BtnDelReserve" runat="server" Text="刪除保留" />
            <asp:Button ID="BtnPrint" runat="server" Text="列印" UseSubmitBehavior="false" OnClientClick="window.open('FrmPrint.aspx?MenuID=103'); return false;" />
        </div>
        <div>
            動支金額合計 <asp:Label ID="LBVisaTotal" runat="server" Text="0" />
            剩餘金額合計 <asp:Label ID="LBVisaLeftTotal" runat="server" Text="0" />
        </div>
        <div style="height:<%= strGrid1Height %>; overflow:auto">
            <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="false">
                <Columns>
                    <asp:TemplateColumn HeaderText="選取">
                        <ItemTemplate>
                            <asp:CheckBox ID="CBdgSelect" runat="server" />
                            <asp:CheckBox ID="CBDel" runat="server" ToolTip="刪除" />
                        </ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:TemplateColumn HeaderText="動支編號">
                        <ItemTemplate>
                            <asp:Label ID="LBdgAcmWordNum" runat="server" Text='<%# Eval("acmWordNum") %>' />
                            <span class="hid">
                                <asp:Label ID="LBdgAcmYear" runat="server" Text='<%# Eval("acmYear") %>' />
                                <asp:Label ID="LBdgAcmNo" runat="server" Text='<%# Eval("acmNo") %>' />
                                <asp:Label ID="LBdgAcmNoPrv" runat="server" Text='<%# Eval("acmNoPrv") %>' />
                                <asp:Label ID="LBdgAcmNo1" runat="server" Text='<%# Eval("acmNo1") %>' />
                                <asp:Label ID="LBdgAcmNo2" runat="server" Text='<%# Eval("acmNo2") %>' />
                                <asp:Label ID="LBdgAcvNo" runat="server" Text='<%# Eval("acvNo") %>' />
                                <asp:Label ID="LBdgAcvNo1" runat="server" Text='<%# Eval("acvNo1") %>' />
                                <asp:Label ID="LBdgAcvNo2" runat="server" Text='<%# Eval("acvNo2") %>' />
                                <asp:Label ID="LBdgAcpPayYear" runat="server" Text='<%# Eval("acpPayYear") %>' />
                                <asp:Label ID="LBdgAcpPayNo" runat="server" Text='<%# Eval("acpPayNo") %>' />
                                <asp:Label ID="LBdgAcvSubNo" runat="server" Text='<%# Eval("acvSubNo") %>' />
                                <asp:Label ID="LBdgResPayNo" runat="server" Text='<%# Eval("ResPayNo") %>' />
                                <asp:Label ID="LBdgResPayNo1" runat="server" Text='<%# Eval("ResPayNo1") %>' />
                                <asp:Label ID="LBdgDoneFlag" runat="server" Text='<%# Eval("DoneFlag") %>' />
                                <asp:Label ID="LBdgBgtDepCode" runat="server" Text='<%# Eval("AcmBgtUnitNo") %>' />
                                <asp:Label ID="LBdgAcvBgtDepCode" runat="server" Text='<%# Eval("acvBgtDepCode") %>' />
                            </span>
                        </ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:TemplateColumn HeaderText="日期">
                        <ItemTemplate><asp:Label ID="LBdgAcmMarkDate" runat="server" Text='<%# Eval("acmMarkDate") %>' /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:TemplateColumn HeaderText="計畫／科目">
                        <ItemTemplate>
                            <asp:Label ID="LBdgAcvPlanCode" runat="server" Text='<%# Eval("acvPlanCode") %>' />
                            <asp:Label ID="LBdgAcvOutlayYear" runat="server" Text='<%# Eval("acvOutlayYear") %>' />
                            <asp:Label ID="LBdgAcvOutlayCode" runat="server" Text='<%# Eval("acvOutlayCode") %>' />
                            <span class="hid">
                                <asp:Label ID="LBdgAcvBgtSourceCode" runat="server" Text='<%# Eval("acvBgtSourceCode") %>' />
                                <asp:Label ID="LBdgAcvAccKind" runat="server" Text='<%# Eval("acvAccKind") %>' />
                                <asp:Label ID="LBdgAcvBizCode" runat="server" Text='<%# Eval("acvBizCode") %>' />
                            </span>
                        </ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:BoundColumn DataField="acmMemo" HeaderText="摘要" />
                    <asp:BoundColumn DataField="acvMoney" HeaderText="動支金額" DataFormatString="{0:#,##0}" />
                    <asp:TemplateColumn HeaderText="剩餘金額">
                        <ItemTemplate><asp:Label ID="LBdgTotalMoneyUnPaid" runat="server" Text='<%# Eval("TotalMoneyUnPaid", "{0:#,##0}") %>' /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:TemplateColumn HeaderText="保留數">
                        <ItemTemplate><asp:TextBox ID="TBdgReserveMoney" runat="server" Width="80px" Text='<%# Eval("保留數準備") %>' /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:TemplateColumn HeaderText="歲出應付款">
                        <ItemTemplate><asp:TextBox ID="TBdgPayableMoney" runat="server" Width="80px" Text='<%# Eval("歲出應付款") %>' /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:TemplateColumn HeaderText="釋放">
                        <ItemTemplate><asp:TextBox ID="TBdgAdjustMoney" runat="server" Width="80px" Text='<%# Eval("結轉釋放預算") %>' /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:TemplateColumn HeaderText="保留原因">
                        <ItemTemplate><asp:TextBox ID="TBReason" runat="server" Text='<%# Eval("acmReason") %>' /></ItemTemplate>
                    </asp:TemplateColumn>
                </Columns>
            </asp:DataGrid>
        </div>
        <div style="<%= strShowFlag %>">
            <asp:CheckBoxList ID="CBLOutlay" runat="server" RepeatDirection="Horizontal" />
            <asp:Button ID="BtnDelete" runat="server" Text="刪除" />
            下年度合計 <asp:Label ID="LBCarryTotal" runat="server" Text="0" />
            <asp:DataGrid ID="DataGrid2" runat="server" AutoGenerateColumns="false">
                <Columns>
                    <asp:TemplateColumn HeaderText="選取">
                        <ItemTemplate><asp:CheckBox ID="CBdgSelect2" runat="server" /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:TemplateColumn HeaderText="動支編號">
                        <ItemTemplate>
                            <asp:Label ID="LBdgAcmWordNum" runat="server" Text='<%# Eval("acmWordNum") %>' ToolTip='<%# Eval("acmBgtAcmNo") %>' />
                            <span class="hid">
                                <asp:Label ID="LBdgAcmYear" runat="server" Text='<%# Eval("acmYear") %>' />
                                <asp:Label ID="LBdgAcmNo" runat="server" Text='<%# Eval("acmNo") %>' />
                                <asp:Label ID="LBdgPayCnt" runat="server" Text='<%# Eval("PayCnt") %>' />
                            </span>
                        </ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:BoundColumn DataField="acmMarkDate" HeaderText="日期" />
                    <asp:BoundColumn DataField="acmMemo" HeaderText="摘要" />
                    <asp:BoundColumn DataField="acvPlanCode" HeaderText="計畫" />
                    <asp:BoundColumn DataField="acvOutlayCode" HeaderText="科目" />
                    <asp:BoundColumn DataField="acvMoney" HeaderText="金額" DataFormatString="{0:#,##0}" />
                    <asp:BoundColumn DataField="acmReason" HeaderText="保留原因" />
                </Columns>
            </asp:DataGrid>
        </div>
    </form>
</body>
</html>
