<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.Budget.Web.FrmCarryOver" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>預算結轉下年度</title></head>
<body>
<form id="form1" runat="server">
  <div>
    年度 <asp:TextBox ID="TBYear" runat="server" Columns="4" />
    請購單位 <asp:DropDownList ID="DDLWorkDep" runat="server" />
    計畫 <asp:DropDownList ID="DDLPlan" runat="server" />
    用途別 <asp:DropDownList ID="DDLOul" runat="server" />
    動支編號 <asp:TextBox ID="TBacmWordNum" runat="server" Columns="12" />
    <asp:Button ID="BtnList" runat="server" Text="查詢" />
  </div>
  <div>
    <asp:Label ID="Label1" runat="server" Text="結轉計畫(一級)" />
    <asp:CheckBoxList ID="CBLOutlay" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow" />
    <asp:Label ID="Label2" runat="server" Text="結轉年度" />
    <asp:TextBox ID="TBNextYear" runat="server" Columns="4" />
    <asp:Button ID="BtnCarryNext" runat="server" Text="結轉下年度" />
    <asp:Button ID="BtnPrint" runat="server" Text="列印" OnClientClick="window.print(); return false;" />
  </div>
  <div>
    簽證金額合計 <asp:Label ID="LBVisaTotal" runat="server" />
    未付餘額合計 <asp:Label ID="LBVisaLeftTotal" runat="server" />
  </div>
  <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False">
    <Columns>
      <asp:TemplateColumn HeaderText="結轉">
        <ItemTemplate><asp:CheckBox ID="CBdgSelect" runat="server" /></ItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="結轉原因">
        <ItemTemplate><asp:TextBox ID="TBReason" runat="server" Text='<%# Eval("acmReason") %>' /></ItemTemplate>
      </asp:TemplateColumn>
      <asp:BoundColumn DataField="acmMarkDate" HeaderText="日期" DataFormatString="{0:yyyy/MM/dd}" />
      <asp:BoundColumn DataField="acmyear" HeaderText="年度" />
      <asp:BoundColumn DataField="acmWordNum" HeaderText="動支編號" />
      <asp:BoundColumn DataField="dptName" HeaderText="單位" />
      <asp:BoundColumn DataField="acmMemo" HeaderText="摘要" />
      <asp:BoundColumn DataField="acvMoney" HeaderText="簽證金額" DataFormatString="{0:#,##0}" />
      <asp:BoundColumn DataField="TotalTruePaid" HeaderText="已付金額" DataFormatString="{0:#,##0}" />
      <asp:BoundColumn DataField="TotalTempPayLeft" HeaderText="暫付未沖" DataFormatString="{0:#,##0}" />
      <asp:BoundColumn DataField="TotalMoneyUnPaid" HeaderText="未付餘額" DataFormatString="{0:#,##0}" />
      <asp:BoundColumn DataField="DoneFlag" HeaderText="已結轉" />
      <asp:BoundColumn DataField="acmNo" HeaderText="動支號" />
      <asp:BoundColumn DataField="acmNo1" HeaderText="分號" />
      <asp:BoundColumn DataField="acvNo" HeaderText="簽證號" />
    </Columns>
  </asp:DataGrid>
  <div>
    <asp:Button ID="BtnDelete" runat="server" Text="刪除結轉" />
    下年度結轉金額合計 <asp:Label ID="LBCarryTotal" runat="server" />
  </div>
  <asp:DataGrid ID="DataGrid2" runat="server" AutoGenerateColumns="False">
    <Columns>
      <asp:TemplateColumn HeaderText="刪除">
        <ItemTemplate><asp:CheckBox ID="CBdgSelect2" runat="server" /></ItemTemplate>
      </asp:TemplateColumn>
      <asp:BoundColumn DataField="acmReason" HeaderText="結轉原因" />
      <asp:BoundColumn DataField="acmMarkDate" HeaderText="日期" DataFormatString="{0:yyyy/MM/dd}" />
      <asp:BoundColumn DataField="acmyear" HeaderText="年度" />
      <asp:BoundColumn DataField="acmWordNum" HeaderText="動支編號" />
      <asp:BoundColumn DataField="dptName" HeaderText="單位" />
      <asp:BoundColumn DataField="acmMemo" HeaderText="摘要" />
      <asp:BoundColumn DataField="acvMoney" HeaderText="結轉金額" DataFormatString="{0:#,##0}" />
      <asp:BoundColumn DataField="TotalTruePaid" HeaderText="已付金額" DataFormatString="{0:#,##0}" />
      <asp:BoundColumn DataField="TotalTempPaid" HeaderText="暫付金額" DataFormatString="{0:#,##0}" />
      <asp:BoundColumn DataField="TotalTempPayLeft" HeaderText="暫付未沖" DataFormatString="{0:#,##0}" />
      <asp:BoundColumn DataField="TotalMoneyUnPaid" HeaderText="未付餘額" DataFormatString="{0:#,##0}" />
      <asp:BoundColumn DataField="acmNo" HeaderText="動支號" />
      <asp:BoundColumn DataField="acmNo1" HeaderText="分號" />
      <asp:BoundColumn DataField="acvNo" HeaderText="簽證號" />
      <asp:BoundColumn DataField="PayCount" HeaderText="付款筆數" />
      <asp:BoundColumn DataField="acmBgtYear" HeaderText="原年度" />
      <asp:BoundColumn DataField="acmNo2" HeaderText="次分號" />
      <asp:BoundColumn DataField="acvNo1" HeaderText="簽證分號" />
      <asp:BoundColumn DataField="acmBgtAcmNo" HeaderText="原動支號" />
    </Columns>
  </asp:DataGrid>
</form>
</body>
</html>
