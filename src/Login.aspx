<%-- Stand-in for the system's sign-in (see Login.aspx.vb). --%>
<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.Budget.Web.Login" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>登入</title></head>
<body>
<form id="form1" runat="server">
  使用者 <asp:DropDownList ID="DDLUser" runat="server" />
  年度 <asp:TextBox ID="TBYear" runat="server" Columns="4" />
  月份 <asp:TextBox ID="TBMonth" runat="server" Columns="2" />
  <asp:Button ID="BtnLogin" runat="server" Text="登入" />
  <asp:Repeater ID="RptMenu" runat="server">
    <HeaderTemplate><ul id="menu"></HeaderTemplate>
    <ItemTemplate><li><a href="<%# Eval("mnuLink") %>"><%# Eval("mnuName") %></a></li></ItemTemplate>
    <FooterTemplate></ul></FooterTemplate>
  </asp:Repeater>
</form>
</body>
</html>
