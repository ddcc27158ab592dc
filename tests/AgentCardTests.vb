''' <summary>The agent console: its members, cards, card types and recharge records.</summary>
Public Class AgentCardTests
    ''' <summary>
    ''' Inserts a member row for the given software and agent, with password 'pw' and machine code
    ''' 'M1', then reads its y_id back by the fresh account code. The code from Site.NewCode is what
    ''' makes that lookup find exactly this row. zt sets y_zt (1 unless given) and pl sets y_pl,
    ''' which the list tests use for the state filter and the sort.
    ''' </summary>
    Private Shared Function NewMember(ByVal soft As String, ByVal agent As String, Optional ByVal zt As Integer = 1, Optional ByVal pl As Integer = 0) As Integer
        Dim zh As String = Site.NewCode()
        Site.Sql("insert into [yhb](y_zh,y_mm,y_jqm,y_ssrj,y_ssdl,y_zt,y_pl) values (@z,'pw','M1',@s,@d,@t,@p)", "@z", zh, "@s", soft, "@d", agent, "@t", zt, "@p", pl)
        Return CInt(Site.Value("select y_id from [yhb] where y_zh=@z", "@z", zh))
    End Function

    ''' <summary>
    ''' Inserts a card owned by the agent with a 20-character upper-cased key, k_sj 30 and an empty
    ''' remark, then returns its k_id looked up by that key. fk sets k_fk, which the freeze tests
    ''' flip between 1 and 2.
    ''' </summary>
    Private Shared Function NewCard(ByVal soft As String, ByVal agent As String, Optional ByVal fk As Integer = 1) As Integer
        Dim km As String = Site.NewCode(20).ToUpper()
        Site.Sql("insert into [kb](k_km,k_sj,k_zkr,k_ssrj,k_bz,k_fk) values (@k,30,@d,@s,'',@f)", "@k", km, "@d", agent, "@s", soft, "@f", fk)
        Return CInt(Site.Value("select k_id from [kb] where k_km=@k", "@k", km))
    End Function

    ''' <summary>
    ''' Inserts a card type whose name is a fresh code, with prefix 'T', k_sj 30 and a_klws 1, and
    ''' returns the name. zt is stored in a_zt; the type tests show 0 as listed for every granted
    ''' agent and 2 as listed only for the agent in a_klssrj's a_klssdl column, so agent is passed
    ''' only for state 2 types.
    ''' </summary>
    Private Shared Function NewStrain(ByVal soft As String, ByVal zt As Integer, Optional ByVal price As Decimal = 3, Optional ByVal agent As String = "") As String
        Dim mc As String = Site.NewCode()
        Site.Sql("insert into [ajg](a_klmc,a_klsj,a_klssrj,a_kljg,a_klkt,a_zt,a_klws,a_klssdl) values (@m,30,@s,@p,'T',@z,1,@d)",
                 "@m", mc, "@s", soft, "@p", price, "@z", zt, "@d", agent)
        Return mc
    End Function

    Private Shared Function Col(ByVal table As String, ByVal column As String, ByVal idColumn As String, ByVal id As Integer) As Object
        Return Site.Value("select " & column & " from [" & table & "] where " & idColumn & "=@i", "@i", id)
    End Function

    <Fact>
    Public Sub UserclassListsFiltersPagesAndLocksOwnMembers()
        Dim a As String = Nothing, other As String = Nothing
        Dim s1 As String = Site.NewSoft(), s2 As String = Site.NewSoft()
        ' a is set by AgentSite to the new agent's account, granted both s1 and s2; other below is
        ' a second agent on s1 whose rows must never show.
        Dim b As Site = Site.AgentSite(a, s1 & ", " & s2)
        Site.AgentSite(other, s1)
        Dim ids As New List(Of Integer)
        For i As Integer = 1 To 16
            ids.Add(NewMember(s1, a, pl:=i))
        Next
        Dim m2 As Integer = NewMember(s2, a, zt:=2)
        Dim foreign As Integer = NewMember(s1, other)
        b.Get("/admin/Dl_Userclass.aspx?action=add")
        Assert.Contains("showDiloger('Dl_AddUser.aspx',240,400,'会员账号添加')", b.Html)
        Assert.Contains("<option selected=""selected"" value="""">全部软件</option>", b.Html)
        ' 17 is the agent's own member count: 16 in s1 plus m2 in s2, with the foreign member not
        ' counted.
        Assert.Contains(">17<", b.Html)
        Assert.Contains(CStr(Col("yhb", "y_zh", "y_id", m2)), b.Html)
        Assert.DoesNotContain(CStr(Col("yhb", "y_zh", "y_id", foreign)), b.Html)
        Assert.Contains("Dl_EditUser.aspx?id=" & m2, b.Html)
        ' paging and the login-frequency sort
        Assert.DoesNotContain("Dl_EditUser.aspx?id=" & ids(0) & "'", b.Html)
        b.PostBackTo("LinkButtonDown")
        Assert.Contains("2/2", b.Html)
        ' A non-numeric page number keeps the current page, still 2/2, instead of jumping or
        ' failing.
        b.PostBackTo("TextBoxGoTo", "TextBoxGoTo", "x")
        Assert.Contains("2/2", b.Html)
        Assert.Contains("Dl_EditUser.aspx?id=" & ids(0) & "'", b.Html)
        b.PostBackTo("CheckBoxpl2", "CheckBoxpl2", "on")
        ' ids(15) was made with pl 16 and ids(14) with pl 15, so with the sort on, the larger y_pl
        ' comes first in the markup.
        Assert.True(b.Html.IndexOf("id=" & ids(15) & "'") < b.Html.IndexOf("id=" & ids(14) & "'"))
        ' filters: software, state, search
        b.PostBackTo("DropDownListrj", "DropDownListrj", s2)
        ' Only m2 belongs to s2, so the count drops to 1.
        Assert.Contains(">1<", b.Html)
        ' The software filter is cleared in the same post; filter value 8 shows m2, made with
        ' state 2, and hides ids(3), which has state 1.
        b.PostBackTo("DropDownList2", "DropDownListrj", "", "DropDownList2", "8")
        Assert.Contains("Dl_EditUser.aspx?id=" & m2, b.Html)
        Assert.DoesNotContain("Dl_EditUser.aspx?id=" & ids(3) & "'", b.Html)
        ' Searching by ids(3)'s account with the state filter cleared returns that member and not
        ' its neighbour ids(4).
        b.Post("DropDownList2", "", "ttbSearch", CStr(Col("yhb", "y_zh", "y_id", ids(3))), "ButtonttbSearch", "搜索")
        Assert.Contains("Dl_EditUser.aspx?id=" & ids(3) & "'", b.Html)
        Assert.DoesNotContain("Dl_EditUser.aspx?id=" & ids(4) & "'", b.Html)
        ' batch: lock, unlock, unbind the checked rows
        b.Post(b.RowBox(ids(3)), "on", "DropDownListxzcz", "3", "Buttonzhix", "执行")
        Assert.Equal("会员列表,锁定选中数据:1个.", b.Alerts())
        Assert.Equal(2, CInt(Col("yhb", "y_zt", "y_id", ids(3))))
        b.Post(b.RowBox(ids(3)), "on", "DropDownListxzcz", "5", "Buttonzhix", "执行")
        Assert.Equal(1, CInt(Col("yhb", "y_zt", "y_id", ids(3))))
        b.Post(b.RowBox(ids(3)), "on", "DropDownListxzcz", "6", "Buttonzhix", "执行")
        Assert.Equal("会员列表,解绑选中数据:1个.", b.Alerts())
        Assert.Equal("", CStr(Col("yhb", "y_jqm", "y_id", ids(3))))
        ' The row box is posted as Nothing, so nothing is ticked and the page asks for at least
        ' one row instead of acting.
        b.Post(b.RowBox(ids(3)), Nothing, "DropDownListxzcz", "3", "Buttonzhix", "执行")
        Assert.Equal("至少选择一项.", b.Alerts())
        ' global: lock all own members of a software, then unlock them
        b.Get("/admin/Dl_Userclass.aspx")
        ' Global action 2 on s1 locks the agent's 16 s1 members; m2 in s2 and the other agent's
        ' member on the same software are left alone.
        b.Post("DropDownListrj", s1, "DropDownListqjcz", "2", "Buttonzxqj", "执行")
        Assert.Equal("成功锁定所有会员.", b.Alerts())
        Assert.Equal(16, CInt(Site.Value("select count(*) from [yhb] where y_ssdl=@a and y_zt=2 and y_ssrj=@s", "@a", a, "@s", s1)))
        Assert.Equal(1, CInt(Col("yhb", "y_zt", "y_id", foreign)))
        ' With the software cleared, action 4 unlocks across every granted software, so even m2,
        ' created locked with state 2, ends at 1 and no member of a remains off state 1.
        b.Post("DropDownListrj", "", "DropDownListqjcz", "4", "Buttonzxqj", "执行")
        Assert.Equal("成功解锁所有会员.", b.Alerts())
        Assert.Equal(0, CInt(Site.Value("select count(*) from [yhb] where y_ssdl=@a and y_zt<>1", "@a", a)))
    End Sub

    <Fact>
    Public Sub AddUserAddsAMemberToAGrantedSoftwareOnly()
        Dim a As String = Nothing
        Dim s1 As String = Site.NewSoft(), s2 As String = Site.NewSoft(), s3 As String = Site.NewSoft()
        Dim b As Site = Site.AgentSite(a, s1 & ", " & s2)
        Dim zh As String = Site.NewCode()
        b.Get("/admin/Dl_AddUser.aspx")
        ' The software list holds only the agent's grants, s1 and s2, never s3.
        Assert.Contains("value=""" & s2 & """", b.Html)
        Assert.DoesNotContain(s3, b.Html)
        b.Post("DropDownListrj", s1, "TextBoxzh", zh, "TextBoxmm", "p1", "TextBoxjqm", "MC", "TextBoxip", "1.2.3.4", "TextBoxyxh", "note", "ButtonServe", "添加")
        Assert.Equal("添加账号成功.", b.Alerts())
        Dim r As DataRow = Site.Sql("select * from [yhb] where y_zh=@z", "@z", zh).Rows(0)
        Assert.Equal(a, r("y_ssdl"))
        Assert.Equal(s1, r("y_ssrj"))
        Assert.Equal("p1", r("y_mm"))
        Assert.Equal("note", r("y_bz"))
        Assert.Equal(1, CInt(r("y_zt")))
        ' Adding a member takes nothing from the agent's balance; 100 is what AgentSite starts an
        ' agent with, as the balance tests also show.
        Assert.Equal(100D, CDec(Site.Value("select g_yue from [glb] where g_zh=@a", "@a", a)))
        b.Post("DropDownListrj", s1, "TextBoxzh", zh, "ButtonServe", "添加")
        Assert.Equal("此账号已经被使用.", b.Alerts())
        ' the grant taken away while the form is open
        Site.Sql("update [glb] set g_ssrj=@s where g_zh=@a", "@s", s2, "@a", a)
        b.Post("DropDownListrj", s1, "TextBoxzh", Site.NewCode(), "ButtonServe", "添加")
        Assert.Equal("无权操作该软件.", b.Alerts())
    End Sub

    <Fact>
    Public Sub EditUserSavesOwnMembersOnly()
        Dim a As String = Nothing, other As String = Nothing
        Dim s1 As String = Site.NewSoft()
        Dim b As Site = Site.AgentSite(a, s1)
        Site.AgentSite(other, s1)
        Dim m As Integer = NewMember(s1, a)
        b.Get("/admin/Dl_EditUser.aspx?id=" & m)
        ' The edit form loads the member's account and plain password 'pw' from yhb.
        Assert.Equal(CStr(Col("yhb", "y_zh", "y_id", m)), Site.FormFields(b.Html)("TextBoxzh"))
        Assert.Equal("pw", Site.FormFields(b.Html)("TextBoxmm"))
        b.Post("TextBoxmm", "newpw", "TextBoxyxh", "game1", "RadioButtonListzx", "1", "ButtonServe", "保存")
        Assert.Equal("保存数据成功.", b.Alerts())
        Assert.Equal("newpw", Col("yhb", "y_mm", "y_id", m))
        Assert.Equal("game1", Col("yhb", "y_bz", "y_id", m))
        ' RadioButtonListzx 1 is stored as a true y_zx.
        Assert.True(CBool(Col("yhb", "y_zx", "y_id", m)))
        Dim foreign As Integer = NewMember(s1, other)
        b.Get("/admin/Dl_EditUser.aspx?id=" & foreign)
        ' Another agent's member loads an empty form, and saving it fails without touching its
        ' password.
        Assert.Equal("", Site.FormFields(b.Html)("TextBoxzh"))
        b.Post("TextBoxmm", "hacked", "RadioButtonListzx", "0", "ButtonServe", "保存")
        Assert.Equal("保存数据失败.", b.Alerts())
        Assert.Equal("pw", Col("yhb", "y_mm", "y_id", foreign))
    End Sub

    <Fact>
    Public Sub CardclassListsAndFreezesOwnCards()
        Dim a As String = Nothing, other As String = Nothing
        Dim s1 As String = Site.NewSoft(), s2 As String = Site.NewSoft()
        Dim b As Site = Site.AgentSite(a, s1 & ", " & s2)
        Site.AgentSite(other, s1)
        Dim c1 As Integer = NewCard(s1, a), c2 As Integer = NewCard(s1, a), c3 As Integer = NewCard(s2, a)
        Dim foreign As Integer = NewCard(s1, other)
        b.Get("/admin/Dl_Cardclass.aspx?action=add")
        Assert.Contains("showDiloger('Dl_AddCard.aspx',470,345,'添加充值卡')", b.Html)
        ' The default list spans both granted softwares, so the s2 card c3 shows up.
        Assert.Contains("Dl_EditCard.aspx?id=" & c3 & "'", b.Html)
        Assert.DoesNotContain(CStr(Col("kb", "k_km", "k_id", foreign)), b.Html)
        b.PostBackTo("DropDownListrj", "DropDownListrj", s2)
        Assert.Contains("Dl_EditCard.aspx?id=" & c3 & "'", b.Html)
        Assert.DoesNotContain("Dl_EditCard.aspx?id=" & c1 & "'", b.Html)
        ' The bad page number keeps the s2 filter in force.
        b.PostBackTo("TextBoxGoTo", "TextBoxGoTo", "x")
        Assert.Contains("Dl_EditCard.aspx?id=" & c3 & "'", b.Html)
        ' Clearing the software and searching c1's key lists c1 alone, not c2 from the same
        ' software.
        b.Post("DropDownListrj", "", "ttbSearch", CStr(Col("kb", "k_km", "k_id", c1)), "ButtonttbSearch", "搜索")
        Assert.Contains("Dl_EditCard.aspx?id=" & c1 & "'", b.Html)
        Assert.DoesNotContain("Dl_EditCard.aspx?id=" & c2 & "'", b.Html)
        ' Batch action 2 freezes the ticked card (k_fk 2) and action 4 unfreezes it (k_fk 1).
        b.Post(b.RowBox(c1), "on", "DropDownListxzcz", "2", "Buttonzhix", "执行")
        Assert.Equal("成功封停选中充值卡:1个", b.Alerts())
        Assert.Equal(2, CInt(Col("kb", "k_fk", "k_id", c1)))
        b.Post(b.RowBox(c1), "on", "DropDownListxzcz", "4", "Buttonzhix", "执行")
        Assert.Equal("成功解封选中充值卡:1个", b.Alerts())
        Assert.Equal(1, CInt(Col("kb", "k_fk", "k_id", c1)))
        ' global: all own cards of one software
        b.Get("/admin/Dl_Cardclass.aspx")
        ' Global actions need a software code in TextBoxqj; an empty box only gives a prompt.
        b.Post("DropDownListqjcz", "4", "TextBoxqj", "", "Buttonzxqj", "执行")
        Assert.Equal("请在输入框中输入软件识别码.", b.Alerts())
        ' Freezing all s1 cards touches only this agent's: c1 and c2 go to 2, while c3 in s2 and
        ' the other agent's s1 card stay 1.
        b.Post("DropDownListqjcz", "4", "TextBoxqj", s1, "Buttonzxqj", "执行")
        Assert.Equal("成功封停软件识别码为[" & s1 & "]的所有充值卡.", b.Alerts())
        Assert.Equal(2, CInt(Col("kb", "k_fk", "k_id", c1)))
        Assert.Equal(2, CInt(Col("kb", "k_fk", "k_id", c2)))
        Assert.Equal(1, CInt(Col("kb", "k_fk", "k_id", c3)))
        Assert.Equal(1, CInt(Col("kb", "k_fk", "k_id", foreign)))
        b.Post("DropDownListqjcz", "5", "TextBoxqj", s1, "Buttonzxqj", "执行")
        Assert.Equal("成功解封软件识别码为[" & s1 & "]的所有充值卡.", b.Alerts())
        Assert.Equal(1, CInt(Col("kb", "k_fk", "k_id", c2)))
    End Sub

    <Fact>
    Public Sub AddCardBuysCardsFromTheBalanceAndDownloadsThem()
        Dim a As String = Nothing, other As String = Nothing
        Dim s1 As String = Site.NewSoft(), s3 As String = Site.NewSoft()
        Dim b As Site = Site.AgentSite(a, s1)
        ' kz is state 0 at price 3 and own is state 2 at price 1 tied to a; closed is state 1,
        ' foreign is state 2 tied to another name and ungranted sits on s3, so the list below
        ' shows only kz and own.
        Dim kz As String = NewStrain(s1, 0, 3)
        Dim own As String = NewStrain(s1, 2, 1, a)
        Dim closed As String = NewStrain(s1, 1), foreign As String = NewStrain(s1, 2, 1, "someone"), ungranted As String = NewStrain(s3, 0)
        b.Get("/admin/Dl_AddCard.aspx")
        Assert.Contains("value=""" & kz & """", b.Html)
        Assert.Contains("value=""" & own & """", b.Html)
        Assert.DoesNotContain(closed, b.Html)
        Assert.DoesNotContain(foreign, b.Html)
        Assert.DoesNotContain(ungranted, b.Html)
        ' Two cards of price 3 cost 6: the balance goes from 100 to 94 and g_yxf, the amount
        ' spent, from 0 to 6.
        b.Post("DropDownListkz", kz, "NumberBoxsl", "2", "TextBoxbz", "batch1", "ButtonServe", "生成")
        Assert.Equal("生成充值卡成功.", b.Alerts())
        ' The new keys come back one per line in TextBoxczk; either line ending is split on and
        ' blank entries dropped.
        Dim keys As String() = Site.FormFields(b.Html)("TextBoxczk").Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, keys.Length)
        Dim r As DataRow = Site.Sql("select * from [kb] where k_km=@k", "@k", keys(0)).Rows(0)
        Assert.Equal(a, r("k_zkr"))
        Assert.Equal(s1, r("k_ssrj"))
        Assert.Equal("batch1", r("k_bz"))
        ' Each key is 16 characters and begins with the type's prefix 'T'.
        Assert.Equal(16, keys(0).Length)
        Assert.StartsWith("T", keys(0))
        Dim g As DataRow = Site.Sql("select g_yue,g_yxf from [glb] where g_zh=@a", "@a", a).Rows(0)
        Assert.Equal(94D, CDec(g("g_yue")))
        Assert.Equal(6D, CDec(g("g_yxf")))
        ' The download returns the keys as plain text rather than a page with a form.
        Dim text As String = b.Post("Button1", "下载")
        Assert.Contains(keys(1), text)
        Assert.DoesNotContain("<form", text)
        ' purchases at the same time: each one is charged
        Threading.Tasks.Parallel.ForEach(Site.Browsers(6, a, "/admin/Dl_AddCard.aspx"), Sub(w) w.Post("DropDownListkz", kz, "NumberBoxsl", "1", "ButtonServe", "生成"))
        Assert.Equal(76D, CDec(Site.AccountField(a, "g_yue")))
        Assert.Equal(24D, CDec(Site.AccountField(a, "g_yxf")))
        ' a prefix that holds a keyword
        Site.Sql("update [ajg] set a_klkt='OR' where a_klmc=@m", "@m", own)
        b.Get("/admin/Dl_AddCard.aspx")
        ' own costs 1, so the balance still covers it.
        b.Post("DropDownListkz", own, "NumberBoxsl", "1", "ButtonServe", "生成")
        Assert.StartsWith("OR", Site.FormFields(b.Html)("TextBoxczk").Trim())
    End Sub

    <Fact>
    Public Sub AddCardChecksCountTypeGrantAndBalance()
        Dim a As String = Nothing
        Dim s1 As String = Site.NewSoft(), s2 As String = Site.NewSoft()
        ' The third argument gives this agent a balance of 10.
        Dim b As Site = Site.AgentSite(a, s1 & ", " & s2, 10)
        Dim kz As String = NewStrain(s1, 0, 3), kz2 As String = NewStrain(s2, 0, 1)
        b.Get("/admin/Dl_AddCard.aspx")
        b.Post("DropDownListkz", kz, "NumberBoxsl", "", "ButtonServe", "生成")
        Assert.Equal("请填写生成数量.", b.Alerts())
        b.Post("DropDownListkz", kz, "NumberBoxsl", "abc", "ButtonServe", "生成")
        Assert.Equal("生成数量输入错误,只能输入数字.", b.Alerts())
        ' 4 cards at 3 each cost 12, more than 10, so nothing is made and the balance stays 10.
        b.Post("DropDownListkz", kz, "NumberBoxsl", "4", "ButtonServe", "生成")
        Assert.Equal("代理余额不足，请充值.", b.Alerts())
        Assert.Equal(10D, CDec(Site.Value("select g_yue from [glb] where g_zh=@a", "@a", a)))
        Assert.Equal(0, CInt(Site.Value("select count(*) from [kb] where k_zkr=@a", "@a", a)))
        ' the type closed to agents, then the software's grant taken away, while the form is open
        Site.Sql("update [ajg] set a_zt=1 where a_klmc=@m", "@m", kz)
        b.Post("DropDownListkz", kz, "NumberBoxsl", "1", "ButtonServe", "生成")
        Assert.Equal("此卡种不可用.", b.Alerts())
        ' With only s1 granted, kz2, which belongs to s2, is refused with the same message as a
        ' closed type.
        Site.Sql("update [glb] set g_ssrj=@s where g_zh=@a", "@s", s1, "@a", a)
        b.Post("DropDownListkz", kz2, "NumberBoxsl", "1", "ButtonServe", "生成")
        Assert.Equal("此卡种不可用.", b.Alerts())
        ' The grant is restored but the balance set to 0, so even one card at price 1 is refused
        ' and the agent still owns no cards.
        Site.Sql("update [glb] set g_ssrj=@s,g_yue=0 where g_zh=@a", "@s", s1 & ", " & s2, "@a", a)
        b.Post("DropDownListkz", kz2, "NumberBoxsl", "1", "ButtonServe", "生成")
        Assert.Equal("代理余额不足，请充值.", b.Alerts())
        Assert.Equal(0, CInt(Site.Value("select count(*) from [kb] where k_zkr=@a", "@a", a)))
    End Sub

    <Fact>
    Public Sub EditCardChangesRemarkAndReplacesTheKey()
        Dim a As String = Nothing, other As String = Nothing
        Dim s1 As String = Site.NewSoft()
        Dim b As Site = Site.AgentSite(a, s1)
        Site.AgentSite(other, s1)
        Dim c As Integer = NewCard(s1, a)
        Dim km As String = CStr(Col("kb", "k_km", "k_id", c))
        b.Get("/admin/Dl_EditCard.aspx?id=" & c)
        Assert.Equal(km, Site.FormFields(b.Html)("TextBoxkm"))
        ' The remark button stores TextBoxbz in k_bz.
        b.Post("TextBoxbz", "sold", "Buttonxgbz", "修改备注")
        Assert.Equal("修改备注成功.", b.Alerts())
        Assert.Equal("sold", Col("kb", "k_bz", "k_id", c))
        ' Replacing a key first checks that the key in the box exists; a wrong one is refused and
        ' nothing changes.
        b.Post("TextBoxkm", "WRONG", "Buttonghkm", "更换卡密")
        Assert.Equal("原始卡密不存在.", b.Alerts())
        ' The right key is replaced with a new one of HK followed by 32 upper-case letters or
        ' digits, and the form then shows the new key.
        b.Post("TextBoxkm", km, "Buttonghkm", "更换卡密")
        Assert.Equal("更换卡密成功.", b.Alerts())
        Dim nk As String = CStr(Col("kb", "k_km", "k_id", c))
        Assert.Equal(nk, Site.FormFields(b.Html)("TextBoxkm"))
        Assert.Matches("^HK[A-Z0-9]{32}$", nk)
        Dim foreign As Integer = NewCard(s1, other)
        ' Another agent's card loads an empty form, and changing its remark fails.
        b.Get("/admin/Dl_EditCard.aspx?id=" & foreign)
        Assert.Equal("", Site.FormFields(b.Html)("TextBoxkm"))
        b.Post("TextBoxbz", "x", "Buttonxgbz", "修改备注")
        Assert.Equal("修改备注失败.", b.Alerts())
    End Sub

    <Fact>
    Public Sub StrainClassListsTheTypesOpenToTheAgent()
        Dim a As String = Nothing
        Dim s1 As String = Site.NewSoft(), s3 As String = Site.NewSoft()
        Dim b As Site = Site.AgentSite(a, s1)
        ' all is state 0 at price 7.5, open to every agent granted s1; own is state 2 tied to a.
        Dim all As String = NewStrain(s1, 0, 7.5D), own As String = NewStrain(s1, 2, 1, a)
        Dim admin As String = NewStrain(s1, 1), closed As String = NewStrain(s1, 3), foreign As String = NewStrain(s1, 2, 1, "someone"), ungranted As String = NewStrain(s3, 0)
        b.Get("/admin/Dl_StrainClass.aspx")
        Assert.Contains(all, b.Html)
        Assert.Contains("7.5", b.Html)
        Assert.Contains("代理可用", b.Html)
        Assert.Contains(own, b.Html)
        ' States 1 and 3, a state 2 type tied to another name and a type on an ungranted software
        ' are all hidden.
        For Each n As String In {admin, closed, foreign, ungranted}
            Assert.DoesNotContain(n, b.Html)
        Next
        ' The count is 2: all and own.
        Assert.Contains(">2<", b.Html)
        b.PostBackTo("TextBoxGoTo", "TextBoxGoTo", "x")
        Assert.Contains("1/1", b.Html)
        ' Searching own's name leaves only it listed.
        b.Post("ttbSearch", own, "ButtonttbSearch", "搜索")
        Assert.Contains(own, b.Html)
        Assert.DoesNotContain(all, b.Html)
    End Sub

    <Fact>
    Public Sub CardrecordsFiltersOwnRecordsByDateSoftwareAndText()
        Dim a As String = Nothing, other As String = Nothing
        Dim s1 As String = Site.NewSoft(), s2 As String = Site.NewSoft()
        Dim b As Site = Site.AgentSite(a, s1 & ", " & s2)
        Site.AgentSite(other, s1)
        Dim today As String = Site.NewCode(), yesterday As String = Site.NewCode(), lastMonth As String = Site.NewCode(), soft2 As String = Site.NewCode(), foreign As String = Site.NewCode()
        ' Adds a recharge record for key czk with user account "u" & czk, so the search below can
        ' match by user account; t sets j_czsj.
        Dim add = Sub(czk As String, zkr As String, soft As String, t As Date)
                      Site.Sql("insert into [jb](j_czk,j_yhzh,j_sj,j_zkr,j_ssrj,j_czsj) values (@c,@y,30,@z,@s,@t)", "@c", czk, "@y", "u" & czk, "@z", zkr, "@s", soft, "@t", t)
                  End Sub
        add(today, a, s1, Now)
        add(soft2, a, s2, Now)
        add(yesterday, a, s1, Now.AddDays(-1))
        add(lastMonth, a, s1, Now.AddMonths(-1))
        add(foreign, other, s1, Now)
        ' The default view shows today's own records across granted softwares; yesterday's and the
        ' other agent's are hidden.
        b.Get("/admin/Dl_Cardrecords.aspx")
        Assert.Contains(today, b.Html)
        Assert.Contains(soft2, b.Html)
        Assert.DoesNotContain(yesterday, b.Html)
        Assert.DoesNotContain(foreign, b.Html)
        b.PostBackTo("TextBoxGoTo", "TextBoxGoTo", "x")
        Assert.Contains(today, b.Html)
        ' Value 1 shows yesterday's record and not today's; value 4 shows last month's without
        ' today's; value 2 shows both last month's and today's.
        b.PostBackTo("DropDownListsj", "DropDownListsj", "1")
        Assert.Contains(yesterday, b.Html)
        Assert.DoesNotContain(today, b.Html)
        b.PostBackTo("DropDownListsj", "DropDownListsj", "4")
        Assert.Contains(lastMonth, b.Html)
        Assert.DoesNotContain(today, b.Html)
        b.PostBackTo("DropDownListsj", "DropDownListsj", "2")
        Assert.Contains(lastMonth, b.Html)
        Assert.Contains(today, b.Html)
        ' Narrowing to s2 leaves only the s2 record.
        b.PostBackTo("DropDownListrj", "DropDownListrj", s2)
        Assert.Contains(soft2, b.Html)
        Assert.DoesNotContain(today, b.Html)
        ' Searching by user account with the software cleared finds yesterday's record but never
        ' the other agent's.
        b.Post("DropDownListrj", "", "ttbSearch", "u" & yesterday, "ButtonttbSearch", "搜索")
        Assert.Contains(yesterday, b.Html)
        Assert.DoesNotContain(today, b.Html)
        Assert.DoesNotContain(foreign, b.Html)
    End Sub
End Class
