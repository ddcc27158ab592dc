<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Main_top1" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>代理控制台</title></head>
<body>
  <b>代理控制台</b> &nbsp; <a href="../Login.aspx" target="_top">退出</a>
</body>
</html>
