<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.SoftClass" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>软件列表</title><script src="dialog.js"></script></head>
<body>
  <form id="form1" runat="server">
    <table>
      <tr><td>
        <asp:TextBox ID="ttbSearch" runat="server" />
        <asp:Button ID="ButtonttbSearch" runat="server" Text="搜索" />
      </td></tr>
    </table>
    <table border="1">
      <tr><th></th><th>ID</th><th>软件名称</th><th>识别码</th><th>版本</th><th>状态</th><th>注册模式</th><th>绑定模式</th><th>解绑模式</th><th>作者</th><th>操作</th></tr>
      <asp:Repeater ID="rptList" runat="server">
        <ItemTemplate>
          <tr>
            <td><asp:CheckBox ID="chkId" runat="server" /><asp:HiddenField ID="hidId" runat="server" Value='<%# Eval("r_id") %>' /></td>
            <td><%# Eval("r_id") %></td>
            <td><%# Eval("r_mc") %></td>
            <td><%# Eval("r_sbm") %></td>
            <td><%# Eval("r_bb") %></td>
            <td><%# Getr_zt(Eval("r_zt")) %></td>
            <td><%# Getr_zcms(Eval("r_zcms")) %></td>
            <td><%# Getr_bdms(Eval("r_bdms")) %></td>
            <td><%# Getr_jbms(Eval("r_jbms")) %></td>
            <td><%# Eval("r_sszz") %></td>
            <td><a href="javascript:showDiloger('EditSoft.aspx?id=<%# Eval("r_id") %>',400,660,'软件编辑')">编辑</a>
              <a href="javascript:showDiloger('SignSoft.aspx?id=<%# Eval("r_id") %>',200,500,'软件签名')">签名</a></td>
          </tr>
        </ItemTemplate>
      </asp:Repeater>
    </table>
    <table>
      <tr><td>
        <asp:DropDownList ID="DropDownListcz" runat="server">
          <asp:ListItem Value="1">删除选中</asp:ListItem>
          <asp:ListItem Value="2">删除作者的所有软件</asp:ListItem>
          <asp:ListItem Value="3">清空所有软件</asp:ListItem>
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
