<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Dl_StrainClass" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>卡种列表</title></head>
<body>
  <form id="form1" runat="server">
    <table>
      <tr><td>
        <asp:TextBox ID="ttbSearch" runat="server" />
        <asp:Button ID="ButtonttbSearch" runat="server" Text="搜索" />
      </td></tr>
    </table>
    <table border="1">
      <tr><th>卡种名称</th><th>软件</th><th>天数</th><th>价格</th><th>卡头</th><th>位数</th><th>点数</th><th>状态</th></tr>
      <asp:Repeater ID="rptList" runat="server">
        <ItemTemplate>
          <tr>
            <td><%# Eval("a_klmc") %></td>
            <td><%# Eval("a_klssrj") %></td>
            <td><%# Eval("a_klsj") %></td>
            <td><%# Eval("a_kljg") %></td>
            <td><%# Eval("a_klkt") %></td>
            <td><%# Geta_klws(Eval("a_klws")) %></td>
            <td><%# Eval("a_klds") %></td>
            <td><%# Geta_zt(Eval("a_zt")) %></td>
          </tr>
        </ItemTemplate>
      </asp:Repeater>
    </table>
    <table>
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
