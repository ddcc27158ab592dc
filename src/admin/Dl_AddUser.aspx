<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Dl_AddUser" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>会员账号添加</title></head>
<body>
  <form id="form1" runat="server">
    <table>
      <tr><td>所属软件</td><td><asp:DropDownList ID="DropDownListrj" runat="server" /></td></tr>
      <tr><td>账号</td><td><asp:TextBox ID="TextBoxzh" runat="server" /></td></tr>
      <tr><td>密码</td><td><asp:TextBox ID="TextBoxmm" runat="server" /></td></tr>
      <tr><td>机器码</td><td><asp:TextBox ID="TextBoxjqm" runat="server" /></td></tr>
      <tr><td>IP</td><td><asp:TextBox ID="TextBoxip" runat="server" /></td></tr>
      <tr><td>备注</td><td><asp:TextBox ID="TextBoxyxh" runat="server" /></td></tr>
      <tr><td></td><td><asp:Button ID="ButtonServe" runat="server" Text="添加" /></td></tr>
    </table>
  </form>
</body>
</html>
