Imports System.Data.SqlClient
Public Class Main_Index
    Inherits System.Web.UI.Page
    Dim gc1 As New dbonet.CommonClass
    Protected Sub Main_Index_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only the value "1" under "leix" in the "Admin" cookie lets the page load; anything else,
        ' or no cookie, redirects to login.
        Dim leix As String = gc1.GetCookie(Page, "Admin", "leix")
        If leix = "1" Then
        Else
            Response.Redirect("../Login.aspx")
            Response.End()
        End If

    End Sub
End Class
