''' <summary>Login.aspx, the program's start: the Admin cookie and the console it opens.</summary>
Public Class LoginTests
    <Fact>
    Public Sub SeededAdminOpensTheAdminConsole()
        Dim b As New Site
        b.Login("admin", "admin888")
        Assert.Contains("admin/Main_Index.aspx", b.Url)
        ' Admin login stores leix=1 and the MD5 of the password in the Admin cookie, not the
        ' password itself.
        Dim c = b.Cookies.GetCookies(New Uri(Site.Root))("Admin")
        Assert.Contains("leix=1", c.Value)
        Assert.Contains("AdminPassword=" & Site.MD5("admin888"), c.Value)
    End Sub

    <Fact>
    Public Sub AgentOpensTheAgentConsole()
        Dim name As String = Site.NewAccount(0, "pw1")
        Dim b As New Site
        b.Login(name, "pw1")
        Assert.Contains("admin/Index1.aspx", b.Url)
        ' An agent's Admin cookie carries the account name as dl_AdminName.
        Assert.Contains("dl_AdminName=" & name, b.Cookies.GetCookies(New Uri(Site.Root))("Admin").Value)
    End Sub

    <Fact>
    Public Sub WrongPasswordUnknownAndLockedAccountsAreRefused()
        Dim b As New Site
        b.Login("admin", "wrong")
        Assert.Contains("密码错误", b.Html)
        ' NewCode makes the unknown name unique, so it cannot match an existing row.
        b.Login("nobody-" & Site.NewCode(), "x")
        Assert.Contains("账号不存在", b.Html)
        Dim name As String = Site.NewAccount(1, "pw2")
        ' g_zt=1 marks the account locked; login is refused and the browser stays on Login.aspx.
        Site.Sql("update [glb] set g_zt=1 where g_zh=@n", "@n", name)
        b.Login(name, "pw2")
        Assert.Contains("账号已锁定", b.Html)
        Assert.Contains("Login.aspx", b.Url)
    End Sub
End Class
