<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.AddManager" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>管理账号添加</title></head>
<body>
  <form id="form1" runat="server">
    <table>
      <tr><td>账号</td><td><asp:TextBox ID="TextBoxzh" runat="server" /></td></tr>
      <tr><td>密码</td><td><asp:TextBox ID="TextBoxmm" runat="server" /></td></tr>
      <tr><td>类型</td><td><asp:RadioButtonList ID="RadioButtonListlx" runat="server" RepeatDirection="Horizontal">
        <asp:ListItem Value="0" Selected="True">代理商</asp:ListItem><asp:ListItem Value="1">管理员</asp:ListItem><asp:ListItem Value="2">作者</asp:ListItem></asp:RadioButtonList></td></tr>
      <tr><td>状态</td><td><asp:RadioButtonList ID="RadioButtonListzt" runat="server" RepeatDirection="Horizontal">
        <asp:ListItem Value="0" Selected="True">正常</asp:ListItem><asp:ListItem Value="1">锁定</asp:ListItem></asp:RadioButtonList></td></tr>
      <tr><td>等级</td><td><asp:TextBox ID="TextBoxdj" runat="server" Text="10" /></td></tr>
      <tr><td>余额</td><td><asp:TextBox ID="TextBoxyue" runat="server" Text="0" /></td></tr>
      <tr><td>已消费额</td><td><asp:TextBox ID="TextBoxyxf" runat="server" Text="0" /></td></tr>
      <tr><td>添加子代理</td><td><asp:RadioButtonList ID="RadioButtonListzd" runat="server" RepeatDirection="Horizontal">
        <asp:ListItem Value="1">允许</asp:ListItem><asp:ListItem Value="0" Selected="True">禁止</asp:ListItem></asp:RadioButtonList></td></tr>
      <tr><td>上级代理</td><td><asp:TextBox ID="TextBoxsjdl" runat="server" /></td></tr>
      <tr><td>备注</td><td><asp:TextBox ID="TextBoxbz" runat="server" /></td></tr>
      <tr><td></td><td><asp:Button ID="ButtonServe" runat="server" Text="添加" /></td></tr>
    </table>
  </form>
</body>
</html>
