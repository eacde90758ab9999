<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.Budget.Web.FrmSortBudget" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>預算查詢</title>
<script type="text/javascript">
// Hands the chosen conditions to the opener's TBFindSql as name=value pairs and runs its search;
// the opener puts each value into its query as a parameter.
function fnOK() {
  var v = function (id) { return encodeURIComponent(document.getElementById(id).value); };
  window.opener.document.getElementById('TBFindSql').value = 'dep=' + v('DDLDep') + '&plan=' + v('DDLPlan') + '&oul=' + v('DDLOutlay') + '&name=' + v('TBPlanName');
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
