Imports Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class SignSoft
    Inherits System.Web.UI.Page

    Private dbHelper As New torvelin.dbonet.CommonClass

    Dim currentUser As String
    ''' <summary>
    ''' currentUser holds the value returned by CheckManagerCookies; it is later compared with the
    ''' r_sszz column, so users whose level is not 1 can only reach their own rows.
    ''' </summary>
    Protected Sub SignSoft_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        currentUser = dbHelper.CheckManagerCookies(Me.Page)

        Dim sjm As String = ""
        Dim rjh As String = ""
        Dim kls As String = ""
        ' The configured Domain takes priority; if it is empty, the request's HTTP_HOST is used
        ' with any port removed, e.g. "abc:8080" gives ym = "abc".
        Dim domain As String = dbHelper.GetConfigString("Domain")
        Dim ym As String = ""
        If domain = "" Then
            sjm = HttpContext.Current.Request.ServerVariables("HTTP_HOST")
            Dim sjms As String() = Split(sjm, ":")
            ym = sjms(0)
        Else
            ym = domain
        End If

        Dim wherezz As String = ""
        If dbHelper.GetLevel() <> 1 Then
            wherezz = " and r_sszz='" & currentUser & "'"
        End If

        Dim ms As New torvelin.dbonet.CommonClass
        ms.SetConfigConn()    '开启连接
        ms.InitConn()   '开启事务
        Dim softId As Integer = 0
        ' If id is missing or not numeric, TryParse leaves softId at 0, so the query matches only
        ' a row with r_id = 0.
        Integer.TryParse(Request.Item("id"), softId)
        Dim drsjm As SqlDataReader
        drsjm = ms.GetReader("select r_sbm from [rjb] where r_id=" & softId & wherezz)
        ' In both branches the reader and the connection are closed before any further work, so
        ' the remote call below runs without holding them.
        If drsjm.Read = True Then
            rjh = drsjm("r_sbm").ToString.Trim
            ms.CloseConn()    '回滚
            drsjm.Close()
            drsjm.Dispose()
            kls = ms.GetConfigString("signkey")
            ' The posted form carries ym, the first 20 characters of the MD5 of the site's
            ' physical root path, the row's r_sbm, the configured signkey and the fixed values
            ' lx=1 and ver=60; the response text is shown unchanged in TextBoxSign.
            TextBoxSign.Text = ms.PostData("http://sign-service.example/jdsys/kapi.php", "ym=" & ym & "&sign=" & dbHelper.MD5(Server.MapPath("/")).Substring(0, 20) & "&sbm=" & rjh & "&key=" & kls & "&lx=1&ver=60")
        Else
            ms.CloseConn()    '回滚
            drsjm.Close()
            drsjm.Dispose()
            ' This is reached when no row has that id, or when the row belongs to another user
            ' under the r_sszz filter.
            TextBoxSign.Text = "无权操作此软件."
        End If

    End Sub

End Class
