Imports System.Text.RegularExpressions

''' <summary>Admin console, members: Userclass (list, checked rows, global operations), AddUser and EditUser.</summary>
Public Class MemberTests
    '---------------- the program's data, made fresh for each test
    Private Shared Function NewMember(ByVal soft As String, ByVal zh As String, Optional ByVal lx As Boolean = False, Optional ByVal pl As Integer = 0,
                                      Optional ByVal ssdl As String = "", Optional ByVal jqm As String = "", Optional ByVal zx As Boolean = False,
                                      Optional ByVal heartbeat As Double = 0, Optional ByVal ds As Integer = 0, Optional ByVal jbcs As Integer = 0) As Integer
        ' Password and IP are fixed; y_jubing is now plus heartbeat days, so a negative value
        ' gives a stale heartbeat. Columns not listed (y_zt, y_dq) take the table defaults;
        ' untouched members later read y_zt as 1.
        Site.Sql("insert into [yhb](y_zh,y_mm,y_ssrj,y_lx,y_pl,y_ssdl,y_jqm,y_zx,y_jubing,y_ds,y_jbcs,y_ip) values (@z,'pw',@s,@lx,@pl,@d,@j,@zx,@hb,@ds,@jb,'10.1.2.3')",
                 "@z", zh, "@s", soft, "@lx", lx, "@pl", pl, "@d", ssdl, "@j", jqm, "@zx", zx, "@hb", DateTime.Now.AddDays(heartbeat), "@ds", ds, "@jb", jbcs)
        ' Finds the new id by account and software; callers make account names unique with
        ' NewCode.
        Return CInt(Site.Value("select y_id from [yhb] where y_zh=@z and y_ssrj=@s", "@z", zh, "@s", soft))
    End Function

    Private Shared Function Col(ByVal id As Integer, ByVal column As String) As Object
        ' The column name is concatenated into the SQL, so only fixed names are passed. For a
        ' deleted row the result is Nothing, which the tests use to check deletion.
        Return Site.Value("select " & column & " from [yhb] where y_id=@i", "@i", id)
    End Function

    ''' <summary>Form fields that tick the list rows of the given members and untick the others.</summary>
    Private Shared Function Ticks(ByVal b As Site, ByVal ParamArray ids() As Integer) As String()
        ' Each list row has a hidden rptList$ctlNN$hidId holding the member id. With ids {a}, rows
        ' ctl00=a and ctl01=c give {"rptList$ctl00$chkId","on","rptList$ctl01$chkId",Nothing}.
        Dim f As New List(Of String)
        For Each m As Match In Regex.Matches(b.Html, "name=""(rptList\$ctl\d+\$)hidId"" value=""(\d+)""")
            f.AddRange({m.Groups(1).Value & "chkId", If(ids.Contains(CInt(m.Groups(2).Value)), "on", Nothing)})
        Next
        Return f.ToArray()
    End Function

    Private Shared Function Checked(ByVal b As Site, ByVal op As String, ByVal days As String, ByVal ParamArray ids() As Integer) As String
        ' Operation codes as the tests use them: 1 delete, 2 add whole days, 3 set y_zt 2, 4 set
        ' y_zt 3, 5 set y_zt 1, 6 clear y_jqm, 7 set y_pl 0.
        b.Post(Ticks(b, ids).Concat({"DropDownListxzcz", op, "TextBoxshuzhi", days, "Buttonzhix", "执行"}).ToArray())
        Return b.Alerts()
    End Function

    Private Shared Function GlobalOp(ByVal b As Site, ByVal soft As String, ByVal kind As String, ByVal op As String, ByVal arg As String) As String
        ' Reloads the list first, so the post carries fresh page state. DropDownList2 picks the
        ' member kind: "4" selects y_lx True and "3" selects y_lx False. TextBoxqjcz holds the day
        ' count or agent account.
        b.Get("/admin/Userclass.aspx")
        b.Post("DropDownListrj", soft, "DropDownList2", kind, "DropDownListqjcz", op, "TextBoxqjcz", arg, "Buttonzxqj", "全局执行")
        Return b.Alerts()
    End Function

    '---------------- Userclass
    <Fact>
    Public Sub ListSearchesFiltersSortsAndPages()
        ' Sixteen members m00–m15: the odd ones have y_lx True (eight of them), and only m05 has
        ' y_pl 100.
        Dim s As String = Site.NewSoft("admin"), p As String = Site.NewCode()
        Dim ids As New List(Of Integer)
        For i As Integer = 0 To 15
            ids.Add(NewMember(s, p & "m" & i.ToString("00"), lx:=(i Mod 2 = 1), pl:=If(i = 5, 100, 0)))
        Next
        ' Both are set online; stale's heartbeat is a day old, while live keeps the current time
        ' set at insert.
        Dim stale As Integer = ids(3), live As Integer = ids(4)
        Site.Sql("update [yhb] set y_zx=1, y_jubing=getdate()-1 where y_id=@i", "@i", stale)
        Site.Sql("update [yhb] set y_zx=1 where y_id=@i", "@i", live)
        Dim b As Site = Site.AdminSite()
        b.Get("/admin/Userclass.aspx?action=add")
        Assert.Contains("showDiloger('AddUser.aspx',330,600,'会员账号添加')", b.Html)
        Assert.Contains(">soft" & s & "-" & s & "<", b.Html)

        b.PostBackTo("DropDownListrj", "DropDownListrj", s)
        ' Sixteen rows over two pages put ids(15) on page 1 and ids(0) on page 2.
        Assert.Equal("16", b.Label("LabelAllRs"))
        Assert.Equal("1/2", b.Label("LabelNowAllPage"))
        Assert.Contains("EditUser.aspx?id=" & ids(15), b.Html)
        ' The trailing quote stops "id=1" from matching "id=12" and the other longer ids.
        Assert.DoesNotContain("EditUser.aspx?id=" & ids(0) & "'", b.Html)
        b.PostBackTo("LinkButtonDown")
        Assert.Equal("2/2", b.Label("LabelNowAllPage"))
        Assert.Contains("EditUser.aspx?id=" & ids(0) & "'", b.Html)
        b.PostBackTo("LinkButtonFirst")
        ' TextBoxGoTo jumps to a page; a non-number like "x" leaves the current page unchanged.
        b.PostBackTo("TextBoxGoTo", "TextBoxGoTo", "2")
        Assert.Equal("2/2", b.Label("LabelNowAllPage"))
        b.PostBackTo("TextBoxGoTo", "TextBoxGoTo", "x")
        Assert.Equal("2/2", b.Label("LabelNowAllPage"))

        ' CheckBoxpl2 returns to page 1 with the y_pl 100 member in the first row, ctl00.
        b.PostBackTo("CheckBoxpl2", "CheckBoxpl2", "on")
        Assert.Equal("1/2", b.Label("LabelNowAllPage"))
        Assert.Matches("rptList\$ctl00\$hidId"" value=""" & ids(5) & """", b.Html)

        b.Post("ttbSearch", p & "m07", "ButtonttbSearch", "搜索")
        Assert.Equal("1", b.Label("LabelAllRs"))
        ' Clearing the search: kind "4" and kind "3" each count 8, the two halves split by y_lx.
        b.PostBackTo("DropDownList2", "DropDownList2", "4", "ttbSearch", "")
        Assert.Equal("8", b.Label("LabelAllRs"))
        b.PostBackTo("DropDownList2", "DropDownList2", "3")
        Assert.Equal("8", b.Label("LabelAllRs"))
        ' "online" first marks members whose heartbeat is older than glrate seconds offline
        b.PostBackTo("DropDownList2", "DropDownList2", "1")
        ' Only live stays online; stale's y_zx was cleared by loading the list.
        Assert.Equal("1", b.Label("LabelAllRs"))
        Assert.Contains("EditUser.aspx?id=" & live & "'", b.Html)
        Assert.False(CBool(Col(stale, "y_zx")))
    End Sub

    <Fact>
    Public Sub CheckedRowsAreDeletedExtendedLockedUnlockedUnboundAndReset()
        Dim s As String = Site.NewSoft("admin"), p As String = Site.NewCode()
        ' a has machine code JA and y_pl 4, c has y_pl 6, and d has machine code JD; the distinct
        ' values show which rows each operation touched.
        Dim a As Integer = NewMember(s, p & "a", jqm:="JA", pl:=4), c As Integer = NewMember(s, p & "c", pl:=6), d As Integer = NewMember(s, p & "d", jqm:="JD")
        Dim b As Site = Site.AdminSite()
        b.Get("/admin/Userclass.aspx")
        b.PostBackTo("DropDownListrj", "DropDownListrj", s)

        ' Lock sets y_zt 2 on the ticked rows only; unticked d keeps the default 1.
        Assert.Equal("会员列表,锁定选中数据:2个.", Checked(b, "3", "", a, c))
        Assert.Equal({2, 2, 1}, {CInt(Col(a, "y_zt")), CInt(Col(c, "y_zt")), CInt(Col(d, "y_zt"))})
        Checked(b, "4", "", a)
        Assert.Equal(3, CInt(Col(a, "y_zt")))
        Checked(b, "5", "", a, c)
        Assert.Equal({1, 1}, {CInt(Col(a, "y_zt")), CInt(Col(c, "y_zt"))})

        Dim dq As DateTime = CDate(Col(c, "y_dq"))
        Assert.Equal("会员列表,追加选中数据:1个.", Checked(b, "2", "5", c))
        ' Five days are added to the stored expiry; "1.5" and an empty count are refused, and y_dq
        ' stays as it was.
        Assert.Equal(dq.AddDays(5), CDate(Col(c, "y_dq")))
        Assert.Equal("请在输入框中输入需要追加的天数,追减请写负数.", Checked(b, "2", "1.5", c))
        Assert.Equal("请在输入框中输入需要追加的天数,追减请写负数.", Checked(b, "2", "", c))
        Assert.Equal(dq.AddDays(5), CDate(Col(c, "y_dq")))

        Checked(b, "6", "", a)
        ' Only ticked rows change: a loses its machine code while d keeps JD, and c alone gets
        ' y_pl 0. With nothing ticked the page refuses.
        Assert.Equal({"", "JD"}, {CStr(Col(a, "y_jqm")), CStr(Col(d, "y_jqm"))})
        Checked(b, "7", "", c)
        Assert.Equal({4, 0}, {CInt(Col(a, "y_pl")), CInt(Col(c, "y_pl"))})
        Assert.Equal("至少选择一项.", Checked(b, "7", ""))
        Assert.Equal("会员列表,删除选中数据:1个.", Checked(b, "1", "", d))
        ' Deletion removes only d; a is still there.
        Assert.Null(Col(d, "y_id"))
        Assert.NotNull(Col(a, "y_id"))

        ' the admin's global unbind of one software
        Assert.Equal("成功解绑所属软件为[" & s & "]的所有会员.", GlobalOp(b, s, "", "5", ""))
        Assert.Equal("", CStr(Col(a, "y_jqm")))
    End Sub

    <Fact>
    Public Sub GlobalOperationsWorkOnOneSoftwareOfTheAuthor()
        Dim name As String = Nothing
        Dim b As Site = Site.AuthorSite(name)
        Dim s1 As String = Site.NewSoft(name), s2 As String = Site.NewSoft(name), other As String = Site.NewSoft("admin")
        Dim ag As String = Site.NewCode(), p As String = Site.NewCode()
        ' p1–p3 are in s1 (p3 has no agent), q is in s2 and x is in admin's software. Distinct
        ' y_pl values 3–7 show which rows an operation reached.
        Dim p1 As Integer = NewMember(s1, p & "1", lx:=True, ssdl:=ag, jqm:="J", pl:=3)
        Dim p2 As Integer = NewMember(s1, p & "2", lx:=False, ssdl:=ag, jqm:="J", pl:=4)
        Dim p3 As Integer = NewMember(s1, p & "3", lx:=True, jqm:="J", pl:=5)
        Dim q As Integer = NewMember(s2, p & "q", lx:=True, ssdl:=ag, jqm:="J", pl:=6)
        Dim x As Integer = NewMember(other, p & "x", lx:=True, ssdl:=ag, jqm:="J", pl:=7)
        Dim all As Integer() = {p1, p2, p3, q, x}
        ' Saves each member's expiry so the extension can be measured per member.
        Dim dq As DateTime() = all.Select(Function(i) CDate(Col(i, "y_dq"))).ToArray()

        Assert.Contains("成功追加[3]天时间.", GlobalOp(b, s1, "4", "1", "3"))
        ' The (i, n) overload pairs each id with its saved date. Kind "4" reaches only p1 and p3,
        ' the y_lx True members of s1.
        Assert.Equal({3, 0, 3, 0, 0}, all.Select(Function(i, n) (CDate(Col(i, "y_dq")) - dq(n)).TotalDays).ToArray())
        Assert.Equal("请在输入框中输入需要追加的天数,追减请写负数.", GlobalOp(b, s1, "", "1", "x"))

        ' Locking by agent ag in s1 reaches p1 and p2; p3 (no agent) and q (other software) stay
        ' at 1. Codes 3 and 4 then set 3 and 1 on the same rows.
        GlobalOp(b, s1, "", "2", ag)
        Assert.Equal({2, 2, 1, 1}, {CInt(Col(p1, "y_zt")), CInt(Col(p2, "y_zt")), CInt(Col(p3, "y_zt")), CInt(Col(q, "y_zt"))})
        GlobalOp(b, s1, "", "3", ag)
        Assert.Equal({3, 3, 1}, {CInt(Col(p1, "y_zt")), CInt(Col(p2, "y_zt")), CInt(Col(p3, "y_zt"))})
        Assert.Equal("成功解锁代理账号为[" & ag & "],所属软件为[" & s1 & "]的所有会员.", GlobalOp(b, s1, "", "4", ag))
        Assert.Equal({1, 1}, {CInt(Col(p1, "y_zt")), CInt(Col(p2, "y_zt"))})

        ' Unbind needs a software; with one, it clears every s1 machine code regardless of agent,
        ' while q in s2 keeps J.
        Assert.Equal("请选择需要解绑的软件.", GlobalOp(b, "", "", "5", ""))
        GlobalOp(b, s1, "", "5", "")
        Assert.Equal({"", "", "", "J"}, {CStr(Col(p1, "y_jqm")), CStr(Col(p2, "y_jqm")), CStr(Col(p3, "y_jqm")), CStr(Col(q, "y_jqm"))})
        ' Resetting y_pl on s2 reaches q only; p1 keeps 3.
        GlobalOp(b, s2, "", "6", "")
        Assert.Equal({3, 0}, {CInt(Col(p1, "y_pl")), CInt(Col(q, "y_pl"))})

        ' delete the agent's free members of s1
        GlobalOp(b, s1, "3", "7", ag)
        Assert.Null(Col(p2, "y_id"))
        Assert.NotNull(Col(p1, "y_id"))
        Assert.NotNull(Col(p3, "y_id"))

        ' the author's operations without a software stay within the author's software
        GlobalOp(b, "", "", "2", ag)
        ' p1, unlocked at 274, and q are locked again, while admin's x keeps status 1 and y_pl 7.
        Assert.Equal({2, 2}, {CInt(Col(p1, "y_zt")), CInt(Col(q, "y_zt"))})
        Assert.Equal({1, 7}, {CInt(Col(x, "y_zt")), CInt(Col(x, "y_pl"))})
        Assert.Equal({"J", "J"}, {CStr(Col(x, "y_jqm")), CStr(Col(q, "y_jqm"))})

        ' the admin empties the member table
        Assert.Equal("成功清空所有软件的全部会员.", GlobalOp(Site.AdminSite(), "", "", "8", ""))
        Assert.Equal(0, CInt(Site.Value("select count(*) from [yhb]")))
    End Sub

    <Fact>
    Public Sub AnAuthorSeesAndChangesOnlyTheMembersOfOwnSoftware()
        Dim name As String = Nothing
        Dim b As Site = Site.AuthorSite(name)
        Dim own As String = Site.NewSoft(name), other As String = Site.NewSoft("admin")
        Dim mine As Integer = NewMember(own, Site.NewCode(), jqm:="J"), theirs As Integer = NewMember(other, Site.NewCode())
        b.Get("/admin/Userclass.aspx")
        ' An author's list offers only the author's own software and counts one member.
        Assert.Contains("value=""" & own & """", b.Html)
        Assert.DoesNotContain(other, b.Html)
        Assert.Equal("1", b.Label("LabelAllRs"))
        Assert.Contains("EditUser.aspx?id=" & mine & "'", b.Html)

        ' a row that names another software's member changes nothing
        Dim row As String = Regex.Match(b.Html, "name=""(rptList\$ctl\d+\$)hidId""").Groups(1).Value
        b.Post(row & "hidId", CStr(theirs), row & "chkId", "on", "DropDownListxzcz", "3", "Buttonzhix", "执行")
        Assert.Equal(1, CInt(Col(theirs, "y_zt")))

        Assert.Equal("无权限执行此操作.", GlobalOp(b, "", "", "8", ""))
        Assert.NotNull(Col(theirs, "y_id"))
        ' the software is no longer the author's between showing the page and running the operation
        b.Get("/admin/Userclass.aspx")
        Site.Sql("update [rjb] set r_sszz='admin' where r_sbm=@c", "@c", own)
        b.Post("DropDownListrj", own, "DropDownListqjcz", "5", "Buttonzxqj", "全局执行")
        Assert.Equal("无权限操作此软件.", b.Alerts())
        Assert.Equal("J", CStr(Col(mine, "y_jqm")))
    End Sub

    '---------------- AddUser
    Private Shared Function Add(ByVal b As Site, ByVal ParamArray nameValues() As String) As String
        b.Get("/admin/AddUser.aspx")
        ' Posts only the given fields plus the save button and returns the alert text.
        b.Post(nameValues.Concat({"ButtonServe", "保存"}).ToArray())
        Return b.Alerts()
    End Function

    <Fact>
    Public Sub AddUserAddsAMember()
        Dim s As String = Site.NewSoft("admin"), zh As String = Site.NewCode()
        Dim b As Site = Site.AdminSite()
        b.Get("/admin/AddUser.aspx")
        Assert.Contains("value=""无需填写此项.""", b.Html)
        Assert.Equal("添加账号成功.", Add(b, "TextBoxzh", zh, "TextBoxmm", "pw1", "DropDownListrj", s, "TextBoxjqm", "JQ", "TextBoxip", "10.0.0.8",
            "TextBoxyxh", "game", "TextBoxds", "7", "TextBoxjbcs", "2", "TextBoxzdy", "z", "TextBoxfjsx", "f", "TextBoxssdl", "ag", "TextBoxbz", "note",
            "TextBoxdqsj", "2030-01-02 03:04:05", "RadioButtonListzt", "2", "RadioButtonListlx", "1", "RadioButtonListzx", "1"))
        Dim r As DataRow = Site.Sql("select * from [yhb] where y_zh=@z and y_ssrj=@s", "@z", zh, "@s", s).Rows(0)
        ' TextBoxyxh is stored in y_bz and TextBoxbz in y_bz2. Status 2 and both radio lists set
        ' to 1 become y_zt 2 and True flags.
        Assert.Equal({"pw1", "JQ", "10.0.0.8", "game", "z", "f", "ag", "note"},
                     {r("y_mm"), r("y_jqm"), r("y_ip"), r("y_bz"), r("y_zdy"), r("y_fjsx"), r("y_ssdl"), r("y_bz2")})
        Assert.Equal({7, 2, 2}, {CInt(r("y_ds")), CInt(r("y_jbcs")), CInt(r("y_zt"))})
        Assert.True(CBool(r("y_lx")) And CBool(r("y_zx")))
        Assert.Equal(New DateTime(2030, 1, 2, 3, 4, 5), CDate(r("y_dq")))
        ' y_cz is set to today by the page, and each addition writes an adlog entry naming the
        ' account.
        Assert.Equal(DateTime.Now.Date, CDate(r("y_cz")).Date)
        Assert.NotNull(Site.Value("select d_id from [adlog] where d_mark=@m", "@m", "成功添加会员账号:" & zh))
    End Sub

    <Fact>
    Public Sub AddUserRefusesMissingFieldsBadNumbersATakenAccountAndAForeignSoftware()
        Dim s As String = Site.NewSoft("admin"), zh As String = Site.NewCode()
        NewMember(s, zh)
        Dim b As Site = Site.AdminSite()
        ' A missing password counts as incomplete. Non-numeric points and an empty unbind count
        ' are refused, as is an account already used in the same software.
        Assert.Equal("填写信息不完整.", Add(b, "TextBoxzh", Site.NewCode(), "DropDownListrj", s))
        Assert.Equal("剩余点数输入错误,只能输入数字.", Add(b, "TextBoxzh", Site.NewCode(), "TextBoxmm", "p", "DropDownListrj", s, "TextBoxds", "abc"))
        Assert.Equal("解绑次数输入错误,只能输入数字.", Add(b, "TextBoxzh", Site.NewCode(), "TextBoxmm", "p", "DropDownListrj", s, "TextBoxjbcs", ""))
        Assert.Equal("此账号已经被使用.", Add(b, "TextBoxzh", zh, "TextBoxmm", "p", "DropDownListrj", s))

        Dim name As String = Nothing
        Dim a As Site = Site.AuthorSite(name)
        Dim own As String = Site.NewSoft(name), zh2 As String = Site.NewCode()
        a.Get("/admin/AddUser.aspx")
        ' An author's AddUser lists only the author's software; ownership is checked again at
        ' save, so no row is created once it changes hands.
        Assert.Contains("value=""" & own & """", a.Html)
        Assert.DoesNotContain(s, a.Html)
        Site.Sql("update [rjb] set r_sszz='admin' where r_sbm=@c", "@c", own)
        a.Post("TextBoxzh", zh2, "TextBoxmm", "p", "DropDownListrj", own, "ButtonServe", "保存")
        Assert.Equal("无权限操作此软件.", a.Alerts())
        Assert.Null(Site.Value("select y_id from [yhb] where y_zh=@z", "@z", zh2))
    End Sub

    '---------------- EditUser
    <Fact>
    Public Sub EditUserSavesAMemberAndKeepsPointsAndUnbindCount()
        Dim s As String = Site.NewSoft("admin"), zh As String = Site.NewCode()
        ' Points 7, unbind count 2, machine code J and y_lx True must survive a save that changes
        ' other fields.
        Dim id As Integer = NewMember(s, zh, lx:=True, ds:=7, jbcs:=2, jqm:="J")
        Dim dq As DateTime = CDate(Col(id, "y_dq"))
        Dim b As Site = Site.AdminSite()
        b.Get("/admin/EditUser.aspx?id=" & id)
        Assert.Contains("value=""" & zh & """", b.Html)
        Assert.Matches("value=""7"" name=""TextBoxds""", b.Html)
        ' Only password, note and status are posted; everything else comes back from the loaded
        ' form.
        b.Post("TextBoxmm", "newpw", "TextBoxbz", "note", "RadioButtonListzt", "2", "ButtonServe", "保存")
        Assert.Equal("保存数据成功", b.Alerts())
        Dim r As DataRow = Site.Sql("select * from [yhb] where y_id=@i", "@i", id).Rows(0)
        Assert.Equal({"newpw", "note", "J"}, {r("y_mm"), r("y_bz2"), r("y_jqm")})
        Assert.Equal({2, 7, 2}, {CInt(r("y_zt")), CInt(r("y_ds")), CInt(r("y_jbcs"))})
        Assert.True(CBool(r("y_lx")))
        ' Compared only to the second, so sub-second parts of the stored expiry don't count.
        Assert.Equal(dq.ToString("s"), CDate(r("y_dq")).ToString("s"))
        ' Points and unbind count are editable too: 9 and 4 are stored as given.
        b.Post("TextBoxds", "9", "TextBoxjbcs", "4", "ButtonServe", "保存")
        Assert.Equal({9, 4}, {CInt(Col(id, "y_ds")), CInt(Col(id, "y_jbcs"))})
    End Sub

    <Fact>
    Public Sub EditUserRefusesBadInputATakenAccountAndAnotherAuthorsMember()
        Dim s As String = Site.NewSoft("admin"), zh As String = Site.NewCode(), taken As String = Site.NewCode()
        Dim id As Integer = NewMember(s, zh)
        NewMember(s, taken)
        Dim b As Site = Site.AdminSite()
        ' A non-numeric id gives the read-error alert.
        b.Get("/admin/EditUser.aspx?id=x")
        Assert.Equal("读取数据错误", b.Alerts())
        b.Get("/admin/EditUser.aspx?id=" & id)
        b.Post("TextBoxmm", "", "ButtonServe", "保存")
        Assert.Equal("填写信息不完整.", b.Alerts())
        b.Get("/admin/EditUser.aspx?id=" & id)
        b.Post("TextBoxds", "1x", "ButtonServe", "保存")
        Assert.Equal("剩余点数输入错误,只能输入数字.", b.Alerts())
        ' Posts on the same page after the refused "1x"; an empty unbind count is refused as well.
        b.Post("TextBoxds", "1", "TextBoxjbcs", "", "ButtonServe", "保存")
        Assert.Equal("解绑次数输入错误,只能输入数字.", b.Alerts())
        b.Get("/admin/EditUser.aspx?id=" & id)
        ' Renaming to another existing account is refused, and the account name is unchanged.
        b.Post("TextBoxzh", taken, "ButtonServe", "保存")
        Assert.Equal("此账号已经被使用", b.Alerts())
        Assert.Equal(zh, CStr(Col(id, "y_zh")))

        ' an author opens and saves only members of own software
        Dim name As String = Nothing
        Dim a As Site = Site.AuthorSite(name)
        Dim own As String = Site.NewSoft(name)
        Dim mine As Integer = NewMember(own, Site.NewCode())
        ' Another author's member isn't shown, and saving it fails without change; a software
        ' moved to admin after loading is refused at save.
        a.Get("/admin/EditUser.aspx?id=" & id)
        Assert.DoesNotContain(zh, a.Html)
        a.Post("TextBoxzh", "stolen", "TextBoxmm", "p", "ButtonServe", "保存")
        Assert.Equal("保存数据失败", a.Alerts())
        Assert.Equal(zh, CStr(Col(id, "y_zh")))
        a.Get("/admin/EditUser.aspx?id=" & mine)
        Site.Sql("update [rjb] set r_sszz='admin' where r_sbm=@c", "@c", own)
        a.Post("TextBoxbz", "x", "ButtonServe", "保存")
        Assert.Equal("无权限操作此软件.", a.Alerts())
    End Sub

    <Fact>
    Public Sub EditUserShowsWhereTheMembersLastIPIs()
        Dim s As String = Site.NewSoft("admin")
        Dim b As Site = Site.AdminSite()
        ' Loopback, private-range and other addresses map to 本机地址, 局域网 and 未知地址, shown in
        ' TextBoxgsd.
        For Each c As String() In {({"127.0.0.1", "本机地址"}), ({"192.168.3.4", "局域网"}), ({"203.0.113.9", "未知地址"})}
            Dim id As Integer = NewMember(s, Site.NewCode())
            Site.Sql("update [yhb] set y_ip=@ip where y_id=@i", "@ip", c(0), "@i", id)
            b.Get("/admin/EditUser.aspx?id=" & id)
            Assert.Equal(c(1), Site.FormFields(b.Html)("TextBoxgsd"))
        Next
    End Sub
End Class
