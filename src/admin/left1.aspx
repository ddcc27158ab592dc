<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Main_left1" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>菜单</title></head>
<body>
  <p>当前账号: <asp:Label ID="Labeldqzh" runat="server" /></p>
  <ul>
    <li><a href="main1.aspx" target="main">我的账号</a></li>
    <li><a href="Dl_Manager.aspx" target="main">子代理列表</a> <a href="Dl_Manager.aspx?action=Pwd" target="main">修改自身密码</a></li>
    <li><a href="Dl_AddManager.aspx" target="main">添加子代理</a> <a href="Dl_AddMoney.aspx" target="main">子代理充值</a></li>
    <li><a href="Dl_Userclass.aspx" target="main">会员列表</a> <a href="Dl_Userclass.aspx?action=add" target="main">添加</a></li>
    <li><a href="Dl_Cardclass.aspx" target="main">充值卡列表</a> <a href="Dl_Cardclass.aspx?action=add" target="main">添加</a></li>
    <li><a href="Dl_StrainClass.aspx" target="main">卡种列表</a></li>
    <li><a href="Dl_Cardrecords.aspx" target="main">充值记录</a></li>
    <li><a href="../Login.aspx" target="_top">退出</a></li>
  </ul>
</body>
</html>
