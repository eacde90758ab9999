<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.Budget.Web.FrmSortBudget" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>預算查詢</title>
<script type="text/javascript">
// Builds the where fragment of the chosen conditions into the opener's TBFindSql and runs its search.
function fnOK() {
  var q = function (s) { return "'" + String(s).replace(/'/g, "''") + "'"; };
  var dep = document.getElementById('DDLDep').value, plan = document.getElementById('DDLPlan').value;
  var oul = document.getElementById('DDLOutlay').value, name = document.getElementById('TBPlanName').value;
  var sql = '';
  if (dep != '') sql += " and bgtDepCode=" + q(dep);
  if (plan.indexOf(':') > 0) sql += " and bgtOutlayYear=" + parseInt(plan, 10) + " and bgtPlanCode like " + q(plan.split(':')[1] + '%');
  if (oul.indexOf(':') > 0) sql += " and bgtOutlayCode like " + q(oul.split(':')[1] + '%');
  if (name != '') sql += " and bgtPlanCode in (select plnPlanCode from codPlanCode where plnPlanName like " + q('%' + name + '%') + ")";
  window.opener.document.getElementById('TBFindSql').value = sql;
  window.opener.__doPostBack('BtnSearch', '');
  window.close();
}
</script>
</head>
<body>
<form id="form1" runat="server">
  <table>
    <tr><td>經費單位</td><td><asp:DropDownList ID="DDLDep" runat="server" AutoPostBack="True" /></td></tr>
    <tr><td>計畫</td><td><asp:DropDownList ID="DDLPlan" runat="server" AutoPostBack="True" /></td></tr>
    <tr style="<%= ShowFlag %>"><td>用途別</td><td><asp:DropDownList ID="DDLOutlay" runat="server" /></td></tr>
    <tr><td><asp:Label ID="Label1" runat="server" Text="計畫名稱" /></td><td><asp:TextBox ID="TBPlanName" runat="server" Columns="30" /></td></tr>
  </table>
  <input type="button" id="Button1" runat="server" value="確定" onclick="fnOK();" />
  <input type="button" value="取消" onclick="window.close();" />
</form>
</body>
</html>
