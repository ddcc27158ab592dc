<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.EditCardclass" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>充值卡编辑</title></head>
<body>
<form id="form1" runat="server">
<table>
<tr><td>卡密</td><td><asp:TextBox ID="tbxkm" runat="server" /></td></tr>
<tr><td>所属软件</td><td><asp:DropDownList ID="DropDownListrj" runat="server" /></td></tr>
<tr><td>时间(天)</td><td><asp:TextBox ID="NumberBoxsj" runat="server" /></td></tr>
<tr><td>点数</td><td><asp:TextBox ID="TextBoxds" runat="server" /></td></tr>
<tr><td>解绑次数</td><td><asp:TextBox ID="TextBoxjbcs" runat="server" /></td></tr>
<tr><td>制卡时间</td><td><asp:TextBox ID="TextBoxzksj" runat="server" /></td></tr>
<tr><td>制卡人</td><td><asp:TextBox ID="TextBoxzkr" runat="server" /></td></tr>
<tr><td>附加属性</td><td><asp:TextBox ID="TextBoxfjsx" runat="server" /></td></tr>
<tr><td>备注</td><td><asp:TextBox ID="TextBoxbz" runat="server" /></td></tr>
<tr><td>状态</td><td><asp:RadioButtonList ID="RadioButtonListfk" runat="server" RepeatDirection="Horizontal">
  <asp:ListItem Value="1">正常</asp:ListItem><asp:ListItem Value="2">封停</asp:ListItem><asp:ListItem Value="3">深封</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td></td><td><asp:Button ID="ButtonServe" runat="server" Text="保存" /></td></tr>
</table>
</form>
</body>
</html>
