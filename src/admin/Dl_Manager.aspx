<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Dl_Manager" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>子代理管理</title>
<script src="dialog.js"></script></head>
<body>
  <form id="form1" runat="server">
    <a href="javascript:showDiloger('Dl_AddManager.aspx',260,400,'添加子代理')">添加子代理</a>
    <a href="javascript:showDiloger('Dl_AddMoney.aspx',200,400,'余额调度')">余额调度</a>
    <a href="javascript:showDiloger('Dl_Changed.aspx',150,285,'修改自身密码')">修改自身密码</a>
    <asp:TextBox ID="ttbSearch" runat="server" />
    <asp:Button ID="ButtonttbSearch" runat="server" Text="搜索" />
    <table border="1">
      <tr><th>账号</th><th>等级</th><th>余额</th><th>已消费</th><th>授权软件</th><th>状态</th><th>添加子代理</th><th>备注</th><th>操作</th></tr>
      <asp:Repeater ID="rptList" runat="server">
        <ItemTemplate>
          <tr>
            <td><%# Eval("g_zh") %></td>
            <td><%# Eval("g_dj") %></td>
            <td><%# Eval("g_yue") %></td>
            <td><%# Eval("g_yxf") %></td>
            <td><%# Eval("g_ssrj") %></td>
            <td><%# Getg_zt(Eval("g_zt")) %></td>
            <td><%# Getg_tjzd(Eval("g_tjzd")) %></td>
            <td><%# Eval("g_bz") %></td>
            <td><a href="javascript:showDiloger('Dl_EditManager.aspx?id=<%# Eval("g_id") %>',260,400,'编辑子代理')">编辑</a>
              <a href="javascript:showDiloger('Dl_AutManager.aspx?id=<%# Eval("g_id") %>',300,400,'授权软件')">授权</a></td>
          </tr>
        </ItemTemplate>
      </asp:Repeater>
    </table>
    共<asp:Label ID="LabelAllRs" runat="server" />条 每页<asp:Label ID="LabelPageSize" runat="server" />条
    第<asp:Label ID="LabelNowAllPage" runat="server" />页
    <asp:LinkButton ID="LinkButtonFirst" runat="server" Text="首页" />
    <asp:LinkButton ID="LinkButtonUp" runat="server" Text="上一页" />
    <asp:LinkButton ID="LinkButtonDown" runat="server" Text="下一页" />
    <asp:LinkButton ID="LinkButtonTail" runat="server" Text="尾页" />
    转到<asp:TextBox ID="TextBoxGoTo" runat="server" AutoPostBack="true" OnTextChanged="TextBoxGoTo_TextChanged" Width="40" />页
  </form>
</body>
</html>
