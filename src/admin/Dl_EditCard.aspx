<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Dl_EditCard" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>充值卡编辑</title></head>
<body>
  <form id="form1" runat="server">
    <table>
      <tr><td>卡密</td><td><asp:TextBox ID="TextBoxkm" runat="server" Width="300" /> <asp:Button ID="Buttonghkm" runat="server" Text="更换卡密" /></td></tr>
      <tr><td>备注</td><td><asp:TextBox ID="TextBoxbz" runat="server" /> <asp:Button ID="Buttonxgbz" runat="server" Text="修改备注" /></td></tr>
    </table>
  </form>
</body>
</html>
