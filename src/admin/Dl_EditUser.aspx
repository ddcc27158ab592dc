<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Dl_EditUser" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>会员账号编辑</title></head>
<body>
  <form id="form1" runat="server">
    <table>
      <tr><td>账号</td><td><asp:TextBox ID="TextBoxzh" runat="server" ReadOnly="true" /></td></tr>
      <tr><td>密码</td><td><asp:TextBox ID="TextBoxmm" runat="server" /></td></tr>
      <tr><td>备注</td><td><asp:TextBox ID="TextBoxyxh" runat="server" /></td></tr>
      <tr><td>在线</td><td><asp:RadioButtonList ID="RadioButtonListzx" runat="server" RepeatDirection="Horizontal">
        <asp:ListItem Value="0">离线</asp:ListItem>
        <asp:ListItem Value="1">在线</asp:ListItem>
      </asp:RadioButtonList></td></tr>
      <tr><td></td><td><asp:Button ID="ButtonServe" runat="server" Text="保存" /></td></tr>
    </table>
  </form>
</body>
</html>
