<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.Budget.Web.FrmCarryFun" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>保留及結轉</title></head>
<body>
<form id="form1" runat="server">
  <div>
    <asp:Label ID="Label1" runat="server" Text="年度" /> <asp:TextBox ID="TBYear" runat="server" Columns="4" />
    <span style="<%= strShowFlag %>"><asp:Label ID="Label2" runat="server" Text="結轉至年度" /> <asp:TextBox ID="TBNextYear" runat="server" Columns="4" /></span>
    簽証編號 <asp:TextBox ID="TBacmWordNum" runat="server" Columns="10" />
    預算單位 <asp:DropDownList ID="DDLBgtDep" runat="server" />
    執行單位 <asp:DropDownList ID="DDLWorkDep" runat="server" />
    計畫 <asp:DropDownList ID="DDLPlan" runat="server" />
    科目 <asp:DropDownList ID="DDLOul" runat="server" />
  </div>
  <div>
    <asp:Button ID="BtnList" runat="server" Text="查詢" />
    <asp:Button ID="BtnCarryNext" runat="server" />
    <asp:Button ID="BtnPrint" runat="server" Text="列印" OnClientClick="window.print(); return false;" />
    簽證合計 <asp:Label ID="LBVisaTotal" runat="server" />
    未付合計 <asp:Label ID="LBVisaLeftTotal" runat="server" />
  </div>
  <div style="<%= strShowFlag %>">
    <asp:CheckBoxList ID="CBLOutlay" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow" />
  </div>
  <div style="height:<%= strGrid1Height %>; overflow:auto">
    <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False">
      <Columns>
        <asp:TemplateColumn HeaderText="保留">
          <ItemTemplate><asp:CheckBox ID="CBdgSelect" runat="server" /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="刪除保留">
          <ItemTemplate><asp:CheckBox ID="CBDel" runat="server" /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="年度">
          <ItemTemplate>
            <asp:Label ID="LBdgAcmYear" runat="server" Text='<%# Eval("AcmYear") %>' />
            <asp:Label ID="LBdgAcmNo" runat="server" Visible="False" Text='<%# Eval("acmNo") %>' />
            <asp:Label ID="LBdgAcmNoPrv" runat="server" Visible="False" Text='<%# Eval("acmNoPrv") %>' />
            <asp:Label ID="LBdgAcmNo1" runat="server" Visible="False" Text='<%# Eval("acmNo1") %>' />
            <asp:Label ID="LBdgAcmNo2" runat="server" Visible="False" Text='<%# Eval("acmNo2") %>' />
            <asp:Label ID="LBdgAcvNo" runat="server" Visible="False" Text='<%# Eval("acvNo") %>' />
            <asp:Label ID="LBdgAcvNo1" runat="server" Visible="False" Text='<%# Eval("acvNo1") %>' />
            <asp:Label ID="LBdgAcvNo2" runat="server" Visible="False" Text='<%# Eval("acvNo2") %>' />
            <asp:Label ID="LBdgAcvPlanCode" runat="server" Visible="False" Text='<%# Eval("acvPlanCode") %>' />
            <asp:Label ID="LBdgAcvOutlayYear" runat="server" Visible="False" Text='<%# Eval("acvOutlayYear") %>' />
            <asp:Label ID="LBdgAcvOutlayCode" runat="server" Visible="False" Text='<%# Eval("acvOutlayCode") %>' />
            <asp:Label ID="LBdgAcvBgtSourceCode" runat="server" Visible="False" Text='<%# Eval("acvBgtSourceCode") %>' />
            <asp:Label ID="LBdgAcvAccKind" runat="server" Visible="False" Text='<%# Eval("acvAccKind") %>' />
            <asp:Label ID="LBdgAcvBizCode" runat="server" Visible="False" Text='<%# Eval("acvBizCode") %>' />
            <asp:Label ID="LBdgResPayNo" runat="server" Visible="False" Text='<%# Eval("ResPayNo") %>' />
            <asp:Label ID="LBdgBgtDepCode" runat="server" Visible="False" Text='<%# Eval("AcmBgtUnitNo") %>' />
            <asp:Label ID="LBdgDoneFlag" runat="server" Visible="False" Text='<%# Eval("DoneFlag") %>' />
          </ItemTemplate>
        </asp:TemplateColumn>
        <asp:BoundColumn DataField="WorkDepName" HeaderText="執行單位" />
        <asp:BoundColumn DataField="acmMarkDate" HeaderText="日期" DataFormatString="{0:yyyy/MM/dd}" />
        <asp:BoundColumn DataField="acmMemo" HeaderText="摘要" />
        <asp:BoundColumn DataField="acmWordNum" HeaderText="簽証編號" />
        <asp:BoundColumn DataField="acvOutlayCode" HeaderText="科目" />
        <asp:BoundColumn DataField="acvMoney" HeaderText="簽證金額" DataFormatString="{0:#,0}" />
        <asp:TemplateColumn HeaderText="未付餘額">
          <ItemTemplate><asp:Label ID="LBdgTotalMoneyUnPaid" runat="server" Text='<%# Eval("TotalMoneyUnPaid", "{0:#,0}") %>' /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="應付歲出款">
          <ItemTemplate><asp:TextBox ID="TBdgMoney0" runat="server" Columns="10" Text='<%# Eval("應付歲出款", "{0:0}") %>' /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="保留數準備">
          <ItemTemplate><asp:TextBox ID="TBdgMoney1" runat="server" Columns="10" Text='<%# Eval("保留數準備", "{0:0}") %>' /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:BoundColumn DataField="保留調整數" HeaderText="保留調整數" DataFormatString="{0:#,0}" />
        <asp:TemplateColumn HeaderText="結轉原因">
          <ItemTemplate><asp:TextBox ID="TBReason" runat="server" Columns="20" Text='<%# Eval("acmReason") %>' /></ItemTemplate>
        </asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>
  </div>
  <div style="<%= strShowFlag %>">
    <asp:Button ID="BtnDelete" runat="server" Text="刪除結轉" />
    結轉合計 <asp:Label ID="LBCarryTotal" runat="server" />
    <asp:DataGrid ID="DataGrid2" runat="server" AutoGenerateColumns="False">
      <Columns>
        <asp:TemplateColumn HeaderText="刪除">
          <ItemTemplate><asp:CheckBox ID="CBdgSelect2" runat="server" /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="年度">
          <ItemTemplate><asp:Label ID="LBdgAcmYear" runat="server" Text='<%# Eval("AcmYear") %>' /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:BoundColumn DataField="acmMarkDate" HeaderText="日期" DataFormatString="{0:yyyy/MM/dd}" />
        <asp:TemplateColumn HeaderText="簽証編號">
          <ItemTemplate><asp:Label ID="LBdgAcmWordNum" runat="server" Text='<%# Eval("acmWordNum") %>' ToolTip='<%# Eval("acmBgtAcmNo") %>' /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:BoundColumn DataField="WorkDepName" HeaderText="執行單位" />
        <asp:BoundColumn DataField="acmMemo" HeaderText="摘要" />
        <asp:BoundColumn DataField="acvMoney" HeaderText="簽證金額" DataFormatString="{0:#,0}" />
        <asp:BoundColumn DataField="TotalMoneyUnPaid" HeaderText="未付餘額" DataFormatString="{0:#,0}" />
        <asp:BoundColumn DataField="acmReason" HeaderText="結轉原因" />
        <asp:TemplateColumn HeaderText="付款筆數">
          <ItemTemplate><asp:Label ID="LBdgPayCnt" runat="server" Text='<%# Eval("PayCnt") %>' /></ItemTemplate>
        </asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>
  </div>
</form>
</body>
</html>
