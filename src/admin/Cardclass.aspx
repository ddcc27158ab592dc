<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Cardclass" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>充值卡列表</title>
<script src="dialog.js"></script></head>
<body>
<form id="form1" runat="server">
<p><a href="javascript:showDiloger('AddCard.aspx',500,345,'添加充值卡')">添加充值卡</a>
 <asp:DropDownList ID="DropDownListqjcz" runat="server">
  <asp:ListItem Value="1">深封此代理帐号(所选软件)的所有充值卡</asp:ListItem>
  <asp:ListItem Value="2">解封此代理帐号(所选软件)的所有充值卡</asp:ListItem>
  <asp:ListItem Value="3">删除此代理帐号(所选软件)的所有充值卡</asp:ListItem>
  <asp:ListItem Value="4">深封此软件识别码的所有充值卡</asp:ListItem>
  <asp:ListItem Value="5">解封此软件识别码的所有充值卡</asp:ListItem>
  <asp:ListItem Value="6">删除此软件识别码的所有充值卡</asp:ListItem>
  <asp:ListItem Value="7">清空所有软件的全部充值卡</asp:ListItem>
 </asp:DropDownList>
 <asp:TextBox ID="TextBoxqj" runat="server" /> <asp:Button ID="Buttonzxqj" runat="server" Text="执行" />
 <asp:DropDownList ID="DropDownListrj" runat="server" AutoPostBack="true" OnSelectedIndexChanged="DropDownList1_SelectedIndexChanged" />
 <asp:TextBox ID="ttbSearch" runat="server" /> <asp:Button ID="ButtonttbSearch" runat="server" Text="查询" /></p>
<table border="1">
<tr><th></th><th>卡密</th><th>所属软件</th><th>时间(天)</th><th>点数</th><th>解绑次数</th><th>制卡人</th><th>制卡时间</th><th>状态</th><th>附加属性</th><th>备注</th></tr>
<asp:Repeater ID="rptList" runat="server"><ItemTemplate>
<tr><td><asp:CheckBox ID="chkId" runat="server" /><asp:HiddenField ID="hidId" runat="server" Value='<%# Eval("k_id") %>' /></td>
<td><a href="javascript:showDiloger('EditCardclass.aspx?id=<%# Eval("k_id") %>',400,400,'充值卡编辑')"><%# Eval("k_km") %></a></td>
<td><%# Eval("k_ssrj") %></td><td><%# Eval("k_sj") %></td><td><%# Eval("k_ds") %></td><td><%# Eval("k_jbcs") %></td>
<td><%# Eval("k_zkr") %></td><td><%# Eval("k_zksj") %></td><td><%# Getk_fk(Eval("k_fk")) %></td><td><%# Eval("k_fjsx") %></td><td><%# Eval("k_bz") %></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<p><asp:DropDownList ID="DropDownListxzcz" runat="server">
  <asp:ListItem Value="1">删除选中</asp:ListItem>
  <asp:ListItem Value="2">封停选中</asp:ListItem>
  <asp:ListItem Value="3">深封选中</asp:ListItem>
  <asp:ListItem Value="4">解封选中</asp:ListItem>
 </asp:DropDownList> <asp:Button ID="Buttonzhix" runat="server" Text="执行" /></p>
<p><asp:LinkButton ID="LinkButtonFirst" runat="server" Text="首页" /> <asp:LinkButton ID="LinkButtonUp" runat="server" Text="上一页" />
 <asp:LinkButton ID="LinkButtonDown" runat="server" Text="下一页" /> <asp:LinkButton ID="LinkButtonTail" runat="server" Text="末页" />
 页次 <asp:Label ID="LabelNowAllPage" runat="server" /> 共 <asp:Label ID="LabelAllRs" runat="server" /> 条 每页 <asp:Label ID="LabelPageSize" runat="server" /> 条
 转到 <asp:TextBox ID="TextBoxGoTo" runat="server" Width="40" AutoPostBack="true" OnTextChanged="TextBoxGoTo_TextChanged" /></p>
</form>
</body>
</html>
