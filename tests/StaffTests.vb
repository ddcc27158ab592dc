Imports System.Text.RegularExpressions

''' <summary>The admin console's staff accounts: list, add, edit, software grants.</summary>
Public Class StaffTests
    ''' <summary>A fresh account of type lx (1 admin, 2 author) logged in; its name in <paramref name="name"/>.</summary>
    Private Shared Function StaffSite(ByVal lx As Integer, ByRef name As String, Optional ByVal tjzd As Boolean = True) As Site
        ' Creates the account with password "pw", forwarding tjzd so a caller can turn that flag
        ' off. The name comes back through the ByRef parameter so the test can use both the
        ' logged-in Site and the account name.
        name = Site.NewAccount(lx, "pw", tjzd:=tjzd)
        Dim b As New Site
        b.Login(name, "pw")
        ' A login counts only once the browser lands on Main_Index.aspx, so a failed login stops
        ' the test here instead of at a later, less clear assertion.
        Assert.Contains("admin/Main_Index.aspx", b.Url)
        Return b
    End Function

    ''' <summary>The form fields that check the list rows of the given accounts.</summary>
    Private Shared Function Checks(ByVal html As String, ByVal ParamArray accounts() As String) As String()
        ' Turns account names into the ids that the list page writes into hidden inputs, so rows
        ' are matched by id and not by visible text.
        Dim ids As List(Of String) = accounts.Select(Function(a) Site.AccountId(a)).ToList()
        Dim f As New List(Of String)
        ' Each list row renders its chkId checkbox directly followed by a hidden input holding the
        ' row id. Group 1 captures the rptList$ctlNN$ prefix and group 2 the id, so the pattern
        ' depends on that exact attribute order and spacing.
        For Each m As Match In Regex.Matches(html, "name=""(rptList\$ctl\d+\$)chkId"" /><input type=""hidden""[^>]*value=""(\d+)""")
            ' A matching row adds its field name with the value "on", as a ticked checkbox posts.
            ' The result is a flat name/value list that can be joined straight onto Post's
            ' arguments.
            If ids.Contains(m.Groups(2).Value) Then f.AddRange({m.Groups(1).Value & "chkId", "on"})
        Next
        ' Each account adds two entries, so passing a and victim must give 4. A requested account
        ' missing from the page, or shown twice, changes the count and fails here.
        Assert.Equal(accounts.Length * 2, f.Count)
        Return f.ToArray()
    End Function

    ''' <summary>The software nodes of the grant tree: text "name-code" to (checkbox field, checked).</summary>
    Private Shared Function Nodes(ByVal html As String) As Dictionary(Of String, Tuple(Of String, Boolean))
        Dim d As New Dictionary(Of String, Tuple(Of String, Boolean))
        ' Group 1 is the checkbox field name, group 2 succeeds only when the node renders
        ' checked="checked", and group 3 is the span text used as the key.
        For Each m As Match In Regex.Matches(html, "<input name=""(TreeViewrjsq_cs_\d+)"" type=""checkbox""( checked=""checked"")? /><span[^>]*>([^<]*)</span>")
            ' Nodes with the same text overwrite each other, so lookups are only reliable when
            ' every "name-code" text in the tree is distinct.
            d(m.Groups(3).Value) = Tuple.Create(m.Groups(1).Value, m.Groups(2).Success)
        Next
        Return d
    End Function

    <Fact>
    Public Sub ListSearchesPagesAndOpensDialogs()
        Dim a As String = Nothing
        Dim b As Site = StaffSite(1, a)
        Dim tag As String = Site.NewCode()
        Dim accts As New List(Of String)
        For i As Integer = 1 To 16
            accts.Add(Site.NewAccount(0, "x"))
            ' Marks each new account's g_bz with one fresh tag, so searching for the tag returns
            ' exactly these 16 rows and no others.
            Site.Sql("update [glb] set g_bz=@t where g_zh=@n", "@t", tag, "@n", accts(i - 1))
        Next
        b.Get("/admin/Admin_user_infolist.aspx")
        b.Post("ttbSearch", tag, "ButtonttbSearch", "搜索")
        Assert.Contains("<span id=""LabelAllRs"">16</span>", b.Html)
        ' With 16 matches the pager reads 1/2. The last-created account is on page 1 and the
        ' first-created one is not, so the list puts later rows first.
        Assert.Contains("1/2", b.Html)
        Assert.Contains(accts(15), b.Html)
        Assert.DoesNotContain(accts(0), b.Html)
        ' Every row's edit and grant links open dialogs whose URLs carry the account id.
        Assert.Contains("showDiloger('EditManager.aspx?id=" & Site.AccountId(accts(15)) & "'", b.Html)
        Assert.Contains("showDiloger('AutManager.aspx?id=" & Site.AccountId(accts(15)) & "'", b.Html)
        b.PostBackTo("LinkButtonDown")
        Assert.Contains("2/2", b.Html)
        Assert.Contains(accts(0), b.Html)
        ' A non-numeric go-to value leaves the pager on page 2 rather than failing; posting "1"
        ' then jumps back to 1/2.
        b.PostBackTo("TextBoxGoTo", "TextBoxGoTo", "x")
        Assert.Contains("2/2", b.Html)
        b.PostBackTo("TextBoxGoTo", "TextBoxGoTo", "1")
        Assert.Contains("1/2", b.Html)

        ' an author sees self and own sub-accounts only
        Dim au As String = Nothing
        Dim s As Site = StaffSite(2, au)
        Dim subAcct As String = Site.NewAccount(0, "x", sjdl:=au)
        s.Get("/admin/Admin_user_infolist.aspx")
        ' A count of 2 is the author plus the one sub-account whose sjdl names the author.
        Assert.Contains("<span id=""LabelAllRs"">2</span>", s.Html)
        Assert.Contains(subAcct, s.Html)
        ' The admin account made earlier in this test must not show up in the author's list.
        Assert.DoesNotContain(a, s.Html)
    End Sub

    <Fact>
    Public Sub DeleteCheckedKeepsOwnAccountAndAnAuthorsReach()
        Dim a As String = Nothing
        Dim b As Site = StaffSite(1, a)
        Dim victim As String = Site.NewAccount(0, "x")
        b.Get("/admin/Admin_user_infolist.aspx")
        b.Post("ttbSearch", a, "ButtonttbSearch", "搜索")
        ' Running operation "1" with nothing ticked gives the empty-selection alert, and posting
        ' an empty operation gives the choose-an-operation alert.
        b.Post("DropDownListcz", "1", "Buttonzhix", "执行")
        Assert.Equal("至少选择一项.", b.Alerts())
        b.Post("DropDownListcz", "", "Buttonzhix", "执行")
        Assert.Equal("请选择操作方式.", b.Alerts())
        ' Setting victim's g_bz to the admin's name makes the same search return both the admin's
        ' row and victim's row, so both can be ticked.
        Site.Sql("update [glb] set g_bz=@t where g_zh=@n", "@t", a, "@n", victim)
        b.Post("ttbSearch", a, "ButtonttbSearch", "搜索")
        ' Ticks both rows, the caller's own included. The alert reports 2 deleted, yet the asserts
        ' below show that only victim is gone.
        b.Post(Checks(b.Html, a, victim).Concat({"DropDownListcz", "1", "Buttonzhix", "执行"}).ToArray())
        Assert.Equal("成功删除选中数据:2个", b.Alerts())
        Assert.Null(Site.AccountField(victim, "g_id"))
        Assert.NotNull(Site.AccountField(a, "g_id"))

        ' an author deletes own sub-accounts only
        Dim au As String = Nothing
        Dim s As Site = StaffSite(2, au)
        Dim subAcct As String = Site.NewAccount(0, "x", sjdl:=au)
        s.Get("/admin/Admin_user_infolist.aspx")
        ' The author ticks self and sub-account. Only the sub-account is removed, and the author's
        ' own row survives as it did for the admin.
        s.Post(Checks(s.Html, au, subAcct).Concat({"DropDownListcz", "1", "Buttonzhix", "执行"}).ToArray())
        Assert.Null(Site.AccountField(subAcct, "g_id"))
        Assert.NotNull(Site.AccountField(au, "g_id"))
    End Sub

    <Fact>
    Public Sub DeleteAllAccountsButOwnIsForAdminsOnly()
        Dim au As String = Nothing
        Dim s As Site = StaffSite(2, au)
        s.Get("/admin/Admin_user_infolist.aspx")
        ' Operation "2" is the clear-all job. An author gets the no-permission alert, and the
        ' seeded "admin" account must still exist.
        s.Post("DropDownListcz", "2", "Buttonzhix", "执行")
        Assert.Equal("无权限执行此操作.", s.Alerts())
        Assert.NotNull(Site.AccountField("admin", "g_id"))

        ' the job deletes every account but the caller's, the seeded admin too: put them back afterwards
        Dim a As String = Nothing
        Dim b As Site = StaffSite(1, a)
        ' Copies every other account before the destructive job so the Finally block can put back
        ' whatever it removed.
        Dim before As DataTable = Site.Sql("select * from [glb] where g_zh<>@n", "@n", a)
        Try
            b.Get("/admin/Admin_user_infolist.aspx")
            b.Post("DropDownListcz", "2", "Buttonzhix", "执行")
            Assert.Equal("成功清空所有账号.", b.Alerts())
            ' Counts only ids below the caller's, so rows with larger ids are not required to be
            ' gone for this check to pass.
            Assert.Equal(0, CInt(Site.Value("select count(*) from [glb] where g_zh<>@n and g_id<@i", "@n", a, "@i", CInt(Site.AccountId(a)))))
            Assert.NotNull(Site.AccountField(a, "g_id"))
        Finally
            ' Re-inserts only rows that are now missing, with their original g_id and stored hash,
            ' so surviving rows are not duplicated.
            For Each r As DataRow In before.Rows
                If Site.AccountField(CStr(r("g_zh")), "g_id") Is Nothing Then
                    Site.Sql("insert into [glb](g_id,g_zh,g_mm,g_dj,g_yue,g_yxf,g_bz,g_zt,g_lx,g_ssrj,g_tjzd,g_sjdl) values (@i,@n,@m,@d,@y,@x,@b,@z,@l,@s,@t,@j)",
                             "@i", r("g_id"), "@n", r("g_zh"), "@m", r("g_mm"), "@d", r("g_dj"), "@y", r("g_yue"), "@x", r("g_yxf"), "@b", r("g_bz"),
                             "@z", r("g_zt"), "@l", r("g_lx"), "@s", r("g_ssrj"), "@t", r("g_tjzd"), "@j", r("g_sjdl"))
                End If
            Next
        End Try
        ' Logging in as the seeded admin after the restore shows the restored row is usable again
        ' with its old password.
        Dim admin As New Site
        admin.Login("admin", "admin888")
        Assert.Contains("admin/Main_Index.aspx", admin.Url)
    End Sub

    <Fact>
    Public Sub AddManagerAddsAnAccountThatCanLogIn()
        Dim a As String = Nothing
        Dim b As Site = StaffSite(1, a)
        Dim n As String = Site.NewCode()
        b.Get("/admin/AddManager.aspx")
        ' The asserts below show the password is stored as its MD5 hash and that RadioButtonListzd
        ' "1" becomes a true g_tjzd.
        b.Post("TextBoxzh", n, "TextBoxmm", "newpw", "RadioButtonListlx", "2", "RadioButtonListzd", "1", "TextBoxdj", "12", "TextBoxyue", "30", "TextBoxbz", "note", "ButtonServe", "添加")
        Assert.Equal("添加成功.", b.Alerts())
        Dim r As DataRow = Site.Sql("select * from [glb] where g_zh=@n", "@n", n).Rows(0)
        Assert.Equal(Site.MD5("newpw"), r("g_mm"))
        Assert.Equal(2, CInt(r("g_lx")))
        Assert.True(CBool(r("g_tjzd")))
        Assert.Equal(30D, CDec(r("g_yue")))
        Assert.Equal("note", r("g_bz"))
        Dim s As New Site
        s.Login(n, "newpw")
        Assert.Contains("admin/Main_Index.aspx", s.Url)

        ' These posts each clear the previous error and cause the next one: a non-numeric level,
        ' then a bad balance, then an empty password, then the already-used name n.
        b.Post("TextBoxzh", Site.NewCode(), "TextBoxdj", "abc", "ButtonServe", "添加")
        Assert.Equal("账号等级输入错误,只能输入数字.", b.Alerts())
        b.Post("TextBoxdj", "10", "TextBoxyue", "x", "ButtonServe", "添加")
        Assert.Equal("账号余额输入错误,只能输入数字.", b.Alerts())
        b.Post("TextBoxyue", "0", "TextBoxmm", "", "ButtonServe", "添加")
        Assert.Equal("用户名或密码不能为空.", b.Alerts())
        b.Post("TextBoxzh", n, "TextBoxmm", "p", "ButtonServe", "添加")
        Assert.Equal("此账号已经存在.", b.Alerts())
    End Sub

    <Fact>
    Public Sub AddManagerLetsAnAuthorAddOnlyOwnAgentsWhenAllowed()
        Dim denied As String = Nothing
        ' With tjzd off, the author's add attempt is refused with the no-permission alert.
        Dim d As Site = StaffSite(2, denied, tjzd:=False)
        d.Get("/admin/AddManager.aspx")
        d.Post("TextBoxzh", Site.NewCode(), "TextBoxmm", "p", "ButtonServe", "添加")
        Assert.Equal("无权限添加代理.", d.Alerts())

        Dim au As String = Nothing
        Dim s As Site = StaffSite(2, au)
        Dim n As String = Site.NewCode()
        s.Get("/admin/AddManager.aspx")
        ' The author posts type 1 and sjdl "admin", but the stored row gets g_lx 0 and g_sjdl set
        ' to the author. Its login lands on Index1.aspx, not Main_Index.aspx.
        s.Post("TextBoxzh", n, "TextBoxmm", "agpw", "RadioButtonListlx", "1", "TextBoxsjdl", "admin", "ButtonServe", "添加")
        Assert.Equal("添加成功.", s.Alerts())
        Assert.Equal(0, CInt(Site.AccountField(n, "g_lx")))
        Assert.Equal(au, Site.AccountField(n, "g_sjdl"))
        Dim g As New Site
        g.Login(n, "agpw")
        Assert.Contains("admin/Index1.aspx", g.Url)
    End Sub

    <Fact>
    Public Sub EditManagerSavesAndChangesThePasswordOnlyWhenGiven()
        Dim a As String = Nothing
        Dim b As Site = StaffSite(1, a)
        Dim t As String = Site.NewAccount(0, "oldpw")
        ' A non-numeric id gives the read-error alert instead of loading a form.
        b.Get("/admin/EditManager.aspx?id=abc")
        Assert.Equal("读取数据错误.", b.Alerts())
        b.Get("/admin/EditManager.aspx?id=" & Site.AccountId(t))
        Assert.Equal(t, Site.FormFields(b.Html)("TextBoxzh"))
        b.Post("TextBoxyue", "x", "ButtonServe", "保存")
        Assert.Equal("账号余额输入错误,只能输入数字.", b.Alerts())
        b.Post("TextBoxyue", "0", "TextBoxzh", "", "ButtonServe", "保存")
        Assert.Equal("用户名不能为空.", b.Alerts())
        b.Post("TextBoxzh", a, "ButtonServe", "保存")
        Assert.Equal("此账号已经存在.", b.Alerts())
        ' No password is posted here, and the assert below shows the stored hash still matches
        ' "oldpw".
        b.Post("TextBoxzh", t, "TextBoxyue", "50", "TextBoxbz", "edited", "RadioButtonListzd", "0", "ButtonServe", "保存")
        Assert.Equal("保存成功.", b.Alerts())
        Assert.Equal(Site.MD5("oldpw"), Site.AccountField(t, "g_mm"))
        Assert.Equal(50D, CDec(Site.AccountField(t, "g_yue")))
        Assert.Equal("edited", Site.AccountField(t, "g_bz"))
        Assert.False(CBool(Site.AccountField(t, "g_tjzd")))
        ' Giving a password replaces the hash, which is shown by logging in with "newpw".
        b.Post("TextBoxmm", "newpw", "ButtonServe", "保存")
        Assert.Equal("保存成功.", b.Alerts())
        Dim g As New Site
        g.Login(t, "newpw")
        Assert.Contains("admin/Index1.aspx", g.Url)
    End Sub

    <Fact>
    Public Sub EditManagerLimitsAnAuthor()
        Dim au As String = Nothing
        Dim s As Site = StaffSite(2, au)
        Dim subAcct As String = Site.NewAccount(0, "x", sjdl:=au)
        Dim other As String = Site.NewAccount(0, "x")
        s.Get("/admin/EditManager.aspx?id=" & Site.AccountId(subAcct))
        ' The note on the author's sub-account is saved, but the posted type 1 is ignored and g_lx
        ' stays 0.
        s.Post("TextBoxbz", "bysub", "RadioButtonListlx", "1", "ButtonServe", "保存")
        Assert.Equal("保存成功.", s.Alerts())
        Assert.Equal("bysub", Site.AccountField(subAcct, "g_bz"))
        Assert.Equal(0, CInt(Site.AccountField(subAcct, "g_lx")))
        s.Get("/admin/EditManager.aspx?id=" & Site.AccountId(au))
        ' On the author's own account the balance of 9 is saved, while the note is ignored and
        ' g_bz stays empty.
        s.Post("TextBoxbz", "byself", "TextBoxyue", "9", "ButtonServe", "保存")
        Assert.Equal("保存成功.", s.Alerts())
        Assert.Equal("", Site.AccountField(au, "g_bz"))
        Assert.Equal(9D, CDec(Site.AccountField(au, "g_yue")))
        s.Get("/admin/EditManager.aspx?id=" & Site.AccountId(other))
        ' An account outside the author's reach loads an empty form. Posting a full form anyway
        ' gives the save-failed alert and leaves g_bz unchanged.
        Assert.Equal("", Site.FormFields(s.Html)("TextBoxzh"))
        s.Post("TextBoxzh", other, "TextBoxdj", "10", "TextBoxyue", "0", "TextBoxyxf", "0", "TextBoxbz", "byother", "ButtonServe", "保存")
        Assert.Equal("保存失败.", s.Alerts())
        Assert.Equal("", Site.AccountField(other, "g_bz"))
    End Sub

    <Fact>
    Public Sub AutManagerGrantsCheckedSoftwareToAgentsOnly()
        Dim a As String = Nothing
        Dim b As Site = StaffSite(1, a)
        ' Two software entries owned by the admin, both named "soft", so their tree nodes read
        ' "soft-" followed by each code.
        Dim s1 As String = Site.NewSoft(a, "soft"), s2 As String = Site.NewSoft(a, "soft")
        Dim t As String = Site.NewAccount(0, "x")
        b.Get("/admin/AutManager.aspx?id=" & Site.AccountId(t))
        Dim n = Nodes(b.Html)
        b.Post(n("soft-" & s1).Item1, "on", n("soft-" & s2).Item1, "on", "ButtonServe", "保存")
        Assert.Equal("保存成功.", b.Alerts())
        ' g_ssrj holds the granted codes joined by ", ", with s2 before s1, the reverse of
        ' creation order.
        Assert.Equal(s2 & ", " & s1, Site.AccountField(t, "g_ssrj"))
        b.Get("/admin/AutManager.aspx?id=" & Site.AccountId(t))
        ' Reloading the grant page renders an already granted node as checked.
        Assert.True(Nodes(b.Html)("soft-" & s1).Item2)
        b.Get("/admin/AutManager.aspx?id=" & Site.AccountId(a))
        ' The admin account is type 1 and cannot receive grants, so saving gives the agents-only
        ' failure alert.
        b.Post("ButtonServe", "保存")
        Assert.Equal("保存失败,只有代理才需授权.", b.Alerts())

        ' an author grants own software to own agents
        Dim au As String = Nothing
        Dim s As Site = StaffSite(2, au)
        Dim own As String = Site.NewSoft(au, "soft")
        Dim subAcct As String = Site.NewAccount(0, "x", sjdl:=au)
        s.Get("/admin/AutManager.aspx?id=" & Site.AccountId(subAcct))
        n = Nodes(s.Html)
        ' The author's tree holds exactly one node: the author's own software, and none of the
        ' admin's.
        Assert.Equal(1, n.Count)
        s.Post(n("soft-" & own).Item1, "on", "ButtonServe", "保存")
        Assert.Equal("保存成功.", s.Alerts())
        ' A single grant is stored as the bare code, with no separator.
        Assert.Equal(own, Site.AccountField(subAcct, "g_ssrj"))
    End Sub
End Class
