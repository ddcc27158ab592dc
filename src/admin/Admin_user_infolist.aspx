<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Manager" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>管理列表</title><script src="dialog.js"></script></head>
<body>
  <form id="form1" runat="server">
    <table>
      <tr><td>
        <asp:TextBox ID="ttbSearch" runat="server" />
        <asp:Button ID="ButtonttbSearch" runat="server" Text="搜索" />
        <a href="javascript:showDiloger('AddManager.aspx',400,400,'管理账号添加')">添加账号</a>
      </td></tr>
    </table>
    <table border="1">
      <tr><th></th><th>ID</th><th>账号</th><th>类型</th><th>状态</th><th>等级</th><th>余额</th><th>已消费</th><th>添加子代理</th><th>上级代理</th><th>授权软件</th><th>备注</th><th></th></tr>
      <asp:Repeater ID="rptList" runat="server">
        <ItemTemplate>
          <tr>
            <td><asp:CheckBox ID="chkId" runat="server" /><asp:HiddenField ID="hidId" runat="server" Value='<%# Eval("g_id") %>' /></td>
            <td><%# Eval("g_id") %></td>
            <td><a href="javascript:showDiloger('EditManager.aspx?id=<%# Eval("g_id") %>',400,400,'管理账号编辑')"><%# Eval("g_zh") %></a></td>
            <td><%# Getg_lx(Eval("g_lx")) %></td>
            <td><%# Getg_zt(Eval("g_zt")) %></td>
            <td><%# Eval("g_dj") %></td>
            <td><%# Eval("g_yue") %></td>
            <td><%# Eval("g_yxf") %></td>
            <td><%# Getg_tjzd(Eval("g_tjzd")) %></td>
            <td><%# Eval("g_sjdl") %></td>
            <td><%# Eval("g_ssrj") %></td>
            <td><%# Eval("g_bz") %></td>
            <td><a href="javascript:showDiloger('AutManager.aspx?id=<%# Eval("g_id") %>',400,300,'授权软件')">授权</a></td>
          </tr>
        </ItemTemplate>
      </asp:Repeater>
    </table>
    <table>
      <tr><td>
        <asp:DropDownList ID="DropDownListcz" runat="server">
          <asp:ListItem Value="">选择操作</asp:ListItem>
          <asp:ListItem Value="1">删除选中账号</asp:ListItem>
          <asp:ListItem Value="2">清空所有账号(保留自身)</asp:ListItem>
        </asp:DropDownList>
        <asp:Button ID="Buttonzhix" runat="server" Text="执行" />
      </td></tr>
      <tr><td>
        共<asp:Label ID="LabelAllRs" runat="server" />条 每页<asp:Label ID="LabelPageSize" runat="server" />条
        第<asp:Label ID="LabelNowAllPage" runat="server" />页
        <asp:LinkButton ID="LinkButtonFirst" runat="server" Text="首页" />
        <asp:LinkButton ID="LinkButtonUp" runat="server" Text="上一页" />
        <asp:LinkButton ID="LinkButtonDown" runat="server" Text="下一页" />
        <asp:LinkButton ID="LinkButtonTail" runat="server" Text="尾页" />
        转到<asp:TextBox ID="TextBoxGoTo" runat="server" Width="40" AutoPostBack="true" OnTextChanged="TextBoxGoTo_TextChanged" />页
      </td></tr>
    </table>
  </form>
</body>
</html>
