<%@ Page Language="C#" AutoEventWireup="false" Inherits="torvelin.Main_Index" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><title>管理控制台</title></head>
<frameset rows="50,*">
  <frame name="top" src="Main_top.aspx" scrolling="no" />
  <frameset cols="180,*">
    <frame name="left" src="Main_left.aspx" />
    <frame name="main" src="Main_main.aspx" />
  </frameset>
</frameset>
</html>
