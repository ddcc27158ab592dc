<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Main_left" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>菜单</title></head>
<body>
  <p>当前账号: <asp:Label ID="Labeldqzh" runat="server" /></p>
  <ul>
    <li><a href="Main_main.aspx" target="main">我的账号</a></li>
    <li><a href="SoftClass.aspx" target="main">软件列表</a> <a href="SoftClass.aspx?action=add" target="main">添加</a></li>
    <li><a href="StrainClass.aspx" target="main">卡种列表</a> <a href="StrainClass.aspx?action=add" target="main">添加</a></li>
    <li><a href="Cardclass.aspx" target="main">充值卡列表</a> <a href="Cardclass.aspx?action=add" target="main">添加</a></li>
    <li><a href="Userclass.aspx" target="main">会员列表</a> <a href="Userclass.aspx?action=add" target="main">添加</a></li>
    <li><a href="Admin_user_infolist.aspx" target="main">管理列表</a> <a href="AddManager.aspx" target="main">添加</a></li>
    <li><a href="BlackClass.aspx" target="main">黑名单</a> <a href="BlackClass.aspx?action=add" target="main">添加</a></li>
    <li><a href="Cardrecords.aspx" target="main">充值记录</a></li>
    <li><a href="Tryclass.aspx" target="main">试用记录</a></li>
    <li><a href="loglist.aspx" target="main">客户端日志</a></li>
    <li><a href="Aloglist.aspx" target="main">管理日志</a></li>
    <li><a href="../Login.aspx" target="_top">退出</a></li>
  </ul>
</body>
</html>
