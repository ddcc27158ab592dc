<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Dl_AddCard" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>添加充值卡</title></head>
<body>
  <form id="form1" runat="server">
    <table>
      <tr><td>卡种</td><td><asp:DropDownList ID="DropDownListkz" runat="server" /></td></tr>
      <tr><td>数量</td><td><asp:TextBox ID="NumberBoxsl" runat="server" /></td></tr>
      <tr><td>备注</td><td><asp:TextBox ID="TextBoxbz" runat="server" /></td></tr>
      <tr><td></td><td><asp:Button ID="ButtonServe" runat="server" Text="生成" /></td></tr>
      <tr><td>充值卡</td><td><asp:TextBox ID="TextBoxczk" runat="server" TextMode="MultiLine" Rows="12" Columns="40" /></td></tr>
      <tr><td></td><td><asp:Button ID="Button1" runat="server" Text="下载" /></td></tr>
    </table>
  </form>
</body>
</html>
