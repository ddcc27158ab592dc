Imports System
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.Control
Imports torvelin.dbonet

Partial Class Main_Index1
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' gfun is created anew for each page instance and supplies the cookie reader used by the load
    ''' check.
    ''' </summary>
    Dim gfun As New CommonClass

    Protected Sub Main_Index1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The page renders only when the "Admin" cookie's "leix" value is "2"; otherwise the
        ' request is redirected to the login page.
        If gfun.GetCookie(Page, "Admin", "leix") <> "2" Then
            Response.Redirect("../Login.aspx")
            Response.End()
        End If
    End Sub
End Class
