<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Userclass" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>会员列表</title><script src="dialog.js"></script></head>
<body>
  <form id="form1" runat="server">
    <table>
      <tr><td>
        <asp:DropDownList ID="DropDownListrj" runat="server" AutoPostBack="true" OnSelectedIndexChanged="DropDownList1_SelectedIndexChanged" />
        <asp:DropDownList ID="DropDownList2" runat="server" AutoPostBack="true" OnSelectedIndexChanged="DropDownList1_SelectedIndexChanged">
          <asp:ListItem Value="">全部会员</asp:ListItem>
          <asp:ListItem Value="1">在线会员</asp:ListItem>
          <asp:ListItem Value="2">离线会员</asp:ListItem>
          <asp:ListItem Value="3">免费会员</asp:ListItem>
          <asp:ListItem Value="4">收费会员</asp:ListItem>
          <asp:ListItem Value="5">已到期会员</asp:ListItem>
          <asp:ListItem Value="6">未到期会员</asp:ListItem>
          <asp:ListItem Value="7">正常会员</asp:ListItem>
          <asp:ListItem Value="8">异常会员</asp:ListItem>
        </asp:DropDownList>
        <asp:TextBox ID="ttbSearch" runat="server" />
        <asp:Button ID="ButtonttbSearch" runat="server" Text="搜索" />
        <asp:CheckBox ID="CheckBoxpl2" runat="server" Text="按登录频率排序" AutoPostBack="true" OnCheckedChanged="CheckBoxpl2_CheckedChanged" />
      </td></tr>
      <tr><td>
        <asp:DropDownList ID="DropDownListqjcz" runat="server">
          <asp:ListItem Value="1">追加天数</asp:ListItem>
          <asp:ListItem Value="2">锁定代理的会员</asp:ListItem>
          <asp:ListItem Value="3">深锁代理的会员</asp:ListItem>
          <asp:ListItem Value="4">解锁代理的会员</asp:ListItem>
          <asp:ListItem Value="5">解绑软件的会员</asp:ListItem>
          <asp:ListItem Value="6">频率清零</asp:ListItem>
          <asp:ListItem Value="7">删除会员</asp:ListItem>
          <asp:ListItem Value="8">清空全部会员</asp:ListItem>
        </asp:DropDownList>
        <asp:TextBox ID="TextBoxqjcz" runat="server" />
        <asp:Button ID="Buttonzxqj" runat="server" Text="全局执行" />
      </td></tr>
    </table>
    <table border="1">
      <tr><th></th><th>ID</th><th>账号</th><th>软件</th><th>类型</th><th>状态</th><th>在线</th><th>到期</th><th>心跳</th><th>IP</th><th>频率</th><th>代理</th><th>备注</th></tr>
      <asp:Repeater ID="rptList" runat="server">
        <ItemTemplate>
          <tr>
            <td><asp:CheckBox ID="chkId" runat="server" /><asp:HiddenField ID="hidId" runat="server" Value='<%# Eval("y_id") %>' /></td>
            <td><%# Eval("y_id") %></td>
            <td><a href="javascript:showDiloger('EditUser.aspx?id=<%# Eval("y_id") %>',330,600,'会员账号编辑')"><%# Eval("y_zh") %></a></td>
            <td><%# Eval("y_ssrj") %></td>
            <td><%# Gety_lx(Eval("y_lx")) %></td>
            <td><%# Gety_zt(Eval("y_zt")) %></td>
            <td><%# Gety_zx(Eval("y_zx")) %></td>
            <td><%# Eval("y_dq") %></td>
            <td><%# Gety_jubing(Eval("y_jubing")) %></td>
            <td><%# Eval("y_ip") %></td>
            <td><%# Eval("y_pl") %></td>
            <td><%# Eval("y_ssdl") %></td>
            <td><%# Eval("y_bz") %></td>
          </tr>
        </ItemTemplate>
      </asp:Repeater>
    </table>
    <table>
      <tr><td>
        <asp:DropDownList ID="DropDownListxzcz" runat="server">
          <asp:ListItem Value="1">删除</asp:ListItem>
          <asp:ListItem Value="2">追加天数</asp:ListItem>
          <asp:ListItem Value="3">锁定</asp:ListItem>
          <asp:ListItem Value="4">深锁</asp:ListItem>
          <asp:ListItem Value="5">解锁</asp:ListItem>
          <asp:ListItem Value="6">解绑</asp:ListItem>
          <asp:ListItem Value="7">频率清零</asp:ListItem>
        </asp:DropDownList>
        <asp:TextBox ID="TextBoxshuzhi" runat="server" />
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
