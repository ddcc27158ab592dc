Imports System
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.Control
Imports torvelin.dbonet

Partial Class Main_main1
    Inherits System.Web.UI.Page
    Dim gfun As New CommonClass

    Protected Sub Main_main1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The account summary is built only on the first request; postbacks leave the labels as
        ' they are.
        If Not IsPostBack Then
            Dim zh As String = ""
            Dim mm As String = ""

            If gfun.GetCookie(Page, "Admin", "leix") = "2" Then
                zh = gfun.GetCookie(Page, "Admin", "dl_AdminName")
                mm = gfun.GetCookie(Page, "Admin", "dl_AdminPassword")
            Else
                Response.Redirect("../Login.aspx")
                Response.End()
            End If

            ' A matching "leix" value is not enough: an empty name or password cookie also sends
            ' the user to login before any query runs.
            If zh = "" Or mm = "" Then
                Response.Redirect("../Login.aspx")
                Response.End()
            End If

            Dim zt, zd As String
            Dim lx As String = ""
            zt = ""
            zd = ""
            Dim sjdl, dj, ye, xf, bz As String
            sjdl = ""
            dj = ""
            ye = ""
            xf = ""
            bz = ""


            ' The configuration and connection are set up before GetReader, and each exit path
            ' below closes the connection.
            gfun.SetConfigConn()
            gfun.InitConn()
            Dim sdr As SqlDataReader
            ' The query matches the account by the cookie's name and password and accepts only
            ' rows with g_zt=0; each single quote is doubled so the values stay inside their SQL
            ' literals.
            sdr = gfun.GetReader("Select * From [glb] where g_zh='" & zh.Replace("'", "''") & "' and [g_mm]='" & mm.Replace("'", "''") & "' and g_zt=0")
            If IsNothing(sdr) Then
                gfun.CloseConn()

                Response.Redirect("../Login.aspx")
                Response.End()
            End If
            If sdr.Read() Then

                ' A g_lx of 1 or 0 selects one of the two type labels; any other value leaves lx
                ' empty.
                If Convert.ToInt32(sdr("g_lx")) = 1 Then
                    lx = "管理员"
                ElseIf Convert.ToInt32(sdr("g_lx")) = 0 Then
                    lx = "代理商"
                End If
                ' g_zt and g_tjzd are compared as booleans to pick the status and permission
                ' texts.
                If sdr("g_zt") = True Then
                    zt = "锁定"
                ElseIf sdr("g_zt") = False Then
                    zt = "正常"
                End If
                If sdr("g_tjzd") = True Then
                    zd = "允许"
                ElseIf sdr("g_tjzd") = False Then
                    zd = "禁止"
                End If
                sjdl = sdr("g_sjdl").ToString.Trim
                dj = sdr("g_dj").ToString.Trim
                ye = sdr("g_yue").ToString.Trim
                xf = sdr("g_yxf").ToString.Trim
                bz = sdr("g_bz").ToString.Trim
            Else
                gfun.CloseConn()
                sdr.Close()
                sdr.Dispose()

                Response.Redirect("../Login.aspx")
                Response.End()
            End If

            gfun.CloseConn()
            sdr.Close()
            sdr.Dispose()


            If sjdl = "" Then
                sjdl = "无"
            End If
            ' The balance is rounded to two places, and Labelkong gets one &nbsp; for each
            ' character short of 17. For example, "123.45" has 6 characters, so it gets 11 spaces
            ' as left padding.
            Dim y As Decimal = Math.Round(Convert.ToDecimal(ye), 2)
            Dim yys As String = y.ToString
            If 17 - yys.Length > 0 Then
                Labelkong.Text = Space(17 - yys.Length).Replace(" ", "&nbsp;")
            End If

            Labelzt.Text = zt
            ' The price and spent amounts are rounded to two decimals the same way as the balance
            ' before display.
            Labeldj.Text = Math.Round(Convert.ToDecimal(dj), 2).ToString
            Labelzd.Text = zd
            Labelsj.Text = sjdl
            Labelye.Text = yys
            Labelxf.Text = Math.Round(Convert.ToDecimal(xf), 2).ToString
            Labelbz.Text = bz

            Labellx.Text = lx

        End If
    End Sub

End Class
