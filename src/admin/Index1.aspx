<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Main_Index1" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>代理控制台</title></head>
<frameset rows="50,*">
  <frame name="top" src="top1.aspx" scrolling="no" />
  <frameset cols="180,*">
    <frame name="left" src="left1.aspx" />
    <frame name="main" src="main1.aspx" />
  </frameset>
</frameset>
</html>
