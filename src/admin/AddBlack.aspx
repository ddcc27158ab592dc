<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.AddBlack" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>黑名单添加</title></head>
<body>
  <form id="form1" runat="server">
    <table>
      <tr><td>账号</td><td><asp:TextBox ID="TextBoxzh" runat="server" /></td></tr>
      <tr><td>机器码</td><td><asp:TextBox ID="TextBoxjqm" runat="server" /></td></tr>
      <tr><td>IP</td><td><asp:TextBox ID="TextBoxip" runat="server" /></td></tr>
      <tr><td>备注</td><td><asp:TextBox ID="TextBoxbz" runat="server" /></td></tr>
      <tr><td>软件</td><td><asp:DropDownList ID="DropDownListrj" runat="server" /></td></tr>
      <tr><td></td><td><asp:Button ID="ButtonServe" runat="server" Text="保存" /></td></tr>
    </table>
  </form>
</body>
</html>
