Imports System.Text.RegularExpressions

''' <summary>The admin console's software pages: SoftClass (list), AddSoft, EditSoft, SignSoft.</summary>
Public Class SoftTests
    ''' <summary>A software row put straight into rjb; answers its r_id.</summary>
    Private Shared Function NewSoft(ByVal code As String, ByVal author As String, Optional ByVal name As String = "") As Integer
        ' Writes the software straight into rjb with the given code and owner, and names it "soft
        ' <code>" when no name is given.
        Site.Sql("insert into [rjb](r_mc,r_sbm,r_sszz) values (@m,@c,@a)", "@m", If(name = "", "soft " & code, name), "@c", code, "@a", author)
        ' Finds the id by code, which is unique because callers pass fresh codes.
        Return CInt(Site.Value("select r_id from [rjb] where r_sbm=@c", "@c", code))
    End Function

    ''' <summary>
    ''' Uses the form as a browser would post it. If the field is missing, the dictionary lookup
    ''' throws.
    ''' </summary>
    Private Shared Function Field(ByVal html As String, ByVal name As String) As String
        Return Site.FormFields(html)(name)
    End Function

    ''' <summary>
    ''' Counts rows with this code, so the tests can check whether an add or delete took effect.
    ''' </summary>
    Private Shared Function Count(ByVal code As String) As Integer
        Return CInt(Site.Value("select count(*) from [rjb] where r_sbm=@c", "@c", code))
    End Function

    <Fact>
    Public Sub AddSoftAddsASoftwareWithItsModes()
        Dim b As Site = Site.AdminSite()
        Dim author As String = Site.NewAccount(2, "pw")
        ' NewCode(10) gives 10 characters, "c" plus nine hex digits, which is the longest code the
        ' page accepts.
        Dim code As String = Site.NewCode(10)
        b.Get("/admin/AddSoft.aspx")
        ' Posts every mode choice as option values; the radio lists take "1".
        b.Post("TextBoxr_mc", "记账宝", "TextBoxr_sbm", code, "TextBoxr_bb", "1.2", "TextBoxr_gg", "公告",
               "DropDownListr_zt", "1", "DropDownListr_zcms", "2", "DropDownListr_bdms", "2", "DropDownListr_jbms", "3",
               "DropDownListr_xyzt", "1", "RadioButtonListr_szby", "1", "RadioButtonListr_gxfs", "1", "RadioButtonListduo", "1",
               "TextBoxr_sy", "x", "TextBoxr_sysj", "30", "TextBoxr_sszz", author, "ButtonServe", "保存")
        Assert.Equal("添加成功.", b.Alerts())
        Dim r As DataRow = Site.Sql("select * from [rjb] where r_sbm=@c", "@c", code).Rows(0)
        Assert.Equal("记账宝", r("r_mc"))
        Assert.Equal("1.2", r("r_bb"))
        Assert.Equal(1, CInt(r("r_zt")))
        Assert.Equal(2, CInt(r("r_zcms")))
        Assert.Equal(2, CInt(r("r_bdms")))
        Assert.Equal(3, CInt(r("r_jbms")))
        Assert.Equal(1, CInt(r("r_xyzt")))
        ' The radio lists set to "1" are stored as true.
        Assert.True(CBool(r("r_szby")))
        Assert.True(CBool(r("r_gxfs")))
        ' RadioButtonListduo is saved in the r_more column.
        Assert.Equal(1, CInt(r("r_more")))
        ' The trial box value "x", which is not a number, is stored as 0.
        Assert.Equal(0, CInt(r("r_sy")))
        Assert.Equal(30, CInt(r("r_sysj")))
        ' The posted owner account is kept, because the poster is the admin.
        Assert.Equal(author, r("r_sszz"))
        ' The add writes one admin-log row under the new code.
        Assert.Equal(1, CInt(Site.Value("select count(*) from [adlog] where d_user='admin' and d_ssrj=@c and d_mark=@m", "@c", code, "@m", "成功添加软件识别码:" & code)))
    End Sub

    <Fact>
    Public Sub AddSoftChecksTheNameAndTheCode()
        Dim b As Site = Site.AdminSite()
        ' A code that already exists, for the duplicate check below.
        Dim taken As String = Site.NewCode(10)
        NewSoft(taken, "admin")
        Dim code As String = Site.NewCode(10)
        b.Get("/admin/AddSoft.aspx")
        ' Keeps the blank form so each refused post below starts from it and not from the alert
        ' answer.
        Dim form As String = b.Html
        b.Post("TextBoxr_mc", "", "TextBoxr_sbm", code, "ButtonServe", "保存")
        Assert.Equal("软件名称不能为空.", b.Alerts())
        b.Html = form
        b.Post("TextBoxr_mc", "n", "TextBoxr_sbm", "", "ButtonServe", "保存")
        Assert.Equal("软件识别码不能为空.", b.Alerts())
        b.Html = form
        ' A 10-character code plus "1" is 11 characters, one over the limit.
        b.Post("TextBoxr_mc", "n", "TextBoxr_sbm", code & "1", "ButtonServe", "保存")
        Assert.Equal("软件识别码长度不能超过10位.", b.Alerts())
        b.Html = form
        ' Counts database sessions before the duplicate lookup, so the test can see whether the
        ' page closes its connection.
        Dim open As Integer = Site.Sessions()
        b.Post("TextBoxr_mc", "n", "TextBoxr_sbm", taken, "ButtonServe", "保存")
        Assert.Equal("此软件识别码已经存在.", b.Alerts())
        Assert.True(Site.Sessions() <= open, "the page left its connection open")
        ' None of the refused posts added a row.
        Assert.Equal(0, Count(code))
        Assert.Equal(0, Count(code & "1"))
        Assert.Equal(1, Count(taken))
    End Sub

    <Fact>
    Public Sub EditSoftShowsAndSavesASoftware()
        Dim b As Site = Site.AdminSite()
        Dim code As String = Site.NewCode(10)
        ' Uses a name the edit below replaces.
        Dim id As Integer = NewSoft(code, "admin", "旧名称")
        Dim other As String = Site.NewCode(10)
        ' Gives another software whose code the second save tries to take.
        NewSoft(other, "admin")
        b.Get("/admin/EditSoft.aspx?id=" & id)
        Assert.Equal("旧名称", Field(b.Html, "TextBoxr_mc"))
        Assert.Equal(code, Field(b.Html, "TextBoxr_sbm"))
        Dim form As String = b.Html
        ' Posts only the changed fields, and the rest keep the values loaded from the row.
        b.Post("TextBoxr_mc", "新名称", "DropDownListr_zt", "2", "DropDownListr_jbms", "4", "RadioButtonListr_gxfs", "1", "TextBoxr_zssj", "60", "ButtonServe", "保存")
        Assert.Equal("保存成功.", b.Alerts())
        Dim r As DataRow = Site.Sql("select * from [rjb] where r_id=@i", "@i", id).Rows(0)
        Assert.Equal("新名称", r("r_mc"))
        Assert.Equal(code, r("r_sbm"))
        Assert.Equal(2, CInt(r("r_zt")))
        Assert.Equal(4, CInt(r("r_jbms")))
        Assert.True(CBool(r("r_gxfs")))
        Assert.Equal(60, CInt(r("r_zssj")))
        ' Restores the loaded form so the second save starts from the original values.
        b.Html = form
        b.Post("TextBoxr_sbm", other, "ButtonServe", "保存")
        Assert.Equal("此软件识别码已经存在.", b.Alerts())
        ' The refused save leaves the code as it was.
        Assert.Equal(code, Site.Value("select r_sbm from [rjb] where r_id=@i", "@i", id))
    End Sub

    <Fact>
    Public Sub SoftClassSearchesAndPages()
        ' All 17 softwares share this fresh tag, so the search finds exactly them.
        Dim tag As String = Site.NewCode(8)
        For i As Integer = 1 To 17
            NewSoft(Site.NewCode(10), "admin", tag & " " & i)
        Next
        Dim b As Site = Site.AdminSite()
        b.Get("/admin/SoftClass.aspx")
        b.Post("ttbSearch", tag, "ButtonttbSearch", "搜索")
        Assert.Equal("17", b.Label("LabelAllRs"))
        Assert.Equal("1/2", b.Label("LabelNowAllPage"))
        ' Of 17 rows, 15 are on page 1 and 2 are on page 2.
        Assert.Equal(15, Regex.Matches(b.Html, tag & " \d+").Count)
        ' The "<" after the number stops "tag 17" from also matching "tag 1" and others.
        Assert.Contains(tag & " 17<", b.Html)
        b.PostBackTo("LinkButtonDown")
        Assert.Equal("2/2", b.Label("LabelNowAllPage"))
        Assert.Equal(2, Regex.Matches(b.Html, tag & " \d+").Count)
        ' Row 1, the first inserted, is on the last page.
        Assert.Contains(tag & " 1<", b.Html)
        b.PostBackTo("LinkButtonFirst")
        Assert.Equal("1/2", b.Label("LabelNowAllPage"))
        b.PostBackTo("LinkButtonTail")
        Assert.Equal("2/2", b.Label("LabelNowAllPage"))
        b.PostBackTo("LinkButtonUp")
        Assert.Equal("1/2", b.Label("LabelNowAllPage"))
        b.PostBackTo("TextBoxGoTo", "TextBoxGoTo", "2")
        Assert.Equal("2/2", b.Label("LabelNowAllPage"))
        ' A go-to value that is not a number leaves the page at 2/2.
        b.PostBackTo("TextBoxGoTo", "TextBoxGoTo", "x")
        Assert.Equal("2/2", b.Label("LabelNowAllPage"))
        Assert.Contains("EditSoft.aspx?id=", b.Html)
        Assert.Contains("SignSoft.aspx?id=", b.Html)
    End Sub

    <Fact>
    Public Sub SoftClassDeletesTheCheckedRows()
        Dim tag As String = Site.NewCode(8)
        Dim c1 As String = Site.NewCode(10), c2 As String = Site.NewCode(10)
        Dim id1 As Integer = NewSoft(c1, "admin", tag & " a")
        NewSoft(c2, "admin", tag & " b")
        Dim b As Site = Site.AdminSite()
        b.Get("/admin/SoftClass.aspx")
        b.Post("ttbSearch", tag, "ButtonttbSearch", "搜索")
        ' Keeps the searched list so the second post can check a box on it.
        Dim listed As String = b.Html
        ' Operation 1 with no box checked is refused.
        b.Post("DropDownListcz", "1", "Buttonzhix", "执行")
        Assert.Equal("至少选择一项.", b.Alerts())
        b.Html = listed
        ' Checks only the first software's row box.
        b.Post(b.RowBox(id1), "on", "DropDownListcz", "1", "Buttonzhix", "执行")
        Assert.Equal("成功删除选中数据:1个", b.Alerts())
        Assert.Equal(0, Count(c1))
        Assert.Equal(1, Count(c2))
    End Sub

    <Fact>
    Public Sub SoftClassDeletesAllSoftwareOfOneAuthor()
        Dim author As String = Site.NewAccount(2, "pw")
        Dim c1 As String = Site.NewCode(10), c2 As String = Site.NewCode(10), keep As String = Site.NewCode(10)
        NewSoft(c1, author)
        NewSoft(c2, author)
        NewSoft(keep, "admin")
        Dim b As Site = Site.AdminSite()
        b.Get("/admin/SoftClass.aspx")
        Dim form As String = b.Html
        ' Operation 2 needs an author account in the box.
        b.Post("DropDownListcz", "2", "TextBoxshuzhi", "", "Buttonzhix", "执行")
        Assert.Equal("请在输入框中输入作者账号.", b.Alerts())
        b.Html = form
        b.Post("DropDownListcz", "2", "TextBoxshuzhi", author, "Buttonzhix", "执行")
        Assert.Equal("成功删除作者" & author & "的所有软件.", b.Alerts())
        ' Every software owned by that author is gone, while the admin's one stays.
        Assert.Equal(0, CInt(Site.Value("select count(*) from [rjb] where r_sszz=@a", "@a", author)))
        Assert.Equal(1, Count(keep))
    End Sub

    ''' <summary>Op 3 empties rjb for everyone; the other groups' tests make their own software rows per test.</summary>
    <Fact>
    Public Sub SoftClassDeletesAllSoftware()
        Dim c1 As String = Site.NewCode(10), c2 As String = Site.NewCode(10)
        NewSoft(c1, "admin")
        NewSoft(c2, Site.NewAccount(2, "pw"))
        Dim b As Site = Site.AdminSite()
        b.Get("/admin/SoftClass.aspx")
        b.Post("DropDownListcz", "3", "Buttonzhix", "执行")
        Assert.Equal("成功清空所有软件.", b.Alerts())
        Assert.Equal(0, Count(c1))
        Assert.Equal(0, Count(c2))
    End Sub

    <Fact>
    Public Sub AnAuthorSeesAndChangesOnlyTheirOwnSoftware()
        Dim other As String = Site.NewAccount(2, "pw")
        Dim otherCode As String = Site.NewCode(10)
        Dim otherId As Integer = NewSoft(otherCode, other, "别人的软件")
        ' AuthorSite fills this with the fresh author's account name.
        Dim me1 As String = ""
        Dim b As Site = Site.AuthorSite(me1)
        Dim mine As String = Site.NewCode(10)
        Dim mineId As Integer = NewSoft(mine, me1)

        ' the list: own rows only, whatever the search
        b.Get("/admin/SoftClass.aspx")
        ' The list counts only the author's single software.
        Assert.Equal("1", b.Label("LabelAllRs"))
        Assert.Contains(mine, b.Html)
        ' A search for another author's code finds nothing.
        b.Post("ttbSearch", otherCode, "ButtonttbSearch", "搜索")
        Assert.Equal("0", b.Label("LabelAllRs"))
        ' ops 2 and 3 are the admin's
        b.Get("/admin/SoftClass.aspx")
        Dim form As String = b.Html
        ' The author may not delete by author or clear all, even naming another account.
        b.Post("DropDownListcz", "2", "TextBoxshuzhi", other, "Buttonzhix", "执行")
        Assert.Equal("无权限执行此操作.", b.Alerts())
        b.Html = form
        b.Post("DropDownListcz", "3", "Buttonzhix", "执行")
        Assert.Equal("无权限执行此操作.", b.Alerts())
        Assert.Equal(1, Count(otherCode))
        Assert.Equal(1, Count(mine))

        ' adding: the owner is always the author
        b.Get("/admin/AddSoft.aspx")
        ' For an author, the owner box shows this placeholder text instead of an account.
        Assert.Equal("无需填写此项.", Field(b.Html, "TextBoxr_sszz"))
        Dim added As String = Site.NewCode(10)
        ' The posted owner is ignored, and the new software is saved under the author.
        b.Post("TextBoxr_mc", "n", "TextBoxr_sbm", added, "TextBoxr_sszz", other, "ButtonServe", "保存")
        Assert.Equal("添加成功.", b.Alerts())
        Assert.Equal(me1, Site.Value("select r_sszz from [rjb] where r_sbm=@c", "@c", added))

        ' editing: another's software is not read nor saved; own software stays own
        b.Get("/admin/EditSoft.aspx?id=" & otherId)
        ' Another author's software loads with an empty code box.
        Assert.Equal("", Field(b.Html, "TextBoxr_sbm"))
        b.Post("TextBoxr_mc", "改掉", "TextBoxr_sbm", otherCode, "ButtonServe", "保存")
        Assert.Equal("保存失败.", b.Alerts())
        Assert.Equal("别人的软件", Site.Value("select r_mc from [rjb] where r_id=@i", "@i", otherId))
        b.Get("/admin/EditSoft.aspx?id=" & mineId)
        ' An attempt to hand the software to another account is ignored, and the save still
        ' succeeds.
        b.Post("TextBoxr_sszz", other, "ButtonServe", "保存")
        Assert.Equal("保存成功.", b.Alerts())
        Assert.Equal(me1, Site.Value("select r_sszz from [rjb] where r_id=@i", "@i", mineId))

        ' signing: only own software
        b.Get("/admin/SignSoft.aspx?id=" & otherId)
        ' The sign box shows a refusal for software the author does not own.
        Assert.Equal("无权操作此软件.", Field(b.Html, "TextBoxSign").Trim())
    End Sub

    <Fact>
    Public Sub SignSoftShowsTheSignServiceAnswer()
        ' A software owned by the admin, so signing is allowed.
        Dim id As Integer = NewSoft(Site.NewCode(10), "admin")
        Dim b As Site = Site.AdminSite()
        ' The sign box holds the service's answer, which may carry surrounding whitespace.
        b.Get("/admin/SignSoft.aspx?id=" & id)
        ' the maker's sign service (stubs/Services) refuses every request
        Assert.StartsWith("Error,", Field(b.Html, "TextBoxSign").Trim())
    End Sub
End Class
