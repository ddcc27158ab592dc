''' <summary>
''' Signs a console account in against glb and sets the Admin cookie that the back office reads.
''' Showing the page for the first time expires that cookie, which is why the logout link lands
''' here. The button looks the account up by g_zh as a parameter, compares g_mm with CoreMD5 of the
''' typed password and refuses accounts whose g_zt is true. When g_lx is 0, the keys get the dl_
''' prefix, leix becomes "2" and Index1.aspx opens; otherwise leix is "1" and Main_Index.aspx opens.
''' </summary>
Public Class Login
    Inherits System.Web.UI.Page

    '打开登录页 (后台的退出链接也指向这里): 使 Admin Cookie 过期
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            Response.Cookies.Add(New HttpCookie("Admin") With {.Path = "/", .Expires = Now.AddDays(-1)})
        End If
    End Sub

    '登录: 核对 glb 的账号、MD5 密码和状态, 写入 Admin Cookie, 打开管理员/作者或代理的后台
    Protected Sub Buttondl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Buttondl.Click
        Dim zh As String = Trim(TextBoxzh.Text)
        Dim dt As DataTable = dbonet.DbCore.CoreParamTable("select * from [glb] where g_zh=@n", "@n", zh)
        If zh = "" OrElse dt.Rows.Count = 0 Then
            Labelts.Text = "账号不存在."
        ElseIf CStr(dt.Rows(0)("g_mm")) <> dbonet.DbCore.CoreMD5(TextBoxmm.Text) Then
            Labelts.Text = "密码错误."
        ElseIf CBool(dt.Rows(0)("g_zt")) Then
            Labelts.Text = "账号已锁定."
        Else
            Dim agent As Boolean = CInt(dt.Rows(0)("g_lx")) = 0
            Dim prefix As String = If(agent, "dl_", "")
            Dim cookie As New HttpCookie("Admin")
            cookie.Values("leix") = If(agent, "2", "1")
            cookie.Values(prefix & "AdminName") = HttpUtility.UrlEncode(CStr(dt.Rows(0)("g_zh")))
            cookie.Values(prefix & "AdminPassword") = CStr(dt.Rows(0)("g_mm"))
            cookie.Path = "/"
            Response.Cookies.Add(cookie)
            Response.Redirect(If(agent, "admin/Index1.aspx", "admin/Main_Index.aspx"), False)
        End If
    End Sub
End Class
