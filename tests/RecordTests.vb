''' <summary>Admin console: recharge records, client and admin logs, blacklist and trial records.</summary>
Public Class RecordTests
    ''' <summary>Inserts a row (column, value, ...); answers its id (key), found by the first column.</summary>
    Private Shared Function Row(ByVal table As String, ByVal key As String, ByVal ParamArray nv() As Object) As Integer
        ' Splits the name/value list into column names and a matching parameter list whose names
        ' are "@p" plus the pair's starting index.
        Dim cols As New List(Of String), ps As New List(Of Object)
        ' Steps over pairs, so an odd trailing element is ignored. For example, ("j_czk", "a1",
        ' "j_ssrj", s) gives i = 0 and 2.
        For i As Integer = 0 To nv.Length - 2 Step 2
            cols.Add(CStr(nv(i)))
            ps.Add("@p" & i) : ps.Add(nv(i + 1))
        Next
        ' The placeholders are rebuilt from each column's position times two, so they match the
        ' names made above. Three columns give @p0, @p2 and @p4.
        Site.Sql("insert into [" & table & "](" & String.Join(",", cols) & ") values (" & String.Join(",", cols.Select(Function(c, i) "@p" & (i * 2))) & ")", ps.ToArray())
        ' The id is the largest key among rows whose first column equals the first value, so the
        ' first value should be unique to this row. The tests make it unique by adding a fresh
        ' code to it.
        Return CInt(Site.Value("select max(" & key & ") from [" & table & "] where " & cols(0) & "=@v", "@v", nv(1)))
    End Function

    ''' <summary>
    ''' Counts the table's rows where one column equals a value. It lets the tests check the
    ''' database directly after each page operation.
    ''' </summary>
    Private Shared Function Count(ByVal table As String, ByVal col As String, ByVal value As Object) As Integer
        Return CInt(Site.Value("select count(*) from [" & table & "] where " & col & "=@v", "@v", value))
    End Function

    ''' <summary>Opens a list page filtered to one software and one date choice ("2" all).</summary>
    Private Shared Sub Open(ByVal b As Site, ByVal page As String, ByVal soft As String, Optional ByVal sj As String = "2")
        ' Loads the page first so that the postback below has this page's form and its view state
        ' to send back.
        b.Get("/admin/" & page & ".aspx")
        ' Raises the software dropdown's postback while also setting the date choice. The list is
        ' then filtered by both.
        b.PostBackTo("DropDownListrj", "DropDownListrj", soft, "DropDownListsj", sj)
    End Sub

    ''' <summary>Runs operation op of the list with the box's value and the rows of the given ids checked; answers the alerts.</summary>
    Private Shared Function Exec(ByVal b As Site, ByVal op As String, ByVal value As String, ByVal ParamArray ids() As Integer) As String
        ' Sets the operation dropdown and the value box, and includes the execute button's name
        ' and text, so the page treats the post as a click on that button.
        Dim f As New List(Of String) From {"DropDownListcz", op, "TextBoxshuzhi", value, "Buttonzhix", "执行"}
        For Each id As Integer In ids
            ' RowBox asserts that the row is on the page last loaded, so each id must be listed on
            ' the current page.
            f.Add(b.RowBox(id))
            f.Add("on")
        Next
        ' Post rebuilds the form from the last answer, so successive Exec calls each post from the
        ' page the previous one returned.
        b.Post(f.ToArray())
        Return b.Alerts()
    End Function

    ''' <summary>Runs a "clear all" operation, then puts back (with new ids) the rows of other tests it removed.</summary>
    Private Shared Function ClearAll(ByVal b As Site, ByVal op As String, ByVal table As String, ByVal key As String, ByVal softCol As String, ByVal soft As String) As String
        ' Takes a snapshot of every row that belongs to another software before the operation,
        ' because a "clear all" empties the table for every software.
        Dim others As DataTable = Site.Sql("select * from [" & table & "] where " & softCol & "<>@s", "@s", soft)
        ' Runs the operation with an empty value box and no rows checked.
        Dim alerts As String = Exec(b, op, "")
        ' Leaves out the key column so that the database gives each restored row a new id.
        Dim cols = others.Columns.Cast(Of DataColumn)().Where(Function(c) c.ColumnName <> key).ToList()
        For Each r As DataRow In others.Rows
            ' Inserts each saved row again with one parameter per column. Rows of this test's
            ' software are not restored, so callers can then assert a count of zero.
            Site.Sql("insert into [" & table & "](" & String.Join(",", cols.Select(Function(c) c.ColumnName)) & ") values (" & String.Join(",", cols.Select(Function(c) "@" & c.ColumnName)) & ")",
                     cols.SelectMany(Function(c) New Object() {"@" & c.ColumnName, r(c)}).ToArray())
        Next
        Return alerts
    End Function

    ''' <summary>Load, search, software and date filters and paging of each list page (as the admin).</summary>
    <Theory>
    <InlineData("Cardrecords", "jb", "j_ssrj", "j_czk", "j_czsj")>
    <InlineData("loglist", "jdlog", "l_ssrj", "l_mark", "l_time")>
    <InlineData("Aloglist", "adlog", "d_ssrj", "d_mark", "d_time")>
    <InlineData("BlackClass", "jdblack", "b_ssrj", "b_user", "")>
    <InlineData("Tryclass", "sylb", "s_ssrj", "s_jqm", "s_zhsysj")>
    Public Sub ListSearchesFiltersAndPages(ByVal page As String, ByVal table As String, ByVal softCol As String, ByVal textCol As String, ByVal timeCol As String)
        ' Uses a fresh software owned by "admin", so the list filtered to it holds only this
        ' test's rows.
        Dim s As String = Site.NewSoft("admin")
        ' Sixteen rows give two list pages, which the paging checks below need.
        For i As Integer = 1 To 16
            ' Each row carries a searchable text "row<i>x" and, where the table has a time column,
            ' the current server time.
            Site.Sql("insert into [" & table & "](" & softCol & "," & textCol & If(timeCol = "", "", "," & timeCol) & ") values (@s,@t" & If(timeCol = "", "", ",GetDate()") & ")", "@s", s, "@t", "row" & i & "x")
        Next
        ' Adds one row dated yesterday. With the date choice "" the total stays 16, so that choice
        ' leaves this row out. Choice "1" then shows only this row and "2" shows all 17.
        If timeCol <> "" Then Site.Sql("insert into [" & table & "](" & softCol & "," & textCol & "," & timeCol & ") values (@s,'old',@d)", "@s", s, "@d", Date.Now.AddDays(-1))
        Dim b As Site = Site.AdminSite()
        b.Get("/admin/" & page & ".aspx")
        ' The new software's code appears as an option value in the software dropdown.
        Assert.Contains("value=""" & s & """", b.Html)
        Open(b, page, s, "")
        Assert.Equal("16", b.Label("LabelAllRs"))
        Assert.Equal("1/2", b.Label("LabelNowAllPage"))
        ' The last row inserted is on the first page.
        Assert.Contains("row16x", b.Html)
        b.PostBackTo("LinkButtonDown")
        Assert.Equal("2/2", b.Label("LabelNowAllPage"))
        ' A go-to box value that is not a number leaves the page where it was.
        b.PostBackTo("TextBoxGoTo", "TextBoxGoTo", "x")
        Assert.Equal("2/2", b.Label("LabelNowAllPage"))
        b.PostBackTo("TextBoxGoTo", "TextBoxGoTo", "1")
        Assert.Equal("1/2", b.Label("LabelNowAllPage"))
        b.PostBackTo("LinkButtonTail")
        Assert.Equal("2/2", b.Label("LabelNowAllPage"))
        b.PostBackTo("LinkButtonFirst")
        Assert.Equal("1/2", b.Label("LabelNowAllPage"))
        ' A search is a plain button post, not a postback. Of the sixteen texts, only "row12x"
        ' matches.
        b.Post("ttbSearch", "row12x", "ButtonttbSearch", "搜索")
        Assert.Equal("1", b.Label("LabelAllRs"))
        Assert.Contains("row12x", b.Html)
        If timeCol <> "" Then
            ' Clears the search box while switching the date choice, so only the date filter
            ' applies.
            b.PostBackTo("DropDownListsj", "ttbSearch", "", "DropDownListsj", "1")
            Assert.Equal("1", b.Label("LabelAllRs"))
            Assert.Contains(">old<", b.Html)
            b.PostBackTo("DropDownListsj", "DropDownListsj", "2")
            Assert.Equal("17", b.Label("LabelAllRs"))
        End If
    End Sub

    ''' <summary>An author sees and deletes only rows of his own software; empty boxes and admin-only operations are refused.</summary>
    <Theory>
    <InlineData("Cardrecords", "jb", "j_ssrj", "j_czk", "请在输入框中输入代理账号.", "4")>
    <InlineData("loglist", "jdlog", "l_ssrj", "l_mark", "请在输入框中输入操作账号.", "5,6")>
    <InlineData("Aloglist", "adlog", "d_ssrj", "d_mark", "请在输入框中输入操作账号.", "5,6")>
    <InlineData("BlackClass", "jdblack", "b_ssrj", "b_user", "", "3")>
    <InlineData("Tryclass", "sylb", "s_ssrj", "s_jqm", "", "3")>
    Public Sub AuthorIsHeldToOwnSoftware(ByVal page As String, ByVal table As String, ByVal softCol As String, ByVal textCol As String, ByVal op3Empty As String, ByVal adminOps As String)
        ' AuthorSite fills this with the fresh author's account name.
        Dim author As String = Nothing
        Dim b As Site = Site.AuthorSite(author)
        Dim mine As String = Site.NewSoft(author), other As String = Site.NewSoft("admin")
        ' Inserts one row for the author's software and one for the admin's software. Each text is
        ' prefixed with "m" or "o" so each row can be counted on its own.
        Site.Sql("insert into [" & table & "](" & softCol & "," & textCol & ") values (@m,@mt),(@o,@ot)", "@m", mine, "@mt", "m" & mine, "@o", other, "@ot", "o" & other)
        Open(b, page, "")
        Assert.Contains("m" & mine, b.Html)
        Assert.DoesNotContain("o" & other, b.Html)
        ' The other software's code must not appear anywhere on the page, including the software
        ' dropdown.
        Assert.DoesNotContain(other, b.Html)
        ' Operation 2 deletes by software code; an empty box is refused before any permission
        ' check.
        Assert.Equal("请在输入框中输入软件识别码.", Exec(b, "2", ""))
        Assert.Equal("无权限操作此软件.", Exec(b, "2", other))
        ' Only pages where operation 3 works by account pass a message here. On the blacklist and
        ' trial lists, operation 3 is in the admin-only set instead.
        If op3Empty <> "" Then
            Assert.Equal(op3Empty, Exec(b, "3", ""))
            Assert.Equal("无权限操作此软件.", Exec(b, "3", "someone"))
        End If
        ' Only the jdlog and adlog pages have operation 4, which removes expired logs. An author
        ' is refused it with an empty box.
        If table.EndsWith("log") Then Assert.Equal("无权限操作此软件.", Exec(b, "4", ""))
        ' adminOps lists the operations that each page keeps for the admin, for example "5,6" for
        ' the two log lists.
        For Each op As String In adminOps.Split(","c)
            Assert.Equal("无权限执行此操作.", Exec(b, op, ""))
        Next
        ' None of the refused operations removed either row.
        Assert.Equal(1, Count(table, textCol, "o" & other))
        Assert.Equal(1, Count(table, textCol, "m" & mine))
        ' Deleting by the author's own software succeeds, and the message names the code in square
        ' brackets.
        Dim done As String = Exec(b, "2", mine)
        Assert.StartsWith("成功删除", done)
        Assert.Contains("[" & mine & "]", done)
        Assert.Equal(0, Count(table, textCol, "m" & mine))
    End Sub

    <Fact>
    Public Sub CardrecordsDeletesCheckedAgentSoftwareAndAll()
        ' ag is a fresh name used as j_zkr, the agent account that operation 3 deletes by.
        Dim s As String = Site.NewSoft("admin"), ag As String = Site.NewCode()
        ' Rows a and c have j_zkr "x", so only row b matches the agent.
        Dim a As Integer = Row("jb", "j_id", "j_czk", "a" & s, "j_ssrj", s, "j_zkr", "x")
        Row("jb", "j_id", "j_czk", "b" & s, "j_ssrj", s, "j_zkr", ag)
        Row("jb", "j_id", "j_czk", "c" & s, "j_ssrj", s, "j_zkr", "x")
        Dim b As Site = Site.AdminSite()
        Open(b, "Cardrecords", s)
        ' Operation 1 deletes the checked rows, and with none checked it is refused.
        Assert.Equal("至少选择一项.", Exec(b, "1", ""))
        Assert.Equal("成功删除选中数据:1个", Exec(b, "1", "", a))
        Assert.Equal(2, Count("jb", "j_ssrj", s))
        ' Deleting by agent is limited to the software on screen. Of the two rows left, it removes
        ' b and keeps c.
        Assert.Equal("成功删除代理账号为[" & ag & "],所属软件为[" & s & "]的所有充值记录.", Exec(b, "3", ag))
        Assert.Equal(0, Count("jb", "j_zkr", ag))
        Assert.Equal(1, Count("jb", "j_ssrj", s))
        ' Operation 2 by code removes the last row of this software.
        Exec(b, "2", s)
        Assert.Equal(0, Count("jb", "j_ssrj", s))
        ' the operations are in the admin log, as Aloglist shows them
        Open(b, "Aloglist", s)
        Assert.Contains("充值记录,删除代理账号为[" & ag & "]", b.Html)
        Assert.Contains("充值记录,删除此识别码的所有充值记录", b.Html)
        ' Puts back one row so that the clear-all below has something of this software to remove.
        Row("jb", "j_id", "j_czk", "d" & s, "j_ssrj", s)
        Open(b, "Cardrecords", s)
        ' Operation 4 empties jb for every software; ClearAll then restores the other softwares'
        ' rows.
        Assert.Equal("成功清空所有软件的全部充值记录.", ClearAll(b, "4", "jb", "j_id", "j_ssrj", s))
        Assert.Equal(0, Count("jb", "j_ssrj", s))
    End Sub

    ''' <summary>loglist and Aloglist: delete checked, by software, by account, expired, all, and re-create the table.</summary>
    <Theory>
    <InlineData("loglist", "jdlog", "l", "客户日志,")>
    <InlineData("Aloglist", "adlog", "d", "管理日志,")>
    Public Sub LogListDeletesAndRecreates(ByVal page As String, ByVal table As String, ByVal p As String, ByVal logText As String)
        ' p is the column prefix ("l" or "d"). start, with two seconds of slack, limits the log
        ' count at the end to rows written during this test.
        Dim s As String = Site.NewSoft("admin"), u As String = Site.NewCode(), start As Date = Date.Now.AddSeconds(-2)
        Dim one As Integer = Row(table, p & "_id", p & "_mark", "one" & s, p & "_ssrj", s, p & "_user", "x", p & "_time", Date.Now)
        Row(table, p & "_id", p & "_mark", "two" & s, p & "_ssrj", s, p & "_user", u, p & "_time", Date.Now)
        ' A row three days old counts as expired for operation 4, while the rows stamped now do
        ' not.
        Row(table, p & "_id", p & "_mark", "old" & s, p & "_ssrj", s, p & "_user", "x", p & "_time", Date.Now.AddDays(-3))
        Row(table, p & "_id", p & "_mark", "new" & s, p & "_ssrj", s, p & "_user", "x", p & "_time", Date.Now)
        Dim b As Site = Site.AdminSite()
        Open(b, page, s)
        ' Deletes only the checked row "one".
        Assert.Equal("成功删除选中日志:1个", Exec(b, "1", "", one))
        Assert.Equal(0, Count(table, p & "_mark", "one" & s))
        ' Removes only row "two", the one whose account is u.
        Assert.Equal("成功删除操作账号为[" & u & "],所属软件为[" & s & "]的所有日志.", Exec(b, "3", u))
        Assert.Equal(0, Count(table, p & "_user", u))
        Assert.Equal("成功删除过期日志,所属软件为[" & s & "]的所有日志.", Exec(b, "4", ""))
        Assert.Equal(0, Count(table, p & "_mark", "old" & s))
        Assert.Equal(1, Count(table, p & "_mark", "new" & s))
        ' At this point only row "new" is left for this software.
        Assert.Equal("成功删除软件识别码为[" & s & "]的所有日志.", Exec(b, "2", s))
        Assert.Equal(0, Count(table, p & "_mark", "new" & s))
        ' Records the table's column list from an empty query so it can be compared after the
        ' rebuild.
        Dim cols As String = String.Join(",", Site.Sql("select * from [" & table & "] where 1=0").Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))
        Row(table, p & "_id", p & "_mark", "all" & s, p & "_ssrj", s)
        ' Operation 5 empties the table for every software, including this test's row "all".
        Assert.Equal("成功清空所有软件的全部日志.", Exec(b, "5", ""))
        Assert.Equal(0, Count(table, p & "_mark", "all" & s))
        ' Operation 6 rebuilds the log table. The column list must be the same afterwards.
        Assert.Equal("成功重建日志列表.", Exec(b, "6", ""))
        Assert.Equal(cols, String.Join(",", Site.Sql("select * from [" & table & "] where 1=0").Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName)))
        ' The rebuild itself writes one admin-log row, whose text starts with the page's own
        ' prefix.
        Assert.Equal(1, CInt(Site.Value("select count(*) from [adlog] where d_mark=@m and d_time>=@t", "@m", logText & "重建日志列表", "@t", start)))
        ' The rebuilt table still takes inserts and lists them on the page.
        Row(table, p & "_id", p & "_mark", "after" & s, p & "_ssrj", s, p & "_time", Date.Now)
        Open(b, page, s)
        Assert.Contains("after" & s, b.Html)
    End Sub

    <Fact>
    Public Sub AloglistFiltersGlobalOperations()
        Dim nobody As String = Site.NewCode()
        Dim b As Site = Site.AdminSite()
        b.Get("/admin/SoftClass.aspx")
        ' Deletes every software of an author who owns none. The operation is still logged, and
        ' that log entry is looked for below.
        b.Post("DropDownListcz", "2", "TextBoxshuzhi", nobody, "Buttonzhix", "执行")
        ' Passes "全局" as the software choice, and the entry for the author-wide delete is listed
        ' under it.
        Open(b, "Aloglist", "全局")
        Assert.Contains("软件列表,删除作者" & nobody & "的所有软件", b.Html)
    End Sub

    <Fact>
    Public Sub BlackClassDeletesAndAddEditEntries()
        Dim author As String = Nothing
        Dim b As Site = Site.AuthorSite(author)
        Dim s As String = Site.NewSoft(author), other As String = Site.NewSoft("admin")
        ' With action=add, the list page writes a script that opens the add dialog.
        b.Get("/admin/BlackClass.aspx?action=add")
        Assert.Contains("showDiloger('AddBlack.aspx',220,285,'黑名单添加')", b.Html)
        b.Get("/admin/AddBlack.aspx")
        ' Fills every field of the add form and picks the author's own software.
        b.Post("TextBoxzh", "u" & s, "TextBoxjqm", "m1", "TextBoxip", "1.2.3.4", "TextBoxbz", "why", "DropDownListrj", s, "ButtonServe", "保存")
        Assert.Equal("添加数据成功.", b.Alerts())
        ' Finds the new entry by all the values just saved.
        Dim id As Integer = CInt(Site.Value("select b_id from [jdblack] where b_user=@u and b_jqm='m1' and b_ip='1.2.3.4' and b_so='why' and b_ssrj=@s", "@u", "u" & s, "@s", s))
        b.Get("/admin/EditBlack.aspx?id=" & id)
        Assert.Contains("value=""1.2.3.4""", b.Html)
        ' Posts from the edit page's form, so only the IP changes and the other fields keep their
        ' loaded values.
        b.Post("TextBoxip", "5.6.7.8", "ButtonServe", "保存")
        Assert.Equal("保存数据成功.", b.Alerts())
        Assert.Equal("5.6.7.8", Site.Value("select b_ip from [jdblack] where b_id=@i", "@i", id))
        ' another author's entry is not his to edit
        Dim theirs As Integer = Row("jdblack", "b_id", "b_user", "t" & other, "b_ssrj", other)
        b.Get("/admin/EditBlack.aspx?id=" & theirs)
        ' Even when the post names the author's own software, the edit of another software's entry
        ' fails and the row is unchanged.
        b.Post("TextBoxzh", "changed", "DropDownListrj", s, "ButtonServe", "保存")
        Assert.Equal("保存数据失败.", b.Alerts())
        Assert.Equal("t" & other, Site.Value("select b_user from [jdblack] where b_id=@i", "@i", theirs))
        ' the author's operations are in the admin log he sees
        Open(b, "Aloglist", "")
        Assert.Contains("黑名单添加成功", b.Html)
        Assert.Contains("黑名单编辑保存成功", b.Html)
        ' an author without software can add nothing
        Dim lone As String = Nothing
        Dim c As Site = Site.AuthorSite(lone)
        c.Get("/admin/AddBlack.aspx")
        ' Posts only the account box, leaving the form's other fields as loaded.
        c.Post("TextBoxzh", "x" & s, "ButtonServe", "保存")
        Assert.Equal("无权限操作此软件.", c.Alerts())
        Assert.Equal(0, Count("jdblack", "b_user", "x" & s))
        ' the admin deletes checked rows and clears the list
        Dim a As Site = Site.AdminSite()
        Open(a, "BlackClass", s)
        ' The admin deletes the checked entry made above.
        Assert.Equal("成功删除选中数据:1个", Exec(a, "1", "", id))
        Assert.Equal(0, Count("jdblack", "b_id", id))
        ' Adds another row so the clear-all below has something of this software to remove.
        Row("jdblack", "b_id", "b_user", "y" & s, "b_ssrj", s)
        Open(a, "BlackClass", s)
        ' Operation 3 empties jdblack for every software; ClearAll restores the other softwares'
        ' entries.
        Assert.Equal("成功清空所有黑名单数据.", ClearAll(a, "3", "jdblack", "b_id", "b_ssrj", s))
        Assert.Equal(0, Count("jdblack", "b_ssrj", s))
    End Sub

    <Fact>
    Public Sub TrialListDeletesCheckedAndAll()
        Dim s As String = Site.NewSoft("admin")
        ' Two trial rows; only "one" is checked below.
        Dim one As Integer = Row("sylb", "s_id", "s_jqm", "one" & s, "s_ssrj", s)
        Row("sylb", "s_id", "s_jqm", "two" & s, "s_ssrj", s)
        Dim b As Site = Site.AdminSite()
        Open(b, "Tryclass", s)
        Assert.Equal("成功删除选中数据:1个", Exec(b, "1", "", one))
        Assert.Equal(1, Count("sylb", "s_ssrj", s))
        ' Reloads the list filtered to the software before the clear-all is posted.
        Open(b, "Tryclass", s)
        ' Operation 3 empties sylb for every software; ClearAll restores the other softwares'
        ' rows.
        Assert.Equal("成功清空所有软件的全部试用记录.", ClearAll(b, "3", "sylb", "s_id", "s_ssrj", s))
        Assert.Equal(0, Count("sylb", "s_ssrj", s))
    End Sub
End Class
