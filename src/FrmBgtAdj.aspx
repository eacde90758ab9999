<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.Budget.Web.FrmBgtAdj" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>預算流用</title>
<script type="text/javascript">
  // BtnSearch opens the search dialog; its OK hands back a where fragment (" And ...") and the page searches.
  var searchReady = false;
  function fnCallSearchDialog() {
    if (searchReady) { searchReady = false; return; }
    if (window.event) window.event.preventDefault();
    window.open('FrmSearchBudget.aspx', 'FrmSearchBudget', 'width=720,height=360,resizable=yes');
  }
  function fnSearchBudgetOK(whereTxt) {
    document.getElementById('TBFindSql').value = whereTxt;
    searchReady = true;
    document.getElementById('BtnSearch').click();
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
  <div>
    <asp:Button ID="BtnAdd" runat="server" Text="新增" />
    <asp:Button ID="BtnEdit" runat="server" Text="修改" />
    <asp:Button ID="BtnDelete" runat="server" Text="刪除" />
    <asp:Button ID="BtnSave" runat="server" Text="存檔" />
    <asp:Button ID="BtnCancel" runat="server" Text="取消" />
    <asp:Button ID="BtnSearch" runat="server" Text="查詢" />
    <asp:Button ID="BtnPrint" runat="server" Text="列印" OnClientClick="window.print();" />
    <asp:Button ID="BtnImportGBA" runat="server" Text="匯入" />
    <asp:Button ID="BtnExit" runat="server" Text="離開" OnClientClick="location.href='Login.aspx'; return false;" />
    <asp:Label ID="LBUnitName" runat="server" />
  </div>
  <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="5">
    <SelectedItemStyle BackColor="#FFFFCC" />
    <PagerStyle Mode="NumericPages" />
    <Columns>
      <asp:TemplateColumn />
      <asp:BoundColumn DataField="bgsYear" HeaderText="年度" />
      <asp:BoundColumn DataField="bgsNo" HeaderText="編號" />
      <asp:BoundColumn DataField="bgsDate" HeaderText="日期" DataFormatString="{0:yyyy/MM/dd}" />
      <asp:BoundColumn DataField="bgsTotal" HeaderText="總額" DataFormatString="{0:0}" />
      <asp:ButtonColumn DataTextField="bgsMemo" HeaderText="說明" CommandName="Select" />
    </Columns>
  </asp:DataGrid>
  <div>
    編號 <asp:Label ID="LBBudgetNo" runat="server" />
    經費來源 <asp:DropDownList ID="DDLBgtSource" runat="server" />
    類別 <asp:DropDownList ID="DDLKind" runat="server"><asp:ListItem Value="4">流入流出</asp:ListItem></asp:DropDownList>
    日期 <asp:TextBox ID="TBDate" runat="server" Columns="9" />
    總額 <asp:TextBox ID="TBBudget" runat="server" Columns="12" />
    <asp:CheckBox ID="CBAccPassFlag" runat="server" Text="預算確認" />
  </div>
  <div>
    說明 <asp:TextBox ID="TBMemo" runat="server" Columns="60" />
    <input type="button" id="BtnPhrase" runat="server" value="片語" onclick="fnCallPhraseDialog('TBMemo');" />
    <asp:Button ID="BtnAddDetail" runat="server" Text="新增明細" />
  </div>
  <asp:DataGrid ID="DataGrid2" runat="server" AutoGenerateColumns="False">
    <Columns>
      <asp:TemplateColumn HeaderText="序號"><ItemTemplate><asp:Label ID="LBdgAcvNo" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:BoundColumn DataField="bgtYear" HeaderText="年度" />
      <asp:BoundColumn DataField="bgtNo" HeaderText="編號" />
      <asp:TemplateColumn HeaderText="經費單位"><ItemTemplate><asp:DropDownList ID="DDLdgBgtDepName" runat="server" AutoPostBack="True" OnSelectedIndexChanged="DDLdgBgtDep_SelectedIndexChanged" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="使用單位"><ItemTemplate><asp:DropDownList ID="DDLdgUseDepName" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="工作項目"><ItemTemplate><asp:DropDownList ID="DDLdgWorkUnitName" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="門別"><ItemTemplate><asp:DropDownList ID="DDLdgKind" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="計畫"><ItemTemplate><asp:DropDownList ID="DDLdgPlanName" runat="server" AutoPostBack="True" OnSelectedIndexChanged="DDLdgPlan_SelectedIndexChanged" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="用途別"><ItemTemplate><asp:DropDownList ID="DDLdgOulName" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="金額"><ItemTemplate><asp:TextBox ID="TBdgMoney" runat="server" Columns="10" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="說明"><ItemTemplate><asp:TextBox ID="TBdgMemo" runat="server" Columns="16" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="月分配">
        <ItemTemplate>
          <asp:Button ID="BtnMonthly" runat="server" Text="月分配" CssClass='<%# Container.ItemIndex %>' OnClick="BtnMonthly_Click" />
          <asp:DataList ID="DataList1" runat="server" RepeatColumns="6" RepeatDirection="Horizontal" OnItemDataBound="DataList1_ItemDataBound">
            <ItemTemplate><%# Eval("bgtmMonth") %>月 <asp:TextBox ID="TBMonthMoney" runat="server" Columns="7" Text='<%# string.Format("{0:0}", Convert.ToDecimal(Eval("bgtmMoney")) / intUnitDol) %>' /></ItemTemplate>
          </asp:DataList>
        </ItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="刪除"><ItemTemplate><asp:CheckBox ID="CBdgDel" runat="server" /></ItemTemplate></asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <asp:GridView ID="GridView1" runat="server" />
</form>
</body>
</html>
