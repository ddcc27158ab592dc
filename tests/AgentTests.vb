''' <summary>The agent console: sub-agents (list, add, edit, software grants), balance moves and the own password.</summary>
Public Class AgentTests
    <Fact>
    Public Sub ManagerListsSearchesAndPagesOwnSubAgents()
        Dim a As String = Nothing, other As String = Nothing
        ' AgentSite gives this agent no software; the sub-agents are linked to it through sjdl.
        Dim b As Site = Site.AgentSite(a)
        Site.AgentSite(other)
        Dim subs As New List(Of String)
        For i As Integer = 1 To 16
            subs.Add(Site.NewAccount(0, "x", sjdl:=a))
        Next
        Dim foreign As String = Site.NewAccount(0, "x", sjdl:=other)
        b.Get("/admin/Dl_Manager.aspx?action=Pwd")
        Assert.Contains("showDiloger('Dl_Changed.aspx',150,285,", b.Html)
        ' The first page shows the newest sub-agent, subs(15), while the oldest, subs(0), falls to
        ' page 2, as the count is 16.
        Assert.Contains(subs(15), b.Html)
        Assert.DoesNotContain(subs(0), b.Html)
        Assert.DoesNotContain(foreign, b.Html)
        Assert.Matches(">16<", b.Html)
        b.PostBackTo("LinkButtonDown")
        Assert.Contains(subs(0), b.Html)
        Assert.Contains("2/2", b.Html)
        ' A non-numeric page keeps 2/2; a numeric 1 goes back to the first page.
        b.PostBackTo("TextBoxGoTo", "TextBoxGoTo", "x")
        Assert.Contains("2/2", b.Html)
        b.PostBackTo("TextBoxGoTo", "TextBoxGoTo", "1")
        Assert.Contains(subs(15), b.Html)
        Assert.Contains("1/2", b.Html)
        b.Post("ttbSearch", subs(3), "ButtonttbSearch", "搜索")
        Assert.Contains(subs(3), b.Html)
        Assert.DoesNotContain(subs(4), b.Html)
        b.Post("ttbSearch", foreign, "ButtonttbSearch", "搜索")
        ' The search term can still appear on the page, so the check looks for the account
        ' followed by "<", as element text, which a listed row would show.
        Assert.DoesNotContain(foreign & "<", b.Html)
    End Sub

    <Fact>
    Public Sub AddManagerCreatesASubAgentThatCanLogIn()
        Dim a As String = Nothing
        Dim b As Site = Site.AgentSite(a)
        Dim n As String = Site.NewCode()
        b.Get("/admin/Dl_AddManager.aspx")
        ' RadioButtonListzd 1 gives the new sub-agent the right to add its own sub-agents.
        b.Post("TextBoxzh", n, "TextBoxmm", "subpw", "TextBoxdj", "12", "TextBoxbz", "note", "RadioButtonListzd", "1", "ButtonServe", "添加")
        Assert.Equal("添加成功.", b.Alerts())
        Dim r As DataRow = Site.Sql("select * from [glb] where g_zh=@n", "@n", n).Rows(0)
        Assert.Equal(a, r("g_sjdl"))
        ' The password is kept as its MD5 hash, not as typed.
        Assert.Equal(Site.MD5("subpw"), r("g_mm"))
        Assert.Equal(0, CInt(r("g_lx")))
        Assert.True(CBool(r("g_tjzd")))
        Assert.Equal(12D, CDec(r("g_dj")))
        Dim s As New Site
        ' A fresh browser logs in as the new sub-agent and reaches the agent home page.
        s.Login(n, "subpw")
        Assert.Contains("admin/Index1.aspx", s.Url)
    End Sub

    <Fact>
    Public Sub AddManagerChecksRightLevelAndAccount()
        Dim a As String = Nothing
        Dim b As Site = Site.AgentSite(a)
        b.Get("/admin/Dl_AddManager.aspx")
        ' Checks run in order: the level must be numeric, then not below the agent's own, then
        ' account and password must be filled, then the account must be new.
        b.Post("TextBoxzh", Site.NewCode(), "TextBoxmm", "p", "TextBoxdj", "abc", "ButtonServe", "添加")
        Assert.Equal("账号等级输入错误,只能输入数字.", b.Alerts())
        ' The agent's own level here is 10: 5 and 9 are refused, while 10, 11 and 12 pass the
        ' level check.
        b.Post("TextBoxdj", "5", "ButtonServe", "添加")
        Assert.Equal("账号等级不能小于自身等级.", b.Alerts())
        b.Post("TextBoxdj", "10", "TextBoxmm", "", "ButtonServe", "添加")
        Assert.Equal("账号或密码不能为空.", b.Alerts())
        b.Post("TextBoxzh", a, "TextBoxmm", "p", "ButtonServe", "添加")
        Assert.Equal("此账号已经存在.", b.Alerts())

        Dim denied As String = Nothing
        ' An agent created with tjzd False can't add sub-agents, and no account is created.
        Dim d As Site = Site.AgentSite(denied, tjzd:=False)
        Dim n As String = Site.NewCode()
        d.Get("/admin/Dl_AddManager.aspx")
        d.Post("TextBoxzh", n, "TextBoxmm", "p", "TextBoxdj", "10", "ButtonServe", "添加")
        Assert.Equal("您没有添加子代理的权限.", d.Alerts())
        Assert.Null(Site.AccountField(n, "g_id"))
    End Sub

    <Fact>
    Public Sub EditManagerSavesOwnSubAgentOnly()
        Dim a As String = Nothing, other As String = Nothing
        Dim b As Site = Site.AgentSite(a)
        Site.AgentSite(other)
        Dim s As String = Site.NewAccount(0, "old", sjdl:=a)
        b.Get("/admin/Dl_EditManager.aspx?id=" & Site.AccountId(s))
        Assert.Contains("value=""" & s & """", b.Html)
        Dim renamed As String = Site.NewCode()
        ' Renames the sub-agent and changes password, level, remark, state and the add-sub-agent
        ' right in one save.
        b.Post("TextBoxzh", renamed, "TextBoxmm", "newpw", "TextBoxdj", "11", "TextBoxbz", "edited", "RadioButtonListzt", "1", "RadioButtonListzd", "0", "ButtonServe", "保存")
        Assert.Equal("保存成功.", b.Alerts())
        Dim r As DataRow = Site.Sql("select * from [glb] where g_zh=@n", "@n", renamed).Rows(0)
        Assert.Equal(Site.MD5("newpw"), r("g_mm"))
        Assert.Equal("edited", r("g_bz"))
        Assert.True(CBool(r("g_zt")))
        Assert.False(CBool(r("g_tjzd")))
        b.Post("TextBoxdj", "9", "ButtonServe", "保存")
        Assert.Equal("账号等级不能小于自身等级.", b.Alerts())
        ' Renaming to another existing account is refused.
        b.Post("TextBoxdj", "11", "TextBoxzh", other, "ButtonServe", "保存")
        Assert.Equal("此账号已经存在.", b.Alerts())

        Dim foreign As String = Site.NewAccount(0, "x", sjdl:=other)
        ' Another agent's sub-agent is neither shown nor saved; its row is still there afterwards.
        b.Get("/admin/Dl_EditManager.aspx?id=" & Site.AccountId(foreign))
        Assert.DoesNotContain(foreign, b.Html)
        b.Post("TextBoxzh", Site.NewCode(), "TextBoxdj", "11", "ButtonServe", "保存")
        Assert.Equal("保存失败.", b.Alerts())
        Assert.NotNull(Site.AccountField(foreign, "g_id"))

        ' an agent not allowed to add sub-agents can't grant that right either
        Dim denied As String = Nothing
        Dim d As Site = Site.AgentSite(denied, tjzd:=False)
        Dim s2 As String = Site.NewAccount(0, "x", sjdl:=denied, tjzd:=False)
        d.Get("/admin/Dl_EditManager.aspx?id=" & Site.AccountId(s2))
        ' The agent lacks the right itself, so the save succeeds but g_tjzd stays false on the
        ' sub-agent.
        d.Post("RadioButtonListzd", "1", "ButtonServe", "保存")
        Assert.Equal("保存成功.", d.Alerts())
        Assert.False(CBool(Site.AccountField(s2, "g_tjzd")))
    End Sub

    <Fact>
    Public Sub AutManagerGrantsOnlyOwnSoftware()
        Dim c1 As String = Site.NewCode(), c2 As String = Site.NewCode(), c3 As String = Site.NewCode()
        For Each c As String In {c1, c2, c3}
            ' Three softwares share the name "soft" with distinct codes; the tree labels each as
            ' name-code.
            Site.Sql("insert into [rjb](r_mc,r_sbm) values (@m,@c)", "@m", "soft", "@c", c)
        Next
        Dim a As String = Nothing, other As String = Nothing
        Dim b As Site = Site.AgentSite(a, ssrj:=c1 & ", " & c2)
        Site.AgentSite(other, ssrj:=c1 & ", " & c2)
        Dim s As String = Site.NewAccount(0, "x", ssrj:=c1, sjdl:=a)
        b.Get("/admin/Dl_AutManager.aspx?id=" & Site.AccountId(s))
        Assert.Contains("soft-" & c1, b.Html)
        Assert.Contains("soft-" & c2, b.Html)
        Assert.DoesNotContain(c3, b.Html)
        ' nodes in r_id order desc: n0 = c2, n1 = c1 (checked); check c2 too
        Assert.Contains("name=""TreeViewrjsq_cs_1"" type=""checkbox"" checked", b.Html)
        ' Ticking node 0 (c2) while node 1 (c1) stays ticked stores "c2, c1", in node order.
        b.Post("TreeViewrjsq_cs_0", "on", "ButtonServe", "保存")
        Assert.Equal("保存成功.", b.Alerts())
        Assert.Equal(c2 & ", " & c1, Site.AccountField(s, "g_ssrj"))
        ' Unticking both stores an empty grant.
        b.Post("TreeViewrjsq_cs_0", Nothing, "TreeViewrjsq_cs_1", Nothing, "ButtonServe", "保存")
        Assert.Equal("", Site.AccountField(s, "g_ssrj"))

        Dim foreign As String = Site.NewAccount(0, "x", ssrj:=c1, sjdl:=other)
        ' Another agent's sub-agent shows no tree, and saving fails without changing its grant.
        b.Get("/admin/Dl_AutManager.aspx?id=" & Site.AccountId(foreign))
        Assert.DoesNotContain(c1, b.Html)
        b.Post("ButtonServe", "保存")
        Assert.Equal("保存失败.", b.Alerts())
        Assert.Equal(c1, Site.AccountField(foreign, "g_ssrj"))
        ' A non-numeric id only gives a read error.
        b.Get("/admin/Dl_AutManager.aspx?id=x")
        Assert.Equal("读取数据错误.", b.Alerts())
    End Sub

    <Fact>
    Public Sub AddMoneyMovesBalanceBothWays()
        Dim a As String = Nothing
        Dim b As Site = Site.AgentSite(a)
        Dim s As String = Site.NewAccount(0, "x", sjdl:=a)
        b.Get("/admin/Dl_AddMoney.aspx")
        ' Adding 30 moves it from the agent's 100 to the sub-agent: 70 and 30. Taking 10 back
        ' gives 80 and 20.
        b.Post("TextBoxzh", s, "TextBoxtdje", "30", "TextBoxbz", "n", "Buttonjiakuan", "加款调度")
        Assert.Equal("加款调度成功.", b.Alerts())
        Assert.Equal(70D, CDec(Site.AccountField(a, "g_yue")))
        Assert.Equal(30D, CDec(Site.AccountField(s, "g_yue")))
        b.Post("TextBoxtdje", "10", "Buttonjiank", "减款调度")
        Assert.Equal("减款调度成功.", b.Alerts())
        Assert.Equal(80D, CDec(Site.AccountField(a, "g_yue")))
        Assert.Equal(20D, CDec(Site.AccountField(s, "g_yue")))
        ' transfers at the same time: none is lost
        Dim browsers As Site() = Site.Browsers(8, a, "/admin/Dl_AddMoney.aspx")
        ' Eight adds of 1 at once: 80 − 8 = 72 and 20 + 8 = 28.
        Threading.Tasks.Parallel.ForEach(browsers, Sub(w) w.Post("TextBoxzh", s, "TextBoxtdje", "1", "Buttonjiakuan", "加款调度"))
        Assert.Equal(72D, CDec(Site.AccountField(a, "g_yue")))
        Assert.Equal(28D, CDec(Site.AccountField(s, "g_yue")))
        ' Eight takes of 2 at once: 72 + 16 = 88 and 28 − 16 = 12, so no transfer is lost in
        ' either direction.
        Threading.Tasks.Parallel.ForEach(browsers, Sub(w) w.Post("TextBoxzh", s, "TextBoxtdje", "2", "Buttonjiank", "减款调度"))
        Assert.Equal(88D, CDec(Site.AccountField(a, "g_yue")))
        Assert.Equal(12D, CDec(Site.AccountField(s, "g_yue")))
    End Sub

    <Fact>
    Public Sub AddMoneyChecksAmountsBalancesAndOwnership()
        Dim a As String = Nothing, other As String = Nothing
        Dim b As Site = Site.AgentSite(a)
        Site.AgentSite(other)
        ' The sub-agent starts with 5, so taking 6 must fail.
        Dim s As String = Site.NewAccount(0, "x", yue:=5, sjdl:=a)
        Dim foreign As String = Site.NewAccount(0, "x", sjdl:=other)
        b.Get("/admin/Dl_AddMoney.aspx")
        b.Post("TextBoxzh", "", "TextBoxtdje", "1", "Buttonjiakuan", "加款调度")
        Assert.Equal("请填写子代账号.", b.Alerts())
        ' 0, non-numeric and empty amounts all give the same must-be-above-zero message.
        b.Post("TextBoxzh", s, "TextBoxtdje", "0", "Buttonjiakuan", "加款调度")
        Assert.Equal("调度金额必须大于零.", b.Alerts())
        b.Post("TextBoxtdje", "abc", "Buttonjiakuan", "加款调度")
        Assert.Equal("调度金额必须大于零.", b.Alerts())
        b.Post("TextBoxtdje", "", "Buttonjiank", "减款调度")
        Assert.Equal("调度金额必须大于零.", b.Alerts())
        ' 101 exceeds the agent's 100.
        b.Post("TextBoxtdje", "101", "Buttonjiakuan", "加款调度")
        Assert.Equal("自身余额不足,不能调度.", b.Alerts())
        b.Post("TextBoxtdje", "6", "Buttonjiank", "减款调度")
        Assert.Equal("子代余额不足,不能调度.", b.Alerts())
        ' Another agent's sub-agent is reported as not existing for both add and take, and no
        ' balance moves.
        b.Post("TextBoxzh", foreign, "TextBoxtdje", "1", "Buttonjiakuan", "加款调度")
        Assert.Equal("子代账号不存在.", b.Alerts())
        b.Post("Buttonjiank", "减款调度")
        Assert.Equal("子代账号不存在.", b.Alerts())
        Assert.Equal(100D, CDec(Site.AccountField(a, "g_yue")))
        Assert.Equal(5D, CDec(Site.AccountField(s, "g_yue")))
        Assert.Equal(0D, CDec(Site.AccountField(foreign, "g_yue")))
    End Sub

    <Fact>
    Public Sub ChangedChecksAndStoresTheHashedPassword()
        Dim a As String = Nothing
        Dim b As Site = Site.AgentSite(a)
        b.Get("/admin/Dl_Changed.aspx")
        ' A mismatched confirmation is refused even with the right old password, so that check
        ' comes first.
        b.Post("TextBoxys", "pw", "TextBoxxs", "new1", "TextBoxqr", "new2", "ButtonServe", "修改")
        Assert.Equal("两次输入的密码不同.", b.Alerts())
        b.Post("TextBoxys", "wrong", "TextBoxxs", "new1", "TextBoxqr", "new1", "ButtonServe", "修改")
        Assert.Equal("原始密码错误.", b.Alerts())
        b.Post("TextBoxys", "pw", "TextBoxxs", "new1", "TextBoxqr", "new1", "ButtonServe", "修改")
        Assert.Equal("修改成功.", b.Alerts())
        ' The new password is stored as its MD5 hash.
        Assert.Equal(Site.MD5("new1"), Site.AccountField(a, "g_mm"))
        Dim s As New Site
        ' The old password no longer logs in and lands back on Login.aspx, while the new one
        ' reaches the home page.
        s.Login(a, "pw")
        Assert.Contains("Login.aspx", s.Url)
        s.Login(a, "new1")
        Assert.Contains("admin/Index1.aspx", s.Url)
    End Sub
End Class
