<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Login" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>登录</title></head>
<body>
  <form id="form1" runat="server">
    <table>
      <tr><td>账号</td><td><asp:TextBox ID="TextBoxzh" runat="server" /></td></tr>
      <tr><td>密码</td><td><asp:TextBox ID="TextBoxmm" runat="server" TextMode="Password" /></td></tr>
      <tr><td></td><td><asp:Button ID="Buttondl" runat="server" Text="登录" /></td></tr>
    </table>
    <asp:Label ID="Labelts" runat="server" ForeColor="Red" />
  </form>
</body>
</html>
