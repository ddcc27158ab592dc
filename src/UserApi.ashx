<%@ WebHandler Language="C#" Class="torvelin.UserApi" %>
