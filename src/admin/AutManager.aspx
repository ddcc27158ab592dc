<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.AutManager" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>授权软件</title></head>
<body>
  <form id="form1" runat="server">
    <asp:TreeView ID="TreeViewrjsq" runat="server" ShowCheckBoxes="None" />
    <asp:Button ID="ButtonServe" runat="server" Text="保存" />
  </form>
</body>
</html>
