<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.StrainClass" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>卡种分类</title>
<script src="dialog.js"></script></head>
<body>
<form id="form1" runat="server">
<p><a href="javascript:showDiloger('AddStrain.aspx',385,400,'卡种分类添加')">添加卡种</a>
 <asp:DropDownList ID="DropDownListrj" runat="server" AutoPostBack="true" OnSelectedIndexChanged="DropDownList1_SelectedIndexChanged" />
 <asp:TextBox ID="ttbSearch" runat="server" /> <asp:Button ID="ButtonttbSearch" runat="server" Text="查询" /></p>
<table border="1">
<tr><th></th><th>卡种名称</th><th>所属软件</th><th>时间(天)</th><th>价格</th><th>卡头</th><th>位数</th><th>状态</th><th>所属代理</th><th>点数</th><th>解绑次数</th><th>附加属性</th></tr>
<asp:Repeater ID="rptList" runat="server"><ItemTemplate>
<tr><td><asp:CheckBox ID="chkId" runat="server" /><asp:HiddenField ID="hidId" runat="server" Value='<%# Eval("a_id") %>' /></td>
<td><a href="javascript:showDiloger('EditStrain.aspx?id=<%# Eval("a_id") %>',385,400,'卡种编辑')"><%# Eval("a_klmc") %></a></td>
<td><%# Eval("a_klssrj") %></td><td><%# Eval("a_klsj") %></td><td><%# Eval("a_kljg") %></td><td><%# Eval("a_klkt") %></td>
<td><%# Geta_klws(Eval("a_klws")) %></td><td><%# Geta_zt(Eval("a_zt")) %></td><td><%# Eval("a_klssdl") %></td>
<td><%# Eval("a_klds") %></td><td><%# Eval("a_kljbcs") %></td><td><%# Eval("a_klfjsx") %></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<p><asp:DropDownList ID="DropDownListcz" runat="server">
  <asp:ListItem Value="1">删除选中</asp:ListItem>
  <asp:ListItem Value="2">删除此软件识别码的所有卡种</asp:ListItem>
  <asp:ListItem Value="3">删除此代理账号(所选软件)的所有卡种</asp:ListItem>
  <asp:ListItem Value="4">清空所有卡种</asp:ListItem>
 </asp:DropDownList>
 <asp:TextBox ID="TextBoxshuzhi" runat="server" /> <asp:Button ID="Buttonzhix" runat="server" Text="执行" /></p>
<p><asp:LinkButton ID="LinkButtonFirst" runat="server" Text="首页" /> <asp:LinkButton ID="LinkButtonUp" runat="server" Text="上一页" />
 <asp:LinkButton ID="LinkButtonDown" runat="server" Text="下一页" /> <asp:LinkButton ID="LinkButtonTail" runat="server" Text="末页" />
 页次 <asp:Label ID="LabelNowAllPage" runat="server" /> 共 <asp:Label ID="LabelAllRs" runat="server" /> 条 每页 <asp:Label ID="LabelPageSize" runat="server" /> 条
 转到 <asp:TextBox ID="TextBoxGoTo" runat="server" Width="40" AutoPostBack="true" OnTextChanged="TextBoxGoTo_TextChanged" /></p>
</form>
</body>
</html>
