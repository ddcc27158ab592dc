<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.AddStrain" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>卡种分类添加</title></head>
<body>
<form id="form1" runat="server">
<table>
<tr><td>卡种名称</td><td><asp:TextBox ID="TextBoxkzmc" runat="server" /></td></tr>
<tr><td>所属软件</td><td><asp:DropDownList ID="DropDownListrj" runat="server" /></td></tr>
<tr><td>卡种时间(天)</td><td><asp:TextBox ID="TextBoxsj" runat="server" Text="30" /></td></tr>
<tr><td>卡种价格</td><td><asp:TextBox ID="TextBoxjg" runat="server" Text="0" /></td></tr>
<tr><td>卡种点数</td><td><asp:TextBox ID="TextBoxds" runat="server" Text="0" /></td></tr>
<tr><td>解绑次数</td><td><asp:TextBox ID="TextBoxjbcs" runat="server" Text="0" /></td></tr>
<tr><td>卡头</td><td><asp:TextBox ID="TextBoxkt" runat="server" /></td></tr>
<tr><td>卡号位数</td><td><asp:DropDownList ID="DropDownListws" runat="server">
  <asp:ListItem Value="0">32位[字母+数字]</asp:ListItem><asp:ListItem Value="1">16位[字母+数字]</asp:ListItem>
  <asp:ListItem Value="2">32位[-纯字母--]</asp:ListItem><asp:ListItem Value="3">32位[-纯数字--]</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>所属代理</td><td><asp:TextBox ID="TextBoxssdl" runat="server" /></td></tr>
<tr><td>附加属性</td><td><asp:TextBox ID="TextBoxfjsx" runat="server" /></td></tr>
<tr><td>状态</td><td><asp:RadioButtonList ID="RadioButtonListzt" runat="server" RepeatDirection="Horizontal">
  <asp:ListItem Value="0" Selected="True">全部可用</asp:ListItem><asp:ListItem Value="1">管理可用</asp:ListItem>
  <asp:ListItem Value="2">代理可用</asp:ListItem><asp:ListItem Value="3">关闭使用</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td></td><td><asp:Button ID="ButtonServe" runat="server" Text="添加" /></td></tr>
</table>
</form>
</body>
</html>
