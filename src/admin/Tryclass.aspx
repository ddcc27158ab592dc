<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Tryclass" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>试用列表</title></head>
<body>
  <form id="form1" runat="server">
    <table>
      <tr><td>
        <asp:DropDownList ID="DropDownListrj" runat="server" AutoPostBack="true" OnSelectedIndexChanged="DropDownList1_SelectedIndexChanged" />
        <asp:DropDownList ID="DropDownListsj" runat="server" AutoPostBack="true" OnSelectedIndexChanged="DropDownList1_SelectedIndexChanged">
          <asp:ListItem Value="">今天</asp:ListItem>
          <asp:ListItem Value="1">昨天</asp:ListItem>
          <asp:ListItem Value="2">全部</asp:ListItem>
        </asp:DropDownList>
        <asp:TextBox ID="ttbSearch" runat="server" />
        <asp:Button ID="ButtonttbSearch" runat="server" Text="搜索" />
      </td></tr>
    </table>
    <table border="1">
      <asp:Repeater ID="rptList" runat="server">
        <ItemTemplate>
          <tr>
            <td><asp:CheckBox ID="chkId" runat="server" /><asp:HiddenField ID="hidId" runat="server" Value='<%# Eval("s_id") %>' /></td>
            <td><%# Eval("s_ssrj") %></td>
            <td><%# Eval("s_jqm") %></td>
            <td><%# Eval("s_ip") %></td>
            <td><%# Eval("s_jsjm") %></td>
            <td><%# Eval("s_mac") %></td>
            <td><%# Eval("s_yycs") %></td>
            <td><%# Eval("s_zhsysj") %></td>
          </tr>
        </ItemTemplate>
      </asp:Repeater>
    </table>
    <table>
      <tr><td>
        <asp:DropDownList ID="DropDownListcz" runat="server">
          <asp:ListItem Value="1">删除选中数据</asp:ListItem>
          <asp:ListItem Value="2">删除此识别码的所有记录</asp:ListItem>
          <asp:ListItem Value="3">清空所有试用记录</asp:ListItem>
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
