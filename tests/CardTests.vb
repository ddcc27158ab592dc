Imports System.Text.RegularExpressions

''' <summary>Card types (StrainClass, AddStrain, EditStrain) and recharge cards (Cardclass, AddCard, EditCardclass) of the admin console.</summary>
Public Class CardTests
    ''' <summary>
    ''' Const concatenation compiles only because Site.Root is itself a Const.
    ''' </summary>
    Private Const Pages As String = Site.Root & "admin/"

    '---------------- data of the tests' own
    Private Shared Function NewStrain(ByVal soft As String, Optional ByVal agent As String = "", Optional ByVal ws As Integer = 0, Optional ByVal prefix As String = "", Optional ByVal days As Integer = 30) As String
        ' Names start with kz. AddStrain and EditStrain refuse a name already in ajg, which the
        ' tests trigger by reusing one of these.
        Dim name As String = "kz" & Site.NewCode()
        ' Besides the parameters, every type gets price 1, a_zt 0, a_klfjsx 'fx', 5 points and an
        ' unbind count of 2. AddCard copies days, points, unbind count and a_klfjsx into its
        ' cards, as its test reads 30, 5, 2 and fx back from kb.
        Site.Sql("insert into [ajg](a_klmc,a_klsj,a_klssrj,a_kljg,a_klkt,a_zt,a_klws,a_klssdl,a_klfjsx,a_klds,a_kljbcs) values (@n,@d,@s,1,@k,0,@w,@a,'fx',5,2)",
                 "@n", name, "@d", days, "@s", soft, "@k", prefix, "@w", ws, "@a", agent)
        Return name
    End Function

    Private Shared Function NewCard(ByVal soft As String, Optional ByVal maker As String = "") As String
        ' KM plus 16 upper-cased characters. Tests find the card again by this k_km.
        Dim km As String = "KM" & Site.NewCode(16).ToUpper()
        ' Every card starts with k_sj 30 and k_fk 1, which EditCardclass's form shows as loaded
        ' values.
        Site.Sql("insert into [kb](k_km,k_sj,k_zkr,k_ssrj,k_bz,k_fk,k_ds,k_jbcs,k_fjsx) values (@k,30,@z,@s,'',1,0,0,'')", "@k", km, "@z", maker, "@s", soft)
        Return km
    End Function

    Private Shared Function Id(ByVal sql As String, ByVal key As String) As String
        ' Binds key as @k in a one-parameter query and returns the value as text. It is used for
        ' ids that go into page URLs and row boxes.
        Return CStr(Site.Value(sql, "@k", key))
    End Function

    Private Shared Function Count(ByVal sql As String, ByVal key As String) As Integer
        ' Like Id, but converts to Integer for counts and sums.
        Return CInt(Site.Value(sql, "@k", key))
    End Function

    ''' <summary>The row's columns as text, joined by "|".</summary>
    Private Shared Function Cols(ByVal r As DataRow, ByVal ParamArray names() As String) As String
        ' Trim makes the comparison independent of spaces around the stored text.
        Return String.Join("|", names.Select(Function(n) CStr(r(n)).Trim()))
    End Function

    '---------------- StrainClass
    <Fact>
    Public Sub StrainClassListsSearchesPagesAndDeletes()
        ' Two of the 16 types carry the agent, so the delete-by-agent step removes exactly 2.
        Dim soft As String = Site.NewSoft("admin"), agent As String = Site.NewCode()
        Dim names As New List(Of String)
        For i As Integer = 1 To 16
            names.Add(NewStrain(soft, If(i <= 2, agent, "")))
        Next
        ' N counts this software's types. The deletes below take it from 16 to 15, then 13, then
        ' 0.
        Const N As String = "select count(*) from [ajg] where a_klssrj=@k"
        Dim b As Site = Site.AdminSite()
        ' With action=add the list page emits the script that opens the AddStrain dialog.
        b.Get(Pages & "StrainClass.aspx?action=add")
        Assert.Contains("showDiloger('AddStrain.aspx',385,400,", b.Html)
        ' Searching by the software code finds all 16, shown as page 1/2.
        b.Post("ttbSearch", soft, "ButtonttbSearch", "查询")
        Assert.Equal("16", b.Label("LabelAllRs"))
        Assert.Equal("1/2", b.Label("LabelNowAllPage"))
        b.PostBackTo("LinkButtonDown")
        Assert.Equal("2/2", b.Label("LabelNowAllPage"))
        ' A non-numeric go-to value leaves the page at 2/2. The value 1 goes back to 1/2.
        b.PostBackTo("TextBoxGoTo", "TextBoxGoTo", "x")
        Assert.Equal("2/2", b.Label("LabelNowAllPage"))
        b.PostBackTo("TextBoxGoTo", "TextBoxGoTo", "1")
        Assert.Equal("1/2", b.Label("LabelNowAllPage"))
        ' Picking the software in DropDownListrj with an empty search still lists all 16, each
        ' linked to EditStrain.
        b.PostBackTo("DropDownListrj", "ttbSearch", "", "DropDownListrj", soft)
        Assert.Equal("16", b.Label("LabelAllRs"))
        Assert.Contains("EditStrain.aspx?id=", b.Html)

        ' Option 1 with the row box of the highest a_id checked deletes that single row.
        b.Post(b.RowBox(Id("select max(a_id) from [ajg] where a_klssrj=@k", soft)), "on", "DropDownListcz", "1", "Buttonzhix", "执行")
        Assert.Equal("成功删除选中数据:1个", b.Alerts())
        Assert.Equal(15, Count(N, soft))
        ' Option 3 with the agent in TextBoxshuzhi deletes that agent's 2 types (15 to 13). Option
        ' 2 with the software code deletes the rest.
        b.Post("DropDownListcz", "3", "TextBoxshuzhi", agent, "DropDownListrj", soft, "Buttonzhix", "执行")
        Assert.Contains("成功删除所属代理为[" & agent & "]", b.Alerts())
        Assert.Equal(13, Count(N, soft))
        b.Post("DropDownListcz", "2", "TextBoxshuzhi", soft, "Buttonzhix", "执行")
        Assert.Contains("成功删除所属软件为[" & soft & "]的所有卡种", b.Alerts())
        Assert.Equal(0, Count(N, soft))
        ' the admin empties the card type table
        NewStrain(soft)
        ' Option 4 empties all of ajg, not only this software's rows, as the unfiltered count
        ' shows.
        b.Post("DropDownListcz", "4", "Buttonzhix", "执行")
        Assert.Equal("成功清空所有卡种.", b.Alerts())
        Assert.Equal(0, CInt(Site.Value("select count(*) from [ajg]")))
    End Sub

    <Fact>
    Public Sub StrainClassChecksEmptyBoxesAndAnAuthorsRights()
        Dim b As Site = Site.AdminSite()
        b.Get(Pages & "StrainClass.aspx")
        ' Options 2 and 3 both need TextBoxshuzhi. An empty box gets a specific alert for each.
        b.Post("DropDownListcz", "2", "TextBoxshuzhi", "", "Buttonzhix", "执行")
        Assert.Equal("请在输入框中输入软件识别码.", b.Alerts())
        b.Post("DropDownListcz", "3", "TextBoxshuzhi", "", "Buttonzhix", "执行")
        Assert.Equal("请在输入框中输入代理账号.", b.Alerts())

        Dim name As String = Nothing
        ' name starts as Nothing and is used afterwards, so AuthorSite sets it to the logged-in
        ' author's account, which NewSoft then records as owner.
        Dim a As Site = Site.AuthorSite(name)
        Dim own As String = Site.NewSoft(name), other As String = Site.NewSoft("admin")
        NewStrain(own) : NewStrain(own) : NewStrain(other)
        a.Get(Pages & "StrainClass.aspx")
        ' The author's list holds only the 2 types of their own software.
        Assert.Equal("2", a.Label("LabelAllRs"))
        Assert.Contains(own, a.Html)
        Assert.DoesNotContain(other, a.Html)
        ' The author cannot delete by another software's code or use option 4, and the admin's
        ' type survives (count 1). Deleting by the author's own code works.
        a.Post("DropDownListcz", "2", "TextBoxshuzhi", other, "Buttonzhix", "执行")
        Assert.Equal("无权限操作此软件.", a.Alerts())
        a.Post("DropDownListcz", "4", "Buttonzhix", "执行")
        Assert.Equal("无权限执行此操作.", a.Alerts())
        Assert.Equal(1, Count("select count(*) from [ajg] where a_klssrj=@k", other))
        a.Post("DropDownListcz", "2", "TextBoxshuzhi", own, "Buttonzhix", "执行")
        Assert.Equal(0, Count("select count(*) from [ajg] where a_klssrj=@k", own))
    End Sub

    '---------------- AddStrain and EditStrain
    <Fact>
    Public Sub AddStrainAddsACardType()
        Dim soft As String = Site.NewSoft("admin"), name As String = "kz" & Site.NewCode()
        Dim b As Site = Site.AdminSite()
        b.Get(Pages & "AddStrain.aspx")
        ' Sets every field, with values chosen so that each column can be told apart when read
        ' back.
        b.Post("TextBoxkzmc", name, "DropDownListrj", soft, "TextBoxsj", "90", "TextBoxjg", "12.5", "TextBoxds", "7", "TextBoxjbcs", "3",
               "TextBoxkt", "VIP", "DropDownListws", "1", "TextBoxssdl", "ag1", "TextBoxfjsx", "extra", "RadioButtonListzt", "2", "ButtonServe", "添加")
        Assert.Equal("添加成功.", b.Alerts())
        Dim r As DataRow = Site.Sql("select * from [ajg] where a_klmc=@n", "@n", name).Rows(0)
        Assert.Equal(soft, CStr(r("a_klssrj")))
        ' Each box lands in its column: TextBoxsj in a_klsj, TextBoxds in a_klds, TextBoxjbcs in
        ' a_kljbcs, DropDownListws in a_klws, RadioButtonListzt in a_zt, TextBoxkt in a_klkt,
        ' TextBoxssdl in a_klssdl and TextBoxfjsx in a_klfjsx.
        Assert.Equal("90|7|3|1|2|VIP|ag1|extra", Cols(r, "a_klsj", "a_klds", "a_kljbcs", "a_klws", "a_zt", "a_klkt", "a_klssdl", "a_klfjsx"))
        ' The price is compared as a Decimal, so 12.5 matches however many decimal places the
        ' column keeps.
        Assert.Equal(12.5D, CDec(r("a_kljg")))
        ' An add writes one adlog row whose d_mark ends with the new name.
        Assert.Equal(1, Count("select count(*) from [adlog] where d_mark=@k", "成功添加卡种:" & name))
    End Sub

    <Fact>
    Public Sub AddStrainChecksNumbersFieldsNameAndRights()
        Dim soft As String = Site.NewSoft("admin"), taken As String = NewStrain(soft)
        Dim b As Site = Site.AdminSite()
        b.Get(Pages & "AddStrain.aspx")
        ' ok holds the required fields. Fields a post does not name keep their previous values, so
        ' each step repairs the last bad box and breaks the next: days, price, points, unbind
        ' count, an empty name, then a taken name.
        Dim ok() As String = {"TextBoxkzmc", "kz" & Site.NewCode(), "DropDownListrj", soft, "ButtonServe", "添加"}
        b.Post(ok.Concat({"TextBoxsj", "abc"}).ToArray())
        Assert.Equal("卡种时间输入错误,只能输入数字.", b.Alerts())
        b.Post(ok.Concat({"TextBoxsj", "30", "TextBoxjg", "x"}).ToArray())
        Assert.Equal("卡种价格输入错误,只能输入数字.", b.Alerts())
        b.Post(ok.Concat({"TextBoxjg", "0", "TextBoxds", ""}).ToArray())
        Assert.Equal("卡种点数输入错误,只能输入数字.", b.Alerts())
        b.Post(ok.Concat({"TextBoxds", "0", "TextBoxjbcs", "1a"}).ToArray())
        Assert.Equal("解绑次数输入错误,只能输入数字.", b.Alerts())
        b.Post(ok.Concat({"TextBoxjbcs", "0", "TextBoxkzmc", ""}).ToArray())
        Assert.Equal("填写信息不完整.", b.Alerts())
        b.Post(ok.Concat({"TextBoxkzmc", taken}).ToArray())
        Assert.Equal("此卡类名称已经被使用.", b.Alerts())

        ' an author lists only their own software; one given away meanwhile is refused
        Dim name As String = Nothing
        ' The author's dropdown offers their own software and not the admin's.
        Dim a As Site = Site.AuthorSite(name)
        Dim own As String = Site.NewSoft(name)
        a.Get(Pages & "AddStrain.aspx")
        Assert.Contains(own, a.Html)
        Assert.DoesNotContain(soft, a.Html)
        ' Moving r_sszz to admin after the page loaded means the post still names the software,
        ' and the server refuses it without creating a row.
        Site.Sql("update [rjb] set r_sszz='admin' where r_sbm=@c", "@c", own)
        Dim fresh As String = "kz" & Site.NewCode()
        a.Post("TextBoxkzmc", fresh, "DropDownListrj", own, "ButtonServe", "添加")
        Assert.Equal("无权限操作此软件.", a.Alerts())
        Assert.Equal(0, Count("select count(*) from [ajg] where a_klmc=@k", fresh))
    End Sub

    <Fact>
    Public Sub EditStrainLoadsAndSavesACardType()
        Dim soft As String = Site.NewSoft("admin"), soft2 As String = Site.NewSoft("admin"), name As String = NewStrain(soft, "ag", 3, "P")
        Dim aid As String = Id("select a_id from [ajg] where a_klmc=@k", name)
        Dim b As Site = Site.AdminSite()
        b.Get(Pages & "EditStrain.aspx?id=" & aid)
        ' FormFields reads the rendered values. DropDownListws 3 and TextBoxkt P come from
        ' NewStrain(soft, "ag", 3, "P"), while 5 and 2 come from its fixed insert.
        Dim f = Site.FormFields(b.Html)
        Assert.Equal({name, soft, "30", "P", "3", "0", "ag", "5", "2"},
                     {f("TextBoxkzmc"), f("DropDownListrj"), f("TextBoxsj"), f("TextBoxkt"), f("DropDownListws"), f("RadioButtonListzt"), f("TextBoxssdl"), f("TextBoxds"), f("TextBoxjbcs")})
        ' One save changes the name, software, days, a_zt and a_klws. The other fields keep their
        ' loaded values.
        b.Post("TextBoxkzmc", name & "x", "DropDownListrj", soft2, "TextBoxsj", "60", "RadioButtonListzt", "3", "DropDownListws", "2", "ButtonServe", "保存")
        Assert.Equal("保存数据成功.", b.Alerts())
        ' aid came from the database, so only a numeric id is concatenated here.
        Dim r As DataRow = Site.Sql("select * from [ajg] where a_id=" & aid).Rows(0)
        Assert.Equal(name & "x|" & soft2 & "|60|3|2", Cols(r, "a_klmc", "a_klssrj", "a_klsj", "a_zt", "a_klws"))
    End Sub

    <Fact>
    Public Sub EditStrainChecksIdNumbersNameAndAnAuthorsRights()
        Dim soft As String = Site.NewSoft("admin"), name As String = NewStrain(soft), taken As String = NewStrain(soft)
        Dim aid As String = Id("select a_id from [ajg] where a_klmc=@k", name)
        Dim b As Site = Site.AdminSite()
        ' A non-numeric id gets the read-error alert.
        b.Get(Pages & "EditStrain.aspx?id=x1")
        Assert.Equal("读取数据错误", b.Alerts())
        b.Get(Pages & "EditStrain.aspx?id=" & aid)
        b.Post("TextBoxsj", "3d", "ButtonServe", "保存")
        Assert.Equal("卡种时间输入错误,只能输入数字.", b.Alerts())
        b.Post("TextBoxsj", "30", "TextBoxkzmc", "", "ButtonServe", "保存")
        Assert.Equal("填写信息不完整.", b.Alerts())
        ' Sessions is sampled before the refused duplicate-name save and again after it, and the
        ' count must not grow.
        Dim open As Integer = Site.Sessions()
        b.Post("TextBoxkzmc", taken, "ButtonServe", "保存")
        Assert.Equal("此卡类名称已经被使用.", b.Alerts())
        Assert.True(Site.Sessions() <= open, "the page left its connection open")

        ' an author can't read or save another's card type
        Dim who As String = Nothing
        Dim a As Site = Site.AuthorSite(who)
        Dim own As String = Site.NewSoft(who)
        ' An author opening another's type sees none of its data. Saving from that page fails, and
        ' a_klmc stays as it was.
        a.Get(Pages & "EditStrain.aspx?id=" & aid)
        Assert.DoesNotContain(name, a.Html)
        a.Post("TextBoxkzmc", "kz" & Site.NewCode(), "DropDownListrj", own, "ButtonServe", "保存")
        Assert.Equal("保存数据失败.", a.Alerts())
        Assert.Equal(name, CStr(Site.Value("select a_klmc from [ajg] where a_id=" & aid)))
    End Sub

    '---------------- Cardclass
    <Fact>
    Public Sub CardclassListsPagesAndChangesCheckedCards()
        Dim soft As String = Site.NewSoft("admin")
        ' 17 cards in all: 16 plain ones and one whose k_zkr is "maker" & soft, used by the
        ' search.
        For i As Integer = 1 To 16 : NewCard(soft) : Next
        Dim km As String = NewCard(soft, "maker" & soft)
        Dim kid As String = Id("select k_id from [kb] where k_km=@k", km)
        ' fk reads the card's k_fk, the value that the checked-row operations change.
        Dim fk As String = "select k_fk from [kb] where k_km=@k"
        Dim b As Site = Site.AdminSite()
        b.Get(Pages & "Cardclass.aspx?action=add")
        Assert.Contains("showDiloger('AddCard.aspx',500,345,", b.Html)
        ' Picking the software lists all 17. LinkButtonTail jumps to 2/2, and LinkButtonUp returns
        ' to 1/2.
        b.PostBackTo("DropDownListrj", "DropDownListrj", soft)
        Assert.Equal("17", b.Label("LabelAllRs"))
        b.PostBackTo("LinkButtonTail")
        Assert.Equal("2/2", b.Label("LabelNowAllPage"))
        b.PostBackTo("TextBoxGoTo", "TextBoxGoTo", "x")
        Assert.Equal("2/2", b.Label("LabelNowAllPage"))
        b.PostBackTo("LinkButtonUp")
        Assert.Equal("1/2", b.Label("LabelNowAllPage"))
        ' Searching by the maker finds only that card and links it to EditCardclass by its k_id.
        b.Post("ttbSearch", "maker" & soft, "ButtonttbSearch", "查询")
        Assert.Equal("1", b.Label("LabelAllRs"))
        Assert.Contains("EditCardclass.aspx?id=" & kid, b.Html)

        ' RowBox gives the checkbox field for this k_id. The same box is reused for every
        ' operation below.
        Dim chk As String = b.RowBox(kid)
        ' DropDownListxzcz 2 sets k_fk to 2, 3 sets it to 3, 4 returns it to 1, and 1 deletes the
        ' card.
        b.Post(chk, "on", "DropDownListxzcz", "2", "Buttonzhix", "执行")
        Assert.Equal("成功封停选中充值卡:1个", b.Alerts())
        Assert.Equal(2, Count(fk, km))
        b.Post(chk, "on", "DropDownListxzcz", "3", "Buttonzhix", "执行")
        Assert.Equal("成功深封选中充值卡:1个", b.Alerts())
        Assert.Equal(3, Count(fk, km))
        b.Post(chk, "on", "DropDownListxzcz", "4", "Buttonzhix", "执行")
        Assert.Equal("成功解封选中充值卡:1个", b.Alerts())
        Assert.Equal(1, Count(fk, km))
        ' Sending Nothing for the box leaves it unchecked, so the page asks for at least one
        ' selection.
        b.Post(chk, Nothing, "DropDownListxzcz", "1", "Buttonzhix", "执行")
        Assert.Equal("至少选择一项.", b.Alerts())
        b.Post(chk, "on", "DropDownListxzcz", "1", "Buttonzhix", "执行")
        Assert.Equal("成功删除选中充值卡:1个", b.Alerts())
        ' Deleting the one card leaves 16 of the 17.
        Assert.Equal(16, Count("select count(*) from [kb] where k_ssrj=@k", soft))
    End Sub

    <Fact>
    Public Sub CardclassGlobalOperationsByAgentAndBySoftware()
        Dim soft As String = Site.NewSoft("admin"), agent As String = Site.NewCode()
        Dim mine() As String = {NewCard(soft, agent), NewCard(soft, agent)}
        Dim rest As String = NewCard(soft, "other")
        ' fk sums k_fk over one maker's cards of this software. Two agent cards at 1 sum to 2, so
        ' 6 means both are at 3.
        Dim fk As String = "select sum(k_fk) from [kb] where k_zkr=@k and k_ssrj='" & soft & "'"
        Dim b As Site = Site.AdminSite()
        b.Get(Pages & "Cardclass.aspx")
        Dim byAgent() As String = {"TextBoxqj", agent, "DropDownListrj", soft, "Buttonzxqj", "执行"}
        ' Option 1 by agent sets both agent cards to 3 (sum 6) and leaves the "other" card at 1.
        ' Option 2 brings them back to 1 (sum 2).
        b.Post(byAgent.Concat({"DropDownListqjcz", "1"}).ToArray())
        Assert.Contains("成功深度封停代理帐号为[" & agent & "]", b.Alerts())
        Assert.Equal(6, Count(fk, agent))
        Assert.Equal(1, Count(fk, "other"))
        b.Post(byAgent.Concat({"DropDownListqjcz", "2"}).ToArray())
        Assert.Equal(2, Count(fk, agent))
        Dim bySoft() As String = {"TextBoxqj", soft, "DropDownListrj", "", "Buttonzxqj", "执行"}
        ' Options 4 and 5 act on the whole software: three cards at 3 sum to 9, then back to 3 at
        ' 1 each.
        b.Post(bySoft.Concat({"DropDownListqjcz", "4"}).ToArray())
        Assert.Contains("成功深封软件识别码为[" & soft & "]", b.Alerts())
        Assert.Equal(9, Count("select sum(k_fk) from [kb] where k_ssrj=@k", soft))
        b.Post(bySoft.Concat({"DropDownListqjcz", "5"}).ToArray())
        Assert.Equal(3, Count("select sum(k_fk) from [kb] where k_ssrj=@k", soft))
        ' Option 3 deletes the agent's 2 cards, leaving 1. Option 6 then deletes the software's
        ' remaining card.
        b.Post(byAgent.Concat({"DropDownListqjcz", "3"}).ToArray())
        Assert.Contains("成功删除代理帐号为[" & agent & "]", b.Alerts())
        Assert.Equal(1, Count("select count(*) from [kb] where k_ssrj=@k", soft))
        b.Post(bySoft.Concat({"DropDownListqjcz", "6"}).ToArray())
        Assert.Contains("成功删除软件识别码为[" & soft & "]", b.Alerts())
        Assert.Equal(0, Count("select count(*) from [kb] where k_ssrj=@k", soft))
        ' the admin empties the card table
        NewCard(soft)
        ' Option 7 empties all of kb, whatever the other boxes hold.
        b.Post(bySoft.Concat({"DropDownListqjcz", "7"}).ToArray())
        Assert.Equal("成功清空所有软件的全部充值卡.", b.Alerts())
        Assert.Equal(0, CInt(Site.Value("select count(*) from [kb]")))
    End Sub

    <Fact>
    Public Sub CardclassChecksBoxesSoftwareAndAnAuthorsRights()
        Dim other As String = Site.NewSoft("admin")
        Dim km As String = NewCard(other, "ag")
        Dim b As Site = Site.AdminSite()
        b.Get(Pages & "Cardclass.aspx")
        ' Options 1 to 3 need an agent in TextBoxqj, and options 4 to 6 need a software code.
        ' Option 1 with an agent but no software asks for the software.
        For Each op As String In {"1", "2", "3"}
            b.Post("DropDownListqjcz", op, "TextBoxqj", "", "Buttonzxqj", "执行")
            Assert.Equal("请在输入框中输入代理帐号.", b.Alerts())
        Next
        b.Post("DropDownListqjcz", "1", "TextBoxqj", "ag", "DropDownListrj", "", "Buttonzxqj", "执行")
        Assert.Equal("请在右边选择操作软件.", b.Alerts())
        For Each op As String In {"4", "5", "6"}
            b.Post("DropDownListqjcz", op, "TextBoxqj", "", "Buttonzxqj", "执行")
            Assert.Equal("请在输入框中输入软件识别码.", b.Alerts())
        Next

        Dim name As String = Nothing
        Dim a As Site = Site.AuthorSite(name)
        Dim own As String = Site.NewSoft(name)
        NewCard(own)
        a.Get(Pages & "Cardclass.aspx")
        ' The author's list shows only their one card, not the admin's.
        Assert.Equal("1", a.Label("LabelAllRs"))
        Assert.DoesNotContain(km, a.Html)
        ' Per-software options on another's software, and option 7, are refused. The admin card
        ' keeps k_fk 1, while option 6 on the author's own software removes its card.
        For Each op As String In {"4", "5", "6"}
            a.Post("DropDownListqjcz", op, "TextBoxqj", other, "Buttonzxqj", "执行")
            Assert.Equal("无权限操作此软件.", a.Alerts())
        Next
        a.Post("DropDownListqjcz", "7", "Buttonzxqj", "执行")
        Assert.Equal("无权限执行此操作.", a.Alerts())
        Assert.Equal(1, Count("select k_fk from [kb] where k_km=@k", km))
        a.Post("DropDownListqjcz", "6", "TextBoxqj", own, "Buttonzxqj", "执行")
        Assert.Equal(0, Count("select count(*) from [kb] where k_ssrj=@k", own))
    End Sub

    '---------------- AddCard
    <Fact>
    Public Sub AddCardGeneratesShowsAndDownloadsCards()
        Dim soft As String = Site.NewSoft("admin")
        ' Three types are made: a_klws 1 with prefix VIP, a_klws 3 with no prefix, and a_klws 1
        ' with prefix ORDER.
        Dim mixed As String = NewStrain(soft, "", 1, "VIP"), digits As String = NewStrain(soft, "", 3), keyword As String = NewStrain(soft, "", 1, "ORDER")
        Dim b As Site = Site.AdminSite()
        b.Get(Pages & "AddCard.aspx")
        ' The dropdown shows each type as its name, a dash and the software code.
        Assert.Contains(mixed & "-" & soft, b.Html)
        b.Post("DropDownListkz", digits, "NumberBoxsl", "2", "ButtonServe", "生成")
        Assert.Equal("生成充值卡成功", b.Alerts())
        ' a_klws 3 yields 32-digit numeric cards, one per CRLF-separated line in TextBoxczk.
        Assert.All(Site.FormFields(b.Html)("TextBoxczk").Trim().Split({vbCrLf}, StringSplitOptions.None), Sub(c) Assert.Matches("^[0-9]{32}$", c))
        b.Post("DropDownListkz", keyword, "NumberBoxsl", "1", "ButtonServe", "生成")
        ' The ORDER prefix stays at the start of the card.
        Assert.StartsWith("ORDER", Site.FormFields(b.Html)("TextBoxczk").Trim())
        b.Post("DropDownListkz", mixed, "NumberBoxsl", "3", "TextBoxzkr", "maker1", "TextBoxbz", "note1", "ButtonServe", "生成")
        Assert.Equal("生成充值卡成功", b.Alerts())
        Dim cards() As String = Site.FormFields(b.Html)("TextBoxczk").Trim().Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal(3, cards.Length)
        ' a_klws 1 with VIP gives 16 characters: the prefix, then 13 drawn from digits and the
        ' letters A to Z except S.
        Assert.All(cards, Sub(c) Assert.Matches("^VIP[A-RT-Z0-9]{13}$", c))
        Dim rows As DataTable = Site.Sql("select * from [kb] where k_ssrj=@s and k_zkr='maker1' order by k_km", "@s", soft)
        ' The rows with k_zkr maker1 are exactly the cards shown, compared in ordinal sort order
        ' on both sides.
        Assert.Equal(cards.OrderBy(Function(c) c, StringComparer.Ordinal), rows.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("k_km"))).OrderBy(Function(c) c, StringComparer.Ordinal))
        ' Each card takes the type's 30 days, 5 points, unbind count 2 and a_klfjsx, plus k_fk 1
        ' and the note from TextBoxbz.
        Assert.Equal("30|1|5|2|note1|fx", Cols(rows.Rows(0), "k_sj", "k_fk", "k_ds", "k_jbcs", "k_bz", "k_fjsx"))
        ' The adlog mark records the count and the type name.
        Assert.Equal(1, Count("select count(*) from [adlog] where d_mark=@k", "生成充值卡[数量:3类型:" & mixed & "]"))

        b.Post("Button1", "下载")
        ' Button1 answers the cards shown as plain text lines joined by CRLF.
        Assert.Equal(String.Join(vbCrLf, cards), b.Html.Trim())
    End Sub

    <Fact>
    Public Sub AddCardChecksCountTypeAndAnAuthorsTypes()
        Dim soft As String = Site.NewSoft("admin")
        ' tooLong's 9001 days is over the page's 9000-day limit.
        Dim good As String = NewStrain(soft), tooLong As String = NewStrain(soft, "", 0, "", 9001)
        ' a_klws 1 cards are 16 characters long (VIP plus 13), so a 16-character prefix leaves no
        ' room and is refused.
        Dim noRoom As String = NewStrain(soft, "", 1, "ABCDEFGHIJKLMNOP")
        Dim b As Site = Site.AdminSite()
        b.Get(Pages & "AddCard.aspx")
        ' An empty count, a non-numeric count, too many days, no room and a_zt 3 are each refused,
        ' and no kb row is made for the software.
        b.Post("DropDownListkz", good, "NumberBoxsl", "", "ButtonServe", "生成")
        Assert.Equal("请填写生成数量.", b.Alerts())
        b.Post("DropDownListkz", good, "NumberBoxsl", "two", "ButtonServe", "生成")
        Assert.Equal("生成数量输入错误,只能输入数字.", b.Alerts())
        b.Post("DropDownListkz", tooLong, "NumberBoxsl", "1", "ButtonServe", "生成")
        Assert.Equal("卡种时间不能大于9000天.", b.Alerts())
        b.Post("DropDownListkz", noRoom, "NumberBoxsl", "1", "ButtonServe", "生成")
        Assert.Equal("此卡种位数错误.", b.Alerts())
        ' a_zt 3 makes the otherwise good type unusable.
        Site.Sql("update [ajg] set a_zt=3 where a_klmc=@n", "@n", good)
        b.Post("DropDownListkz", good, "NumberBoxsl", "1", "ButtonServe", "生成")
        Assert.Equal("此卡种不可用.", b.Alerts())
        Assert.Equal(0, Count("select count(*) from [kb] where k_ssrj=@k", soft))

        Dim name As String = Nothing
        Dim a As Site = Site.AuthorSite(name)
        Dim own As String = NewStrain(Site.NewSoft(name))
        a.Get(Pages & "AddCard.aspx")
        Assert.Contains(own, a.Html)
        ' The author's AddCard list holds their own type and none of the admin's.
        Assert.DoesNotContain(tooLong, a.Html)
    End Sub

    '---------------- EditCardclass
    <Fact>
    Public Sub EditCardclassLoadsAndSavesACard()
        Dim soft As String = Site.NewSoft("admin"), km As String = NewCard(soft, "mk")
        Dim kid As String = Id("select k_id from [kb] where k_km=@k", km)
        Dim b As Site = Site.AdminSite()
        b.Get(Pages & "EditCardclass.aspx?id=" & kid)
        Dim f = Site.FormFields(b.Html)
        ' The form loads k_km, the software, k_sj 30, k_zkr mk and k_fk 1, as NewCard inserted
        ' them.
        Assert.Equal({km, soft, "30", "mk", "1"}, {f("tbxkm"), f("DropDownListrj"), f("NumberBoxsj"), f("TextBoxzkr"), f("RadioButtonListfk")})
        ' The save changes key, days, points, note and k_fk, while k_zkr keeps mk.
        b.Post("tbxkm", km & "N", "NumberBoxsj", "60", "TextBoxds", "9", "TextBoxbz", "memo", "RadioButtonListfk", "2", "ButtonServe", "保存")
        Assert.Equal("保存数据成功", b.Alerts())
        Dim r As DataRow = Site.Sql("select * from [kb] where k_id=" & kid).Rows(0)
        Assert.Equal(km & "N|memo|mk|60|9|2", Cols(r, "k_km", "k_bz", "k_zkr", "k_sj", "k_ds", "k_fk"))
        ' One adlog row for this software records the save.
        Assert.Equal(1, Count("select count(*) from [adlog] where d_ssrj=@k and d_mark='充值卡,编辑保存数据成功'", soft))
    End Sub

    <Fact>
    Public Sub EditCardclassSavesTheKeyOfAnotherSoftwaresCard()
        Dim soft As String = Site.NewSoft("admin"), km As String = NewCard(soft), other As String = NewCard(Site.NewSoft("admin"))
        Dim kid As String = Id("select k_id from [kb] where k_km=@k", km)
        Dim b As Site = Site.AdminSite()
        b.Get(Pages & "EditCardclass.aspx?id=" & kid)
        ' A key held by another software's card does not trigger the duplicate reply: the save
        ' succeeds and k_km now equals that key.
        b.Post("tbxkm", other, "ButtonServe", "保存")
        Assert.Equal("保存数据成功", b.Alerts())
        Assert.Equal(other, CStr(Site.Value("select k_km from [kb] where k_id=" & kid)))
    End Sub

    <Fact>
    Public Sub EditCardclassChecksIdNumbersKeyAndAnAuthorsRights()
        Dim soft As String = Site.NewSoft("admin"), km As String = NewCard(soft), taken As String = NewCard(soft)
        Dim kid As String = Id("select k_id from [kb] where k_km=@k", km)
        Dim b As Site = Site.AdminSite()
        ' A non-numeric id gets the read-error alert.
        b.Get(Pages & "EditCardclass.aspx?id=1x")
        Assert.Equal("读取数据错误", b.Alerts())
        b.Get(Pages & "EditCardclass.aspx?id=" & kid)
        ' As in AddStrain, fields carry over between posts, so each step repairs the previous bad
        ' box: days, points, unbind count, an empty key, then a key already used within the same
        ' software.
        b.Post("NumberBoxsj", "x", "ButtonServe", "保存")
        Assert.Equal("时间输入错误,只能输入数字.", b.Alerts())
        b.Post("NumberBoxsj", "30", "TextBoxds", "", "ButtonServe", "保存")
        Assert.Equal("点数输入错误,只能输入数字.", b.Alerts())
        b.Post("TextBoxds", "0", "TextBoxjbcs", "y", "ButtonServe", "保存")
        Assert.Equal("解绑次数输入错误,只能输入数字.", b.Alerts())
        b.Post("TextBoxjbcs", "0", "tbxkm", "", "ButtonServe", "保存")
        Assert.Equal("填写信息不完整.", b.Alerts())
        b.Post("tbxkm", taken, "ButtonServe", "保存")
        Assert.Equal("此充值卡密已经被使用", b.Alerts())

        Dim name As String = Nothing
        Dim a As Site = Site.AuthorSite(name)
        Dim own As String = Site.NewSoft(name)
        ' The author sees none of the card, a full save from that page fails, and k_km stays as it
        ' was.
        a.Get(Pages & "EditCardclass.aspx?id=" & kid)
        Assert.DoesNotContain(km, a.Html)
        a.Post("tbxkm", km & "A", "DropDownListrj", own, "NumberBoxsj", "1", "TextBoxds", "0", "TextBoxjbcs", "0", "TextBoxzksj", "2024-01-01", "ButtonServe", "保存")
        Assert.Equal("保存数据失败", a.Alerts())
        Assert.Equal(km, CStr(Site.Value("select k_km from [kb] where k_id=" & kid)))
    End Sub
End Class
