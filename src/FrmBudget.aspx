<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.Budget.Web.FrmBudget" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>預算編列</title>
<style>.hid { display: none; }</style>
<script type="text/javascript">
// The search dialog puts its choices into TBFindSql and runs the search (FrmSortBudget.aspx).
function fnCallSearchDialog() {
  window.open('FrmSortBudget.aspx?ShowType=<%= strShowType %>&mod=<%= strModFlag %>', 'SortBudget', 'width=640,height=260,resizable=yes');
}
function fnMonthBoxes() { return document.querySelectorAll('input[id*="TBMonthMoney"]'); }
function fnNum(s) { var n = parseFloat(String(s).replace(/,/g, '')); return isNaN(n) ? 0 : n; }
// Spreads the budget box over the months in equal parts, each part put on the first month of its period
// (1 part: the whole year, 2: half-years, 4: seasons, 12: every month); the remainder goes to the last part.
function fnSpread(parts) {
  var tb = fnMonthBoxes(), total = Math.round(fnNum(document.getElementById('TBBudget').value));
  var step = 12 / parts, part = Math.floor(total / parts);
  for (var i = 0; i < tb.length; i++) tb[i].value = 0;
  for (var p = 0; p < parts && p * step < tb.length; p++) tb[p * step].value = (p == parts - 1) ? total - part * (parts - 1) : part;
  fnTotalUp();
}
// Totals the months into the total box and the budget box.
function fnTotalUp() {
  var tb = fnMonthBoxes(), sum = 0;
  for (var i = 0; i < tb.length; i++) sum += fnNum(tb[i].value);
  document.getElementById('TBTotal').value = sum;
  var bgt = document.getElementById('TBBudget');
  if (!bgt.disabled) bgt.value = sum;
}
// Phrase entry for memo boxes: the phrase list belongs to another application, so the phrase is typed in.
function fnCallPhraseDialog(id) {
  var t = prompt('片語', '');
  if (t) document.getElementById(id).value += t;
}
</script>
</head>
<body>
<form id="form1" runat="server">
  <input type="hidden" id="TBFindSql" runat="server" />
  <input type="hidden" id="TBOrderTxt" runat="server" />
  <div>
    <asp:Button ID="BtnAdd" runat="server" Text="新增" />
    <asp:Button ID="BtnEdit" runat="server" Text="修改" />
    <asp:Button ID="BtnDelete" runat="server" Text="刪除" />
    <asp:Button ID="BtnSave" runat="server" Text="存檔" />
    <asp:Button ID="BtnCancel" runat="server" Text="取消" />
    <asp:Button ID="BtnSearch" runat="server" Text="查詢" />
    <asp:CheckBox ID="CBClear" runat="server" Text="保留上筆輸入" />
    <asp:DropDownList ID="DDLRpt" runat="server" />
    <asp:DropDownList ID="DDLPassKind" runat="server">
      <asp:ListItem Value="2" Text="全部" />
      <asp:ListItem Value="1" Text="已審核" />
      <asp:ListItem Value="0" Text="未審核" />
    </asp:DropDownList>
    <asp:Button ID="BtnPrint" runat="server" Text="列印" />
    <asp:Button ID="BtnShowBgt" runat="server" Text="預算執行情形" />
    <asp:Label ID="LBUnitName" runat="server" />
  </div>
  <table>
    <tr>
      <td>編號</td><td><asp:Label ID="LBBgtNo" runat="server" /> 年度 <asp:TextBox ID="tb_year" runat="server" Columns="4" ReadOnly="True" /></td>
      <td>種類</td><td><asp:DropDownList ID="DDLKind" runat="server" /></td>
      <td><asp:CheckBox ID="CBAccount" runat="server" Text="會計室審核" /></td>
    </tr>
    <tr>
      <td>經費單位</td><td><asp:DropDownList ID="DDLDep" runat="server" AutoPostBack="True" /></td>
      <td>承辦單位</td><td><asp:DropDownList ID="DDLWorkDep" runat="server" /></td>
      <td>業務類別 <asp:DropDownList ID="DDLBiz" runat="server" /></td>
    </tr>
    <tr>
      <td>經費來源</td><td><asp:DropDownList ID="DDLBgtSource" runat="server" /> 轉入流用數 <asp:TextBox ID="TBBgtSourCnt" runat="server" Columns="10" /></td>
      <td>門別</td><td><asp:DropDownList ID="DDLAccKind" runat="server" /></td>
      <td>預算類別 <asp:DropDownList ID="DDLBgtKindSet" runat="server">
        <asp:ListItem Value="" Text="......" />
        <asp:ListItem Value="1" Text="應付歲出款" />
        <asp:ListItem Value="2" Text="保留數準備" />
      </asp:DropDownList></td>
    </tr>
    <tr>
      <td>計畫年度</td><td><asp:DropDownList ID="DDLOulYear" runat="server" AutoPostBack="True" /></td>
      <td>計畫</td><td><asp:DropDownList ID="DDLPlan" runat="server" AutoPostBack="True" /></td>
      <td>用途別 <asp:DropDownList ID="DDLOutlay" runat="server" /></td>
    </tr>
    <tr>
      <td>日期</td><td><asp:TextBox ID="TBDate" runat="server" Columns="10" /><ComponentArt:Calendar ID="UCDate" runat="server" /></td>
      <td>預算數</td><td><asp:TextBox ID="TBBudget" runat="server" Columns="14" /></td>
      <td><asp:CheckBox ID="CBUP" runat="server" Text="獨立編列" /></td>
    </tr>
    <tr>
      <td>說明</td><td colspan="4"><asp:TextBox ID="TBMemo" runat="server" Columns="60" /> <input type="button" id="BtnPhrase" runat="server" value="片語" onclick="fnCallPhraseDialog('TBMemo');" /></td>
    </tr>
  </table>
  <div>
    <asp:Button ID="BtnAddDetail" runat="server" Text="預算分配" />
    <input type="button" id="BtnWholeYear" runat="server" value="全年" onclick="fnSpread(1);" />
    <input type="button" id="BtnHalfYear" runat="server" value="半年" onclick="fnSpread(2);" />
    <input type="button" id="BtnSeason" runat="server" value="季" onclick="fnSpread(4);" />
    <input type="button" id="BtnMonth" runat="server" value="月" onclick="fnSpread(12);" />
    <input type="button" id="BtnMonthTotalUp" runat="server" value="月合計" onclick="fnTotalUp();" />
    合計 <asp:TextBox ID="TBTotal" runat="server" Columns="14" ReadOnly="True" />
  </div>
  <asp:DataList ID="DataList1" runat="server" RepeatColumns="6" RepeatDirection="Horizontal">
    <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "bgtmMonth") %>月 <asp:TextBox ID="TBMonthMoney" runat="server" Columns="10" Text='<%# DataBinder.Eval(Container.DataItem, "bgtmMoney") %>' /></ItemTemplate>
  </asp:DataList>
  <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10" AllowSorting="True">
    <PagerStyle Mode="NumericPages" />
    <Columns>
      <asp:TemplateColumn HeaderText="選取">
        <ItemTemplate><asp:CheckBox ID="CBdgSelect" runat="server" AutoPostBack="True" CssClass='<%# Container.ItemIndex %>' OnCheckedChanged="CBdgSelect_CheckedChanged" /></ItemTemplate>
      </asp:TemplateColumn>
      <asp:BoundColumn DataField="bgtNo" SortExpression="bgtNo" HeaderText="編號" />
      <asp:BoundColumn DataField="bgtYear" SortExpression="bgtYear" HeaderText="年度" />
      <asp:BoundColumn DataField="depName" SortExpression="DepName" HeaderText="經費單位" />
      <asp:BoundColumn DataField="PlanName" SortExpression="PlanName" HeaderText="計畫" />
      <asp:BoundColumn DataField="oulName" SortExpression="OulName" HeaderText="用途別" />
      <asp:BoundColumn DataField="bgtMoney" SortExpression="bgtMoney" HeaderText="預算數" />
      <asp:BoundColumn DataField="bgtDate" SortExpression="bgtDate" HeaderText="日期" DataFormatString="{0:yyyy/MM/dd}" />
      <asp:BoundColumn DataField="bgtMemo" SortExpression="bgtMemo" HeaderText="說明" />
      <asp:BoundColumn DataField="bgtPlanCode" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
      <asp:BoundColumn DataField="bgtOutlayYear" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
      <asp:BoundColumn DataField="bgtOutlayCode" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
      <asp:BoundColumn DataField="bgtDepCode" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
    </Columns>
  </asp:DataGrid>
</form>
</body>
</html>
