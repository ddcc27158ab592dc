<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Cardrecords" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>充值记录</title></head>
<body>
  <form id="form1" runat="server">
    <table>
      <tr><td>
        <asp:DropDownList ID="DropDownListrj" runat="server" AutoPostBack="true" OnSelectedIndexChanged="DropDownList1_SelectedIndexChanged" />
        <asp:DropDownList ID="DropDownListsj" runat="server" AutoPostBack="true" OnSelectedIndexChanged="DropDownList1_SelectedIndexChanged">
          <asp:ListItem Value="">今天</asp:ListItem>
          <asp:ListItem Value="1">昨天</asp:ListItem>
          <asp:ListItem Value="3">本月</asp:ListItem>
          <asp:ListItem Value="4">上月</asp:ListItem>
          <asp:ListItem Value="2">全部</asp:ListItem>
        </asp:DropDownList>
        <asp:TextBox ID="ttbSearch" runat="server" />
        <asp:Button ID="ButtonttbSearch" runat="server" Text="搜索" />
      </td></tr>
    </table>
    <table border="1">
      <tr><th></th><th>充值卡</th><th>会员账号</th><th>时间</th><th>到期时间</th><th>制卡人</th><th>软件</th><th>设置包月</th><th>充值时间</th><th>备注</th><th>点数</th></tr>
      <asp:Repeater ID="rptList" runat="server">
        <ItemTemplate>
          <tr>
            <td><asp:CheckBox ID="chkId" runat="server" /><asp:HiddenField ID="hidId" runat="server" Value='<%# Eval("j_id") %>' /></td>
            <td><%# Eval("j_czk") %></td>
            <td><%# Eval("j_yhzh") %></td>
            <td><%# Eval("j_sj") %></td>
            <td><%# Eval("j_dqsj") %></td>
            <td><%# Eval("j_zkr") %></td>
            <td><%# Eval("j_ssrj") %></td>
            <td><%# Eval("j_szby") %></td>
            <td><%# Eval("j_czsj") %></td>
            <td><%# Eval("j_bz") %></td>
            <td><%# Eval("j_ds") %></td>
          </tr>
        </ItemTemplate>
      </asp:Repeater>
    </table>
    <table>
      <tr><td>
        <asp:DropDownList ID="DropDownListcz" runat="server">
          <asp:ListItem Value="1">删除选中记录</asp:ListItem>
          <asp:ListItem Value="2">删除此识别码的所有记录</asp:ListItem>
          <asp:ListItem Value="3">删除此代理的所有记录</asp:ListItem>
          <asp:ListItem Value="4">清空所有记录</asp:ListItem>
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
