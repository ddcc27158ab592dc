Imports System.Data.SqlClient
Public Class Main_left
    Inherits System.Web.UI.Page
    Dim gc1 As New dbonet.CommonClass
    Protected Sub Main_left_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' This is the same "leix" check as the index page; when it passes, the label shows the
        ' AdminName value from the same "Admin" cookie.
        Dim leix As String = gc1.GetCookie(Page, "Admin", "leix")
        If leix = "1" Then
            Labeldqzh.Text = gc1.GetCookie(Page, "Admin", "AdminName")
        Else
            Response.Redirect("../Login.aspx")
            Response.End()
        End If

    End Sub
End Class
