<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.EditSoft" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>软件编辑</title></head>
<body>
  <form id="form1" runat="server">
    <table>
      <tr><td>软件名称</td><td><asp:TextBox ID="TextBoxr_mc" runat="server" /></td><td>软件识别码</td><td><asp:TextBox ID="TextBoxr_sbm" runat="server" /></td></tr>
      <tr><td>版本号</td><td><asp:TextBox ID="TextBoxr_bb" runat="server" /></td><td>更新地址</td><td><asp:TextBox ID="TextBoxr_gxdz" runat="server" /></td></tr>
      <tr><td>软件状态</td><td><asp:DropDownList ID="DropDownListr_zt" runat="server">
          <asp:ListItem Value="0">免费开放</asp:ListItem><asp:ListItem Value="1">收费运营</asp:ListItem><asp:ListItem Value="2">停止运行</asp:ListItem>
        </asp:DropDownList></td>
        <td>注册模式</td><td><asp:DropDownList ID="DropDownListr_zcms" runat="server">
          <asp:ListItem Value="0">关闭注册</asp:ListItem><asp:ListItem Value="1">机器唯一</asp:ListItem><asp:ListItem Value="2">完全开放</asp:ListItem><asp:ListItem Value="3">需充值卡</asp:ListItem>
        </asp:DropDownList></td></tr>
      <tr><td>绑定模式</td><td><asp:DropDownList ID="DropDownListr_bdms" runat="server">
          <asp:ListItem Value="0">关闭绑定</asp:ListItem><asp:ListItem Value="1">所有绑定</asp:ListItem><asp:ListItem Value="2">机器绑定</asp:ListItem><asp:ListItem Value="3">游号绑定</asp:ListItem>
        </asp:DropDownList></td>
        <td>解绑模式</td><td><asp:DropDownList ID="DropDownListr_jbms" runat="server">
          <asp:ListItem Value="0">关闭解绑</asp:ListItem><asp:ListItem Value="1">本机解绑</asp:ListItem><asp:ListItem Value="2">一天一次</asp:ListItem><asp:ListItem Value="3">解绑计次</asp:ListItem><asp:ListItem Value="4">无限解绑</asp:ListItem>
        </asp:DropDownList></td></tr>
      <tr><td>登陆模式</td><td><asp:DropDownList ID="DropDownListr_xyzt" runat="server">
          <asp:ListItem Value="0">账号密码登陆</asp:ListItem><asp:ListItem Value="1">卡密登陆</asp:ListItem>
        </asp:DropDownList></td>
        <td>转绑扣除小时</td><td><asp:TextBox ID="TextBoxr_zbksj" runat="server" /></td></tr>
      <tr><td>试用次数</td><td><asp:TextBox ID="TextBoxr_sy" runat="server" /></td><td>试用分钟</td><td><asp:TextBox ID="TextBoxr_sysj" runat="server" /></td></tr>
      <tr><td>注册赠送分钟</td><td><asp:TextBox ID="TextBoxr_zssj" runat="server" /></td><td>作者账号</td><td><asp:TextBox ID="TextBoxr_sszz" runat="server" /></td></tr>
      <tr><td>推广人赠送分钟</td><td><asp:TextBox ID="TextBoxr_tgtime1" runat="server" /></td><td>推广充值赠送分钟</td><td><asp:TextBox ID="TextBoxr_tgtime2" runat="server" /></td></tr>
      <tr><td>是否包月</td><td><asp:RadioButtonList ID="RadioButtonListr_szby" runat="server" RepeatDirection="Horizontal">
          <asp:ListItem Value="0" Selected="True">否</asp:ListItem><asp:ListItem Value="1">是</asp:ListItem>
        </asp:RadioButtonList></td>
        <td>更新方式</td><td><asp:RadioButtonList ID="RadioButtonListr_gxfs" runat="server" RepeatDirection="Horizontal">
          <asp:ListItem Value="0" Selected="True">0</asp:ListItem><asp:ListItem Value="1">1</asp:ListItem>
        </asp:RadioButtonList></td></tr>
      <tr><td>单机多开</td><td colspan="3"><asp:RadioButtonList ID="RadioButtonListduo" runat="server" RepeatDirection="Horizontal">
          <asp:ListItem Value="0" Selected="True">否</asp:ListItem><asp:ListItem Value="1">是</asp:ListItem>
        </asp:RadioButtonList></td></tr>
      <tr><td>软件公告</td><td colspan="3"><asp:TextBox ID="TextBoxr_gg" runat="server" TextMode="MultiLine" Rows="3" Columns="60" /></td></tr>
      <tr><td>通知</td><td colspan="3"><asp:TextBox ID="TextBoxr_xytz" runat="server" TextMode="MultiLine" Rows="2" Columns="60" /></td></tr>
      <tr><td>静态数据</td><td colspan="3"><asp:TextBox ID="TextBoxr_jtsj" runat="server" TextMode="MultiLine" Rows="2" Columns="60" /></td></tr>
      <tr><td></td><td colspan="3"><asp:Button ID="ButtonServe" runat="server" Text="保存" /></td></tr>
    </table>
  </form>
</body>
</html>
