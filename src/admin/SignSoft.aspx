<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.SignSoft" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>软件签名</title></head>
<body>
  <form id="form1" runat="server">
    <asp:TextBox ID="TextBoxSign" runat="server" TextMode="MultiLine" ReadOnly="true" Rows="6" Columns="60" />
  </form>
</body>
</html>
