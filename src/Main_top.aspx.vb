Imports System.Web.UI
Partial Public Class Main_top
    Inherits System.Web.UI.Page
    Dim fsql As New dbonet.DbHelper
    Protected Sub Main_top_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Any request whose Admin cookie value leix is not "1" is redirected to the login page and
        ' ended.
        If fsql.CookieValue(Me.Page, "Admin", "leix") <> "1" Then
            Response.Redirect("../Login.aspx")
            Response.End()
        End If
    End Sub
End Class
