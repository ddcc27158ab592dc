<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Dl_Changed" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>修改自身密码</title></head>
<body>
  <form id="form1" runat="server">
    <table>
      <tr><td>原始密码</td><td><asp:TextBox ID="TextBoxys" runat="server" TextMode="Password" /></td></tr>
      <tr><td>新密码</td><td><asp:TextBox ID="TextBoxxs" runat="server" TextMode="Password" /></td></tr>
      <tr><td>确认密码</td><td><asp:TextBox ID="TextBoxqr" runat="server" TextMode="Password" /></td></tr>
      <tr><td></td><td><asp:Button ID="ButtonServe" runat="server" Text="修改" /></td></tr>
    </table>
  </form>
</body>
</html>
