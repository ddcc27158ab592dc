<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Dl_Cardclass" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>充值卡列表</title>
<script src="dialog.js"></script></head>
<body>
  <form id="form1" runat="server">
    <table>
      <tr><td>
        全局操作 <asp:DropDownList ID="DropDownListqjcz" runat="server">
          <asp:ListItem Value="">--请选择--</asp:ListItem>
          <asp:ListItem Value="4">封停该软件所有充值卡</asp:ListItem>
          <asp:ListItem Value="5">解封该软件所有充值卡</asp:ListItem>
        </asp:DropDownList>
        软件识别码 <asp:TextBox ID="TextBoxqj" runat="server" />
        <asp:Button ID="Buttonzxqj" runat="server" Text="执行" />
      </td></tr>
      <tr><td>
        <asp:DropDownList ID="DropDownListrj" runat="server" AutoPostBack="true" OnSelectedIndexChanged="DropDownList1_SelectedIndexChanged" />
        <asp:TextBox ID="ttbSearch" runat="server" />
        <asp:Button ID="ButtonttbSearch" runat="server" Text="搜索" />
      </td></tr>
    </table>
    <table border="1">
      <tr><th></th><th>卡密</th><th>天数</th><th>软件</th><th>状态</th><th>制卡时间</th><th>点数</th><th>备注</th><th></th></tr>
      <asp:Repeater ID="rptList" runat="server">
        <ItemTemplate>
          <tr>
            <td><asp:CheckBox ID="chkId" runat="server" /><asp:HiddenField ID="hidId" runat="server" Value='<%# Eval("k_id") %>' /></td>
            <td><%# Eval("k_km") %></td>
            <td><%# Eval("k_sj") %></td>
            <td><%# Eval("k_ssrj") %></td>
            <td><%# Getk_fk(Eval("k_fk")) %></td>
            <td><%# Eval("k_zksj") %></td>
            <td><%# Eval("k_ds") %></td>
            <td><%# Eval("k_bz") %></td>
            <td><a href="javascript:showDiloger('Dl_EditCard.aspx?id=<%# Eval("k_id") %>',200,400,'充值卡编辑')">编辑</a></td>
          </tr>
        </ItemTemplate>
      </asp:Repeater>
    </table>
    <table>
      <tr><td>
        选中项 <asp:DropDownList ID="DropDownListxzcz" runat="server">
          <asp:ListItem Value="">--请选择--</asp:ListItem>
          <asp:ListItem Value="2">封停</asp:ListItem>
          <asp:ListItem Value="4">解封</asp:ListItem>
        </asp:DropDownList>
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
