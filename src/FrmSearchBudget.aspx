<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.Budget.Web.FrmSearchBudget" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>查詢預算流用</title>
<script type="text/javascript">
  // Builds the where fragment for the adjustment list of the opener (bgtBudgetSet S): set filters, and
  // line filters as "a line of the set matches" (bgtBudget B). List values "codeYear:code" give the code.
  function fnVal(id) { return document.getElementById(id).value; }
  function fnQuote(v) { return "'" + v.replace(/'/g, "''") + "'"; }
  function fnCode(id) { var v = fnVal(id); return v.substring(v.indexOf(':') + 1); }
  function fnOK() {
    var s = '', b = '', n;
    n = parseInt(fnVal('TBbgsNo'), 10);
    if (!isNaN(n)) s += ' And S.bgsNo=' + n;
    if (fnVal('DDLBgtSource') != '') s += ' And S.bgsBgtSourceCode=' + fnQuote(fnVal('DDLBgtSource'));
    if (fnVal('TBMemo') != '') s += ' And S.bgsMemo Like ' + fnQuote('%' + fnVal('TBMemo') + '%');
    if (fnVal('DDLAccKind') != '') b += ' And B.bgtAccKind=' + fnQuote(fnVal('DDLAccKind'));
    if (fnVal('DDLBgtDep') != '') b += ' And B.bgtDepCode=' + fnQuote(fnVal('DDLBgtDep'));
    if (fnVal('DDLWorkDep') != '') b += ' And IsNull(B.bgtWorkUnitNo,B.bgtDepCode)=' + fnQuote(fnVal('DDLWorkDep'));
    if (fnVal('DDLWorkUnit') != '') b += ' And B.bgtBizCode=' + fnQuote(fnCode('DDLWorkUnit'));
    if (fnVal('DDLPlan') != '') b += ' And B.bgtPlanCode=' + fnQuote(fnCode('DDLPlan'));
    if (fnVal('DDLOul') != '') b += ' And B.bgtOutlayCode=' + fnQuote(fnCode('DDLOul'));
    n = parseFloat(fnVal('TBMoney').replace(/,/g, ''));
    if (!isNaN(n)) b += ' And B.bgtMoney=' + n;
    if (b != '') s += ' And Exists (Select * From bgtBudget B Where B.bgtYear=S.bgsYear And B.bgsNo=S.bgsNo' + b + ')';
    window.opener.fnSearchBudgetOK(s);
    window.close();
  }
</script>
</head>
<body>
<form id="form1" runat="server">
  <table>
    <tr><td>編號</td><td><asp:TextBox ID="TBbgsNo" runat="server" Columns="6" /></td>
        <td>經費來源</td><td><asp:DropDownList ID="DDLBgtSource" runat="server" /></td></tr>
    <tr><td>門別</td><td><asp:DropDownList ID="DDLAccKind" runat="server" /></td>
        <td>工作項目</td><td><asp:DropDownList ID="DDLWorkUnit" runat="server" /></td></tr>
    <tr><td>經費單位</td><td><asp:DropDownList ID="DDLBgtDep" runat="server" /></td>
        <td>使用單位</td><td><asp:DropDownList ID="DDLWorkDep" runat="server" /></td></tr>
    <tr><td>計畫</td><td><asp:DropDownList ID="DDLPlan" runat="server" AutoPostBack="True" /></td>
        <td>用途別</td><td><asp:DropDownList ID="DDLOul" runat="server" /></td></tr>
    <tr><td>金額</td><td><asp:TextBox ID="TBMoney" runat="server" Columns="12" /></td>
        <td>說明</td><td><asp:TextBox ID="TBMemo" runat="server" Columns="30" /></td></tr>
  </table>
  <input type="button" id="BtnOK" runat="server" value="確定" onclick="fnOK(); return false;" />
  <input type="button" value="取消" onclick="window.close();" />
</form>
</body>
</html>
