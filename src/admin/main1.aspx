<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Main_main1" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>我的账号</title></head>
<body>
  <form id="form1" runat="server">
    <table>
      <tr><td>账号类型</td><td><asp:Label ID="Labellx" runat="server" /></td></tr>
      <tr><td>账号状态</td><td><asp:Label ID="Labelzt" runat="server" /></td></tr>
      <tr><td>账号等级</td><td><asp:Label ID="Labeldj" runat="server" /></td></tr>
      <tr><td>添加子代理</td><td><asp:Label ID="Labelzd" runat="server" /></td></tr>
      <tr><td>上级代理</td><td><asp:Label ID="Labelsj" runat="server" /></td></tr>
      <tr><td>账号余额</td><td><asp:Label ID="Labelye" runat="server" /><asp:Label ID="Labelkong" runat="server" /></td></tr>
      <tr><td>已消费额</td><td><asp:Label ID="Labelxf" runat="server" /></td></tr>
      <tr><td>备注</td><td><asp:Label ID="Labelbz" runat="server" /></td></tr>
    </table>
  </form>
</body>
</html>
