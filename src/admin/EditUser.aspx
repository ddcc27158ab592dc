<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.EditUser" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>会员账号编辑</title></head>
<body>
  <form id="form1" runat="server">
    <table>
      <tr><td>账号</td><td><asp:TextBox ID="TextBoxzh" runat="server" /></td><td>密码</td><td><asp:TextBox ID="TextBoxmm" runat="server" /></td></tr>
      <tr><td>机器码</td><td><asp:TextBox ID="TextBoxjqm" runat="server" /></td><td>游戏账号</td><td><asp:TextBox ID="TextBoxyxh" runat="server" /></td></tr>
      <tr><td>IP</td><td><asp:TextBox ID="TextBoxip" runat="server" /></td><td>归属地</td><td><asp:TextBox ID="TextBoxgsd" runat="server" ReadOnly="true" /></td></tr>
      <tr><td>剩余点数</td><td><asp:TextBox ID="TextBoxds" runat="server" Text="0" /></td><td>解绑次数</td><td><asp:TextBox ID="TextBoxjbcs" runat="server" Text="0" /></td></tr>
      <tr><td>自定义</td><td><asp:TextBox ID="TextBoxzdy" runat="server" /></td><td>附加属性</td><td><asp:TextBox ID="TextBoxfjsx" runat="server" /></td></tr>
      <tr><td>所属代理</td><td><asp:TextBox ID="TextBoxssdl" runat="server" /></td><td>所属软件</td><td><asp:DropDownList ID="DropDownListrj" runat="server" /></td></tr>
      <tr><td>备注</td><td colspan="3"><asp:TextBox ID="TextBoxbz" runat="server" /></td></tr>
      <tr><td>类型</td><td><asp:RadioButtonList ID="RadioButtonListlx" runat="server" RepeatDirection="Horizontal">
          <asp:ListItem Value="0" Selected="True">免费</asp:ListItem><asp:ListItem Value="1">收费</asp:ListItem></asp:RadioButtonList></td>
        <td>注册时间</td><td><asp:TextBox ID="TextBoxzcsj" runat="server" /></td></tr>
      <tr><td>在线</td><td><asp:RadioButtonList ID="RadioButtonListzx" runat="server" RepeatDirection="Horizontal">
          <asp:ListItem Value="0" Selected="True">离线</asp:ListItem><asp:ListItem Value="1">在线</asp:ListItem></asp:RadioButtonList></td>
        <td>到期时间</td><td><asp:TextBox ID="TextBoxdqsj" runat="server" /></td></tr>
      <tr><td>状态</td><td colspan="3"><asp:RadioButtonList ID="RadioButtonListzt" runat="server" RepeatDirection="Horizontal">
          <asp:ListItem Value="1" Selected="True">正常</asp:ListItem><asp:ListItem Value="2">锁定</asp:ListItem><asp:ListItem Value="3">深锁</asp:ListItem></asp:RadioButtonList></td></tr>
      <tr><td></td><td colspan="3"><asp:Button ID="ButtonServe" runat="server" Text="保存" /></td></tr>
    </table>
  </form>
</body>
</html>
