Imports System
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class Main_main
    Inherits System.Web.UI.Page
    Private fsql As New dbonet.DbHelper

    Protected Sub Main_main_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Labels are filled only on the first request; postbacks keep what was rendered.
        If Not IsPostBack Then
            Dim username As String = ""
            Dim password As String = ""
            ' Name and password are read only when the Admin cookie's leix is "1"; otherwise, or
            ' when either value is empty, the user goes to the login page.
            If fsql.CookieValue(Me.Page, "Admin", "leix") = "1" Then
                username = fsql.CookieValue(Me.Page, "Admin", "AdminName")
                password = fsql.CookieValue(Me.Page, "Admin", "AdminPassword")
            Else
                Response.Redirect("../Login.aspx")
                ' Response.End stops the request after the redirect, so code below runs only for
                ' requests that passed these checks.
                Response.End()
            End If
            If username = "" Or password = "" Then
                Response.Redirect("../Login.aspx")
                Response.End()
            End If
            Dim sdr As SqlDataReader
            Dim myid As String = ""
            Dim username_true As String = ""
            Dim mylogopen As String = ""
            Dim myauth As String = ""
            Dim zdjia As String = ""
            Dim myname As String = ""
            Dim u_dj As String = ""
            Dim u_yue As String = ""
            Dim u_yxf As String = ""
            Dim u_bz As String = ""
            fsql.DbOpen()
            fsql.SqlConnOpen()
            ' The row must match both cookie values and have g_zt 0, with each value passed
            ' through SqlStr.
            sdr = fsql.SqlQueryReader("Select * From [glb] where g_zh='" & SqlStr(username) & "' and [g_mm]='" & SqlStr(password) & "' and g_zt=0")
            If IsNothing(sdr) Then
                fsql.SqlConnClose()
                sdr?.Close()
                sdr?.Dispose()
                Response.Redirect("../Login.aspx")
                response.End()
            End If
            ' When no row matches, the connection and reader are closed before redirecting to
            ' login.
            If sdr.read() Then
                myid = sdr("g_id").ToString.Trim
                username_true = sdr("g_zh").ToString.Trim
                ' g_lx 1 shows administrator, 2 shows author padded with non-breaking spaces; any
                ' other value leaves Labellx empty.
                If Convert.ToInt32(sdr("g_lx")) = 1 Then
                    myname = "管理员"
                ElseIf Convert.ToInt32(sdr("g_lx")) = 2 Then
                    myname = "作者  ".Replace(" ", "&nbsp;")
                End If
                ' g_zt and g_tjzd are compared as booleans to choose locked or normal and allowed
                ' or forbidden text.
                If sdr("g_zt") = True Then
                    myauth = "锁定"
                ElseIf sdr("g_zt") = False Then
                    myauth = "正常"
                End If
                If sdr("g_tjzd") = True Then
                    zdjia = "允许"
                ElseIf sdr("g_tjzd") = False Then
                    zdjia = "禁止"
                End If
                mylogopen = sdr("g_sjdl").ToString.Trim
                u_dj = sdr("g_dj").ToString.Trim
                u_yue = sdr("g_yue").ToString.Trim
                u_yxf = sdr("g_yxf").ToString.Trim
                u_bz = sdr("g_bz").ToString.Trim
            Else
                fsql.SqlConnClose()
                sdr.Close()
                sdr.Dispose()
                Response.Redirect("../Login.aspx")
                response.End()
            End If
            fsql.SqlConnClose()
            sdr.Close()
            sdr.Dispose()
            ' An empty g_sjdl is shown as "无".
            If mylogopen = "" Then
                mylogopen = "无"
            End If
            Dim v As Decimal
            Dim k As String
            ' Balance, g_dj and g_yxf are each rounded to two decimals before display.
            v = Math.Round(Convert.ToDecimal(u_yue), 2)
            k = Convert.ToString(v)
            ' Pads Labelkong so the balance text and padding span 17 characters: 123.45 (6
            ' characters) gets 11 non-breaking spaces, and 17 or more characters get none.
            If 17 - k.Length > 0 Then
                Labelkong.Text = Space(17 - k.Length).Replace(" ", "&nbsp;")
            End If
            Labelzt.Text = myauth
            v = Math.Round(Convert.ToDecimal(u_dj), 2)
            Labeldj.Text = v.ToString
            Labelzd.Text = zdjia
            Labelsj.Text = mylogopen
            Labelye.Text = k
            v = Math.Round(Convert.ToDecimal(u_yxf), 2)
            Labelxf.Text = v.ToString
            Labelbz.Text = u_bz
            Labellx.Text = myname
        End If
    End Sub

    ''' <summary>
    ''' Doubles each apostrophe so the value stays inside a quoted SQL literal; Nothing gives an
    ''' empty string.
    ''' </summary>
    Private Function SqlStr(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Return s.Replace("'", "''")
    End Function

End Class
