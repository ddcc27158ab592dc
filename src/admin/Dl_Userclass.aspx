<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Dl_Userclass" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>会员列表</title>
<script src="dialog.js"></script></head>
<body>
  <form id="form1" runat="server">
    <table>
      <tr><td>
        全局操作 <asp:DropDownList ID="DropDownListqjcz" runat="server">
          <asp:ListItem Value="">--请选择--</asp:ListItem>
          <asp:ListItem Value="2">锁定所有会员</asp:ListItem>
          <asp:ListItem Value="4">解锁所有会员</asp:ListItem>
        </asp:DropDownList>
        <asp:Button ID="Buttonzxqj" runat="server" Text="执行" />
      </td></tr>
      <tr><td>
        <asp:DropDownList ID="DropDownListrj" runat="server" AutoPostBack="true" OnSelectedIndexChanged="DropDownList1_SelectedIndexChanged" />
        <asp:DropDownList ID="DropDownList2" runat="server" AutoPostBack="true" OnSelectedIndexChanged="DropDownList1_SelectedIndexChanged">
          <asp:ListItem Value="">全部会员</asp:ListItem>
          <asp:ListItem Value="1">在线</asp:ListItem>
          <asp:ListItem Value="2">离线</asp:ListItem>
          <asp:ListItem Value="3">免费</asp:ListItem>
          <asp:ListItem Value="4">收费</asp:ListItem>
          <asp:ListItem Value="5">已过期</asp:ListItem>
          <asp:ListItem Value="6">未过期</asp:ListItem>
          <asp:ListItem Value="7">正常</asp:ListItem>
          <asp:ListItem Value="8">非正常</asp:ListItem>
        </asp:DropDownList>
        <asp:TextBox ID="ttbSearch" runat="server" />
        <asp:Button ID="ButtonttbSearch" runat="server" Text="搜索" />
        <asp:CheckBox ID="CheckBoxpl2" runat="server" Text="按登录频率排序" AutoPostBack="true" OnCheckedChanged="CheckBoxpl2_CheckedChanged" />
      </td></tr>
    </table>
    <table border="1">
      <tr><th></th><th>账号</th><th>软件</th><th>到期时间</th><th>类型</th><th>在线</th><th>心跳</th><th>状态</th><th>备注</th><th>IP</th><th>机器码</th><th>频率</th><th></th></tr>
      <asp:Repeater ID="rptList" runat="server">
        <ItemTemplate>
          <tr>
            <td><asp:CheckBox ID="chkId" runat="server" /><asp:HiddenField ID="hidId" runat="server" Value='<%# Eval("y_id") %>' /></td>
            <td><%# Eval("y_zh") %></td>
            <td><%# Eval("y_ssrj") %></td>
            <td><%# Eval("y_dq") %></td>
            <td><%# Gety_lx(Eval("y_lx")) %></td>
            <td><%# Gety_zx(Eval("y_zx")) %></td>
            <td><%# Gety_jubing(Eval("y_jubing")) %></td>
            <td><%# Gety_zt(Eval("y_zt")) %></td>
            <td><%# Eval("y_bz") %></td>
            <td><%# Eval("y_ip") %></td>
            <td><%# Eval("y_jqm") %></td>
            <td><%# Eval("y_pl") %></td>
            <td><a href="javascript:showDiloger('Dl_EditUser.aspx?id=<%# Eval("y_id") %>',240,400,'会员账号编辑')">编辑</a></td>
          </tr>
        </ItemTemplate>
      </asp:Repeater>
    </table>
    <table>
      <tr><td>
        选中项 <asp:DropDownList ID="DropDownListxzcz" runat="server">
          <asp:ListItem Value="">--请选择--</asp:ListItem>
          <asp:ListItem Value="3">锁定</asp:ListItem>
          <asp:ListItem Value="5">解锁</asp:ListItem>
          <asp:ListItem Value="6">解绑</asp:ListItem>
        </asp:DropDownList>
        <asp:TextBox ID="TextBoxshuzhi" runat="server" />
        <asp:Button ID="Buttonzhix" runat="server" Text="执行" />
      </td></tr>
      <tr><td>
        <asp:LinkButton ID="LinkButtonFirst" runat="server" Text="首页" />
        <asp:LinkButton ID="LinkButtonUp" runat="server" Text="上一页" />
        <asp:LinkButton ID="LinkButtonDown" runat="server" Text="下一页" />
        <asp:LinkButton ID="LinkButtonTail" runat="server" Text="尾页" />
        页 <asp:Label ID="LabelNowAllPage" runat="server" />
        共 <asp:Label ID="LabelAllRs" runat="server" /> 条
        每页 <asp:Label ID="LabelPageSize" runat="server" /> 条
        转到 <asp:TextBox ID="TextBoxGoTo" runat="server" Width="40" AutoPostBack="true" OnTextChanged="TextBoxGoTo_TextChanged" />
      </td></tr>
    </table>
  </form>
</body>
</html>
