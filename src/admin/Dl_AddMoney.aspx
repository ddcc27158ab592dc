<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Dl_AddMoney" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>余额调度</title></head>
<body>
  <form id="form1" runat="server">
    <table>
      <tr><td>子代账号</td><td><asp:TextBox ID="TextBoxzh" runat="server" /></td></tr>
      <tr><td>调度金额</td><td><asp:TextBox ID="TextBoxtdje" runat="server" /></td></tr>
      <tr><td>备注</td><td><asp:TextBox ID="TextBoxbz" runat="server" /></td></tr>
      <tr><td></td><td><asp:Button ID="Buttonjiakuan" runat="server" Text="加款调度" />
        <asp:Button ID="Buttonjiank" runat="server" Text="减款调度" /></td></tr>
    </table>
  </form>
</body>
</html>
