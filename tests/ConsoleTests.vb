''' <summary>Both consoles after login: the frameset, the top and menu frames and the home page with the account's own figures.</summary>
Public Class ConsoleTests
    ''' <summary>
    ''' Page names without extension; the redirect test builds "/admin/&lt;name&gt;.aspx" from each
    ''' entry, so each must name a real page of the admin console.
    ''' </summary>
    Private Shared ReadOnly AdminPages As String() = {"Main_Index", "Main_top", "Main_left", "Main_main"}
    ''' <summary>
    ''' Agent console counterparts of AdminPages; the redirect test requires each of these to refuse
    ''' an admin login, and each admin page to refuse an agent login.
    ''' </summary>
    Private Shared ReadOnly AgentPages As String() = {"Index1", "top1", "left1", "main1"}

    <Fact>
    Public Sub AdminConsoleShowsFramesMenuAndOwnSummary()
        ' Reads the seeded admin row before logging in, so the home page figures can be compared
        ' with the stored g_yue, g_dj and g_yxf values.
        Dim r As DataRow = Site.Sql("select * from [glb] where g_zh='admin'").Rows(0)
        Dim b As New Site
        b.Login("admin", "admin888")
        ' Admin login must land on the admin frameset, whose main frame is named "main"; every
        ' menu link below targets that name.
        Assert.Contains("admin/Main_Index.aspx", b.Url)
        For Each f As String In {"Main_top.aspx", "Main_left.aspx", "name=""main"" src=""Main_main.aspx"""}
            Assert.Contains(f, b.Html)
        Next
        ' Called with a relative path after login left the browser in admin/, so it loads the top
        ' frame of the admin console.
        b.Get("Main_top.aspx")
        Assert.Contains("href=""../Login.aspx""", b.Html)
        b.Get("Main_left.aspx")
        Assert.Equal("admin", b.Label("Labeldqzh"))
        For Each link As String In {"Main_main.aspx", "SoftClass.aspx", "SoftClass.aspx?action=add", "StrainClass.aspx?action=add", "Cardclass.aspx?action=add",
                                   "Userclass.aspx?action=add", "Admin_user_infolist.aspx", "AddManager.aspx", "BlackClass.aspx?action=add",
                                   "Cardrecords.aspx", "Tryclass.aspx", "loglist.aspx", "Aloglist.aspx"}
            ' Every menu entry must open in the frame named main; a link without target="main"
            ' would replace the whole frameset.
            Assert.Contains("href=""" & link & """ target=""main""", b.Html)
        Next
        ' The left menu carries its own exit link as well as the top frame's.
        Assert.Contains("href=""../Login.aspx""", b.Html)
        b.Get("Main_main.aspx")
        Assert.Equal("管理员", b.Label("Labellx"))
        Assert.Equal("正常", b.Label("Labelzt"))
        ' Expected text is the stored value put through Math.Round(…, 2).ToString(), so the page
        ' must format each amount the same way as that call does.
        Assert.Equal(Math.Round(CDec(r("g_yue")), 2).ToString(), b.Label("Labelye"))
        Assert.Equal(Math.Round(CDec(r("g_dj")), 2).ToString(), b.Label("Labeldj"))
        Assert.Equal(Math.Round(CDec(r("g_yxf")), 2).ToString(), b.Label("Labelxf"))
    End Sub

    <Fact>
    Public Sub AgentConsoleShowsFramesMenuAndOwnSummary()
        ' Type 0 gives an agent account (it opens Index1), with balance 345.5, parent admin and
        ' tjzd False.
        Dim name As String = Site.NewAccount(0, "pw", yue:=345.5D, sjdl:="admin", tjzd:=False)
        ' Sets the note and spent amount directly so Labelbz and Labelxf have known values: 7 must
        ' show as "7.00", as 345.5 shows as "345.50".
        Site.Sql("update [glb] set g_bz=@b, g_yxf=7 where g_zh=@n", "@b", "note " & name, "@n", name)
        Dim b As New Site
        b.Login(name, "pw")
        Assert.Contains("admin/Index1.aspx", b.Url)
        For Each f As String In {"top1.aspx", "left1.aspx", "name=""main"" src=""main1.aspx"""}
            Assert.Contains(f, b.Html)
        Next
        b.Get("top1.aspx")
        Assert.Contains("href=""../Login.aspx""", b.Html)
        b.Get("left1.aspx")
        Assert.Equal(name, b.Label("Labeldqzh"))
        For Each link As String In {"main1.aspx", "Dl_Manager.aspx", "Dl_Manager.aspx?action=Pwd", "Dl_AddManager.aspx", "Dl_AddMoney.aspx",
                                   "Dl_Userclass.aspx?action=add", "Dl_Cardclass.aspx?action=add", "Dl_StrainClass.aspx", "Dl_Cardrecords.aspx"}
            Assert.Contains("href=""" & link & """ target=""main""", b.Html)
        Next
        b.Get("main1.aspx")
        Assert.Equal("代理商", b.Label("Labellx"))
        Assert.Equal("345.50", b.Label("Labelye"))
        Assert.Equal("7.00", b.Label("Labelxf"))
        Assert.Equal("10.00", b.Label("Labeldj"))
        ' tjzd:=False shows as 禁止, and Labelsj shows the parent account passed as sjdl.
        Assert.Equal("禁止", b.Label("Labelzd"))
        Assert.Equal("admin", b.Label("Labelsj"))
        Assert.Equal("note " & name, b.Label("Labelbz"))
    End Sub

    <Fact>
    Public Sub ConsolePagesWithoutTheRightCookieEndAtTheLogin()
        Dim none As New Site
        ' A Site that never logged in must be sent to Login.aspx from every page of both consoles.
        For Each p As String In AdminPages.Concat(AgentPages)
            none.Get("/admin/" & p & ".aspx")
            Assert.EndsWith("/Login.aspx", none.Url)
        Next
        Dim admin As New Site
        admin.Login("admin", "admin888")
        ' An admin cookie opens none of the agent pages; the loop below checks the reverse for an
        ' agent.
        For Each p As String In AgentPages
            admin.Get("/admin/" & p & ".aspx")
            Assert.EndsWith("/Login.aspx", admin.Url)
        Next
        Dim agent As New Site
        agent.Login(Site.NewAccount(0, "pw"), "pw")
        For Each p As String In AdminPages
            agent.Get("/admin/" & p & ".aspx")
            Assert.EndsWith("/Login.aspx", agent.Url)
        Next
    End Sub

    <Fact>
    Public Sub ExitLinkEndsTheSession()
        Dim b As Site = Site.AdminSite()
        ' Following the top frame's exit link, relative to admin/, must end the session, so a
        ' protected page afterwards redirects to the login.
        b.Get("Main_top.aspx")
        b.Get("../Login.aspx")
        b.Get("/admin/Main_main.aspx")
        Assert.EndsWith("/Login.aspx", b.Url)
        ' Logging in again restores access, which shows the earlier redirect came from the ended
        ' session and not from a broken page.
        b.Login("admin", "admin888")
        b.Get("Main_main.aspx")
        Assert.EndsWith("/admin/Main_main.aspx", b.Url)
    End Sub
End Class
