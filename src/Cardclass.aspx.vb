Imports System.Data
Imports System.Data.SqlClient
Imports torvelin.dbonet

''' <summary>
''' Back-office page for the rows of [kb]. It lists them in pages, filtered by search text and by
''' the software picked in DropDownListrj. It also runs batch actions on the checked rows of the
''' current page, and bulk actions by k_zkr account, by software code, or on the whole table. Fields
''' are rebuilt on every request, so the current page survives postbacks only as the text of
''' LabelNowAllPage.
''' </summary>
Public Class Cardclass
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared helper for permission checks, config, input cleanup through Nstr, logging and tips.
    ''' Each database routine below opens its own DbHelper instead.
    ''' </summary>
    Dim common As New DbHelper
    Private manager As String
    ''' <summary>
    ''' Read from common.SystemReturn when the page object is built, before Load runs. ShowPage
    ''' divides by it, and with a zero here the Integer "/" becomes a Double division giving
    ''' Infinity or NaN rather than an exception.
    ''' </summary>
    Private PageSize As Integer = common.SystemReturn("PageSize") '//分页控件每页要显示的记录数    
    ''' <summary>
    ''' Starts at 0 on every request. Each handler sets it, from GetNowPage or directly, before
    ''' calling ShowPage, which clamps 0 up to 1.
    ''' </summary>
    Private NowPage As Integer '//要显示的页数(Dropdownlist中保存显示的是第几页)
    Private AllRs As Integer '//总记录数(用做GetPage和ShowPageNum 传值)
    Private AllPage As Integer  '//总页数(用做GetPage和ShowPageNum 传值)
    ''' <summary>
    ''' manager is set on every request, postbacks included, because BindSft and the logging calls
    ''' in both action handlers use it. List binding happens only on the first request, so the
    ''' dropdown selection made by the user survives postbacks.
    ''' </summary>
    Protected Sub Cardclass_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        manager = common.CheckUserLimit(Page)
        If Not IsPostBack Then
            If Request("action") = "add" Then
                Page.RegisterStartupScript("", "<script>showDiloger('AddCard.aspx',500,345,'添加充值卡');</script>")
            End If

            ' Must run before ShowPage, because Getwstr reads DropDownListrj.SelectedValue and the
            ' empty "all" entry is selected here.
            BindSft()
            ShowPage(0)
        End If
    End Sub
    ''' <summary>
    ''' ispre = 1 jumps to the last page; any other value shows the NowPage the caller set. Example:
    ''' AllRs 45 with PageSize 20 gives 45 / 20 = 2.25 as a Double, and ToPageInt turns that into
    ''' the page count used for clamping.
    ''' </summary>
    Private Sub ShowPage(ByVal ispre As Integer)
        AllRs = GetAllrs() '总记录数 要在getpage之前使用
        LabelAllRs.Text = AllRs
        LabelPageSize.Text = PageSize
        AllPage = common.ToPageInt(AllRs / PageSize)
        If ispre = 1 Then
            NowPage = AllPage
        End If
        ' If AllPage comes back 0 for an empty result, NowPage is raised to 1 here and the ElseIf
        ' is skipped, so the label reads "1/0".
        If NowPage < 1 Then
            NowPage = 1
        ElseIf NowPage > AllPage Then
            NowPage = AllPage
        End If
        ' This "page/total" text is what GetNowPage splits on the next postback to recover the
        ' current page.
        LabelNowAllPage.Text = NowPage & "/" & AllPage '//显示当前页数
        Dim dt As DataTable = GetPage(NowPage, PageSize)
        rptList.DataSource = dt
        rptList.DataBind()
    End Sub
    '分页  函数
    Private Function GetAllrs() As Integer
        ' Counts with the same condition Getwstr gives GetPage, so the total and the page contents
        ' agree. Returns 0 after closing the transaction when the helper yields no reader.
        Dim wstr As String = ""
        Dim zongshu As Integer = 0
        Dim sqldatareader As SqlDataReader
        Dim Sqlhelper As New DbHelper
        Sqlhelper.Open_Connection()
        Sqlhelper.OpenTransaction()
        wstr = Getwstr()
        ' Getwstr returns a bare condition. The "where " prefix is added only here, while GetPage
        ' hands the bare condition to GetPageSql.
        If Not wstr = "" Then
            wstr = "where " & wstr
        End If
        sqldatareader = Sqlhelper.Select_Datareader("select count(k_id) as zongshu from [kb] " & wstr)
        If IsNothing(sqldatareader) Then
            Sqlhelper.close_transaction()
            Return 0
        End If
        If sqldatareader.Read() Then
            ' The count comes back as a string and is implicitly converted to Integer on
            ' assignment.
            zongshu = sqldatareader.Item("zongshu").ToString().Trim
        End If
        Sqlhelper.close_transaction()
        sqldatareader.Close()
        sqldatareader.Dispose()
        Return zongshu
    End Function
    ''' <summary>
    ''' Joins the text search over k_km, k_zkr and k_bz with the software filter on k_ssrj, and
    ''' returns an empty string when neither applies. Non-admins always get the SqlWhereString
    ''' clause, even when the "all" entry (empty value) is selected. Admins get an equality test
    ''' only when a software is chosen. Example for an admin with search "abc" and software X1:
    ''' k_ssrj='X1' and  (k_km like '%abc%' or k_zkr like '%abc%' or k_bz like '%abc%').
    ''' </summary>
    Function Getwstr() As String
        Dim wstr As String = ""
        If Not ttbSearch.Text = "" Then
            wstr = " (k_km like '%" & common.Nstr(ttbSearch.Text) & "%' or k_zkr like '%" & common.Nstr(ttbSearch.Text) & "%' or k_bz like '%" & common.Nstr(ttbSearch.Text) & "%')"
        End If
        If common.CheckISAdmin() <> 1 Then
            If wstr = "" Then
                wstr = common.SqlWhereString("k_ssrj", common.Nstr(DropDownListrj.SelectedValue))
            Else
                wstr = common.SqlWhereString("k_ssrj", common.Nstr(DropDownListrj.SelectedValue)) & " and " & wstr
            End If

        Else
            If Not DropDownListrj.SelectedValue = "" Then
                If wstr = "" Then
                    wstr = "k_ssrj='" & common.Nstr(DropDownListrj.SelectedValue) & "'"
                Else
                    wstr = "k_ssrj='" & common.Nstr(DropDownListrj.SelectedValue) & "' and " & wstr
                End If
            End If
        End If
        Return wstr
    End Function
    ''' <summary>
    ''' GetPageSql builds the page query from the table, the condition, key k_id, page size and page
    ''' number. The first result table is copied out after the transaction is closed.
    ''' </summary>
    Private Function GetPage(ByVal int_show_currentpage As Integer, ByVal int_each_pagesize As Integer) As DataTable

        Dim Sqlhelper As New DbHelper
        Dim sqlstring_temp As String = ""
        Dim ds As DataSet
        sqlstring_temp = Sqlhelper.GetPageSql("[kb]", Getwstr, "k_id", int_each_pagesize, int_show_currentpage)
        Sqlhelper.Open_Connection()
        Sqlhelper.OpenTransaction()
        ds = Sqlhelper.Select_Dataset(sqlstring_temp)
        Sqlhelper.close_transaction()
        Return ds.Tables(0).Copy()

    End Function
    ''' <summary>
    ''' Has no Handles clause, so it runs only when attached elsewhere. NowPage is still 0 on this
    ''' request, so a software change always shows page 1.
    ''' </summary>
    Protected Sub DropDownList1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ShowPage(0)
    End Sub
    ''' <summary>
    ''' Non-admins see only [rjb] rows whose r_sszz equals manager; admins see all rows. Both are
    ''' ordered by r_id descending.
    ''' </summary>
    Private Sub BindSft()
        Dim dsRj As DataSet
        Dim MySelect As New DbHelper
        MySelect.Open_Connection()
        MySelect.OpenTransaction()
        Dim Strselect As String = ""
        If common.CheckISAdmin <> 1 Then
            Strselect = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] where r_sszz='" & manager & "' order by r_id desc"
        Else
            Strselect = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] order by r_id desc"
        End If

        dsRj = MySelect.Select_Dataset(Strselect)
        Dim drw As DataRow = Nothing
        ' Appends an "all software" row with an empty r_sbm at the end of the list. The empty
        ' value is what Getwstr treats as no software filter for admins.
        drw = dsRj.Tables(0).NewRow()
        drw("f") = "全部软件"
        drw("r_sbm") = ""
        dsRj.Tables(0).Rows.Add(drw)
        dsRj.Tables(0).AcceptChanges()
        Me.DropDownListrj.DataTextField = "f"
        Me.DropDownListrj.DataValueField = "r_sbm"
        Me.DropDownListrj.DataSource = dsRj
        Me.DropDownListrj.DataBind()
        ' Selects the appended row, so the first listing is unfiltered by software for admins.
        Me.DropDownListrj.SelectedValue = ""
        MySelect.close_transaction()
        dsRj.Clear()
        dsRj.Dispose()
    End Sub
    Protected Sub rptList_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptList.ItemCommand
    End Sub
    ''' <summary>
    ''' A new search always restarts at page 1, because NowPage is 0 here.
    ''' </summary>
    Protected Sub ButtonttbSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonttbSearch.Click
        ShowPage(0)
    End Sub

    Protected Sub LinkButtonFirst_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonFirst.Click
        '第一页
        NowPage = 1
        ShowPage(0)
    End Sub
    ''' <summary>
    ''' On page 1 this gives 0, which ShowPage clamps back to 1. Likewise, LinkButtonDown past the
    ''' last page is clamped to AllPage.
    ''' </summary>
    Protected Sub LinkButtonUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonUp.Click
        '上一页
        NowPage = Me.GetNowPage - 1
        ShowPage(0)
    End Sub
    Protected Sub LinkButtonDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonDown.Click
        '下一页
        NowPage = Me.GetNowPage + 1
        ShowPage(0)
    End Sub
    Protected Sub LinkButtonTail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonTail.Click
        '末页
        ShowPage(1)     '// Page_load 里的 AllPage 对于 LinkButtonTail 来说已经存在
    End Sub
    ''' <summary>
    ''' TryParse writes straight into NowPage. On failure it leaves 0 there, which is then replaced
    ''' by the page shown in the label. An out-of-range number such as 99 with 5 pages shows page 5.
    ''' </summary>
    Protected Sub TextBoxGoTo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        '跳转到
        If Not Integer.TryParse(TextBoxGoTo.Text, NowPage) Then NowPage = GetNowPage() '//注意要转换int型
        ShowPage(0)
    End Sub
    ''' <summary>
    ''' For a label of "3/7", p(0) is "3", converted implicitly to the Integer 3.
    ''' </summary>
    Public Function GetNowPage() As Integer
        Dim p() As String = Split(LabelNowAllPage.Text, "/") '//分割字符串，取得当前页的页码
        Return p(0)
    End Function
    ''' <summary>
    ''' "1" returns plain text, "2" returns blue-font HTML, and every other value, including 3 and
    ''' Nothing, returns red-font HTML. The Object-to-String comparisons rely on late binding.
    ''' </summary>
    Protected Function Getk_fk(ByVal fk As Object) As String
        If fk = "1" Then
            Return "正常"
        ElseIf fk = "2" Then
            Return "<font color='#0000FF'>封停</font>"
        Else
            Return "<font color='#FF0000'>深封</font>"
        End If
    End Function
    ''' <summary>
    ''' Applies one action to the checked rows of the current page only. Option 1 deletes, 2 sets
    ''' k_fk=2, 3 sets k_fk=3 and 4 sets k_fk=1. All statements of one action run inside a single
    ''' helper transaction that is closed once after the loop.
    ''' </summary>
    Protected Sub Buttonzhix_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Buttonzhix.Click
        Dim czfs As String = common.Nstr(DropDownListxzcz.SelectedValue)
        Dim tishishu As Integer = 0
        Dim sqlstrshareadd As String = ""
        ' For non-admins each statement gets an extra " and " condition on k_ssrj, built by
        ' SqlWhereString with an empty value.
        If common.CheckISAdmin <> 1 Then
            sqlstrshareadd = " and " & common.SqlWhereString("k_ssrj", "")
        End If
        If czfs = "1" Then
            Dim mysel As New DbHelper
            mysel.Open_Connection()
            mysel.OpenTransaction()
            ' Each repeater item carries its key in hidId and its selection in chkId. A
            ' non-numeric hidId makes Convert.ToInt32 throw before the transaction is closed.
            For index = 0 To rptList.Items.Count - 1
                Dim k_id As Integer = Convert.ToInt32(CType(rptList.Items(index).FindControl("hidId"), HiddenField).Value)
                Dim sender_value As CheckBox = CType(rptList.Items(index).FindControl("chkId"), CheckBox)
                If sender_value.Checked = True Then
                    mysel.Update_Tran("delete From [kb] where k_id=" & k_id & sqlstrshareadd)
                    ' Counts checked rows, not rows actually affected, so the tip and the log
                    ' report the number ticked even when the extra non-admin condition matched
                    ' nothing.
                    tishishu = tishishu + 1
                End If
            Next
            mysel.close_transaction()
            If tishishu > 0 Then
                common.TbAddLogs(manager, "", "充值卡,成功删除选中充值卡:" & tishishu & "个")
                common.ResponseTips(Me.Page, "成功删除选中充值卡:" & tishishu & "个")
            Else
                common.ResponseTips(Me.Page, "至少选择一项.")
            End If
        ElseIf czfs = "2" Then
            Dim myup As New DbHelper
            myup.Open_Connection()
            myup.OpenTransaction()
            For index = 0 To rptList.Items.Count - 1
                Dim k_id As Integer = Convert.ToInt32(CType(rptList.Items(index).FindControl("hidId"), HiddenField).Value)
                Dim sender_value As CheckBox = CType(rptList.Items(index).FindControl("chkId"), CheckBox)
                If sender_value.Checked = True Then
                    myup.Update_Tran("update [kb] Set k_fk=2 where k_id=" & k_id & sqlstrshareadd)
                    tishishu = tishishu + 1
                End If
            Next
            myup.close_transaction()
            If tishishu > 0 Then
                common.TbAddLogs(manager, "", "充值卡,成功封停选中充值卡:" & tishishu & "个")
                common.ResponseTips(Me.Page, "成功封停选中充值卡:" & tishishu & "个")
            Else
                common.ResponseTips(Me.Page, "至少选择一项.")
            End If
        ElseIf czfs = "3" Then
            Dim myup As New DbHelper
            myup.Open_Connection()
            myup.OpenTransaction()
            For index = 0 To rptList.Items.Count - 1
                Dim k_id As Integer = Convert.ToInt32(CType(rptList.Items(index).FindControl("hidId"), HiddenField).Value)
                Dim sender_value As CheckBox = CType(rptList.Items(index).FindControl("chkId"), CheckBox)
                If sender_value.Checked = True Then
                    myup.Update_Tran("update [kb] Set k_fk=3 where k_id=" & k_id & sqlstrshareadd)
                    tishishu = tishishu + 1
                End If
            Next
            myup.close_transaction()
            If tishishu > 0 Then
                common.TbAddLogs(manager, "", "充值卡,成功深封选中充值卡:" & tishishu & "个")
                common.ResponseTips(Me.Page, "成功深封选中充值卡:" & tishishu & "个")
            Else
                common.ResponseTips(Me.Page, "至少选择一项.")
            End If
        ElseIf czfs = "4" Then
            Dim myup As New DbHelper
            myup.Open_Connection()
            myup.OpenTransaction()
            For index = 0 To rptList.Items.Count - 1
                Dim k_id As Integer = Convert.ToInt32(CType(rptList.Items(index).FindControl("hidId"), HiddenField).Value)
                Dim sender_value As CheckBox = CType(rptList.Items(index).FindControl("chkId"), CheckBox)
                If sender_value.Checked = True Then
                    ' Option 4 writes 1, the value Getk_fk shows as normal, and undoes options 2
                    ' and 3.
                    myup.Update_Tran("update [kb] Set k_fk=1 where k_id=" & k_id & sqlstrshareadd)
                    tishishu = tishishu + 1
                End If
            Next
            myup.close_transaction()
            If tishishu > 0 Then
                common.TbAddLogs(manager, "", "充值卡,成功解封选中充值卡:" & tishishu & "个")
                common.ResponseTips(Me.Page, "成功解封选中充值卡:" & tishishu & "个")
            Else
                common.ResponseTips(Me.Page, "至少选择一项.")
            End If
        Else
            common.ResponseTips(Me.Page, "请选择操作方式.")
        End If
        ' Runs after every branch. The repeater is not rebound in this handler.
        common.SetPageHref(Me.Page)
    End Sub

    ''' <summary>
    ''' Bulk actions on the whole table. Options 1-3 target one k_zkr account (typed in TextBoxqj)
    ''' within the software selected in DropDownListrj: 1 sets k_fk=3, 2 sets k_fk=1, 3 deletes.
    ''' Options 4-6 do the same for every row of the software code typed in TextBoxqj. Option 7
    ''' empties [kb] and is allowed only for admins.
    ''' </summary>
    Protected Sub Buttonzxqj_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Buttonzxqj.Click
        Dim qjczfs As String = common.Nstr(DropDownListqjcz.SelectedValue)
        Dim qjtext As String = common.Nstr(TextBoxqj.Text)
        Dim czrj As String = common.Nstr(DropDownListrj.SelectedValue)
        If qjczfs = "1" Then
            ' Every early exit calls SetPageHref itself, because Exit Sub skips the call at the
            ' end of the handler.
            If qjtext = "" Then
                common.ResponseTips(Me.Page, "请在输入框中输入代理帐号.")
                common.SetPageHref(Me.Page)
                Exit Sub
            End If
            If czrj = "" Then
                common.ResponseTips(Me.Page, "请在右边选择操作软件.")
                common.SetPageHref(Me.Page)
                Exit Sub
            Else
                ' Permission for options 1-3 is checked on the dropdown value, the same value used
                ' in the statement's k_ssrj test.
                If Not common.GetSoftWord(czrj) Then
                    common.ResponseTips(Me.Page, "无权限操作此软件.")
                    common.SetPageHref(Me.Page)
                    Exit Sub
                End If
            End If
            Dim up As New DbHelper
            up.Open_Connection()
            up.OpenTransaction()
            ' The account and software values come from Nstr-processed input and are placed
            ' between quotes in the statement.
            up.Update_Tran("update [kb] Set k_fk=3 where k_zkr='" & qjtext & "' and k_ssrj='" & czrj & "'")
            up.close_transaction()
            ' The log entry carries the software code as its second argument. Option 7 passes an
            ' empty string because it affects every software.
            common.TbAddLogs(manager, czrj, "充值卡,深度封停代理帐号为[" & qjtext & "],所属软件为[" & czrj & "]的所有充值卡")
            common.ResponseTips(Me.Page, "成功深度封停代理帐号为[" & qjtext & "],所属软件为[" & czrj & "]的所有充值卡.")
        ElseIf qjczfs = "2" Then
            If qjtext = "" Then
                common.ResponseTips(Me.Page, "请在输入框中输入代理帐号.")
                common.SetPageHref(Me.Page)
                Exit Sub
            End If
            If czrj = "" Then
                common.ResponseTips(Me.Page, "请在右边选择操作软件.")
                common.SetPageHref(Me.Page)
                Exit Sub
            Else
                If Not common.GetSoftWord(czrj) Then
                    common.ResponseTips(Me.Page, "无权限操作此软件.")
                    common.SetPageHref(Me.Page)
                    Exit Sub
                End If
            End If
            Dim up As New DbHelper
            up.Open_Connection()
            up.OpenTransaction()
            up.Update_Tran("update [kb] Set k_fk=1 where k_zkr='" & qjtext & "' and k_ssrj='" & czrj & "'")
            up.close_transaction()
            common.TbAddLogs(manager, czrj, "充值卡,解封代理帐号为[" & qjtext & "],所属软件为[" & czrj & "]的所有充值卡")
            common.ResponseTips(Me.Page, "成功解封代理帐号为[" & qjtext & "],所属软件为[" & czrj & "]的所有充值卡.")
        ElseIf qjczfs = "3" Then
            If qjtext = "" Then
                common.ResponseTips(Me.Page, "请在输入框中输入代理帐号.")
                common.SetPageHref(Me.Page)
                Exit Sub
            End If
            If czrj = "" Then
                common.ResponseTips(Me.Page, "请在右边选择操作软件.")
                common.SetPageHref(Me.Page)
                Exit Sub
            Else
                If Not common.GetSoftWord(czrj) Then
                    common.ResponseTips(Me.Page, "无权限操作此软件.")
                    common.SetPageHref(Me.Page)
                    Exit Sub
                End If
            End If
            Dim up As New DbHelper
            up.Open_Connection()
            up.OpenTransaction()
            up.Update_Tran("delete From [kb] where k_zkr='" & qjtext & "' and k_ssrj='" & czrj & "'")
            up.close_transaction()
            common.TbAddLogs(manager, czrj, "充值卡,删除代理帐号为[" & qjtext & "],所属软件为[" & czrj & "]的所有充值卡")
            common.ResponseTips(Me.Page, "成功删除代理帐号为[" & qjtext & "],所属软件为[" & czrj & "]的所有充值卡.")

        ElseIf qjczfs = "4" Then
            If qjtext = "" Then
                common.ResponseTips(Me.Page, "请在输入框中输入软件识别码.")
                common.SetPageHref(Me.Page)
                Exit Sub
            End If
            ' In options 4-6 the textbox holds the software code, so the permission check runs on
            ' it and the dropdown is ignored.
            If Not common.GetSoftWord(qjtext) Then
                common.ResponseTips(Me.Page, "无权限操作此软件.")
                common.SetPageHref(Me.Page)
                Exit Sub
            End If
            Dim up As New DbHelper
            up.Open_Connection()
            up.OpenTransaction()
            up.Update_Tran("update [kb] Set k_fk=3 where k_ssrj='" & qjtext & "'")
            up.close_transaction()
            common.TbAddLogs(manager, qjtext, "充值卡,深封软件识别码为[" & qjtext & "]的所有充值卡")
            common.ResponseTips(Me.Page, "成功深封软件识别码为[" & qjtext & "]的所有充值卡.")
        ElseIf qjczfs = "5" Then
            If qjtext = "" Then
                common.ResponseTips(Me.Page, "请在输入框中输入软件识别码.")
                common.SetPageHref(Me.Page)
                Exit Sub
            End If
            If Not common.GetSoftWord(qjtext) Then
                common.ResponseTips(Me.Page, "无权限操作此软件.")
                common.SetPageHref(Me.Page)
                Exit Sub
            End If
            Dim up As New DbHelper
            up.Open_Connection()
            up.OpenTransaction()
            up.Update_Tran("update [kb] Set k_fk=1 where k_ssrj='" & qjtext & "'")
            up.close_transaction()
            common.TbAddLogs(manager, qjtext, "充值卡,解封软件识别码为[" & qjtext & "]的所有充值卡")
            common.ResponseTips(Me.Page, "成功解封软件识别码为[" & qjtext & "]的所有充值卡.")
        ElseIf qjczfs = "6" Then

            If qjtext = "" Then
                common.ResponseTips(Me.Page, "请在输入框中输入软件识别码.")
                common.SetPageHref(Me.Page)
                Exit Sub
            End If
            If Not common.GetSoftWord(qjtext) Then
                common.ResponseTips(Me.Page, "无权限操作此软件.")
                common.SetPageHref(Me.Page)
                Exit Sub
            End If
            Dim up As New DbHelper
            up.Open_Connection()
            up.OpenTransaction()
            up.Update_Tran("delete From [kb] where k_ssrj='" & qjtext & "'")
            up.close_transaction()
            common.TbAddLogs(manager, qjtext, "充值卡,删除软件识别码为[" & qjtext & "]的所有充值卡")
            common.ResponseTips(Me.Page, "成功删除软件识别码为[" & qjtext & "]的所有充值卡.")
        ElseIf qjczfs = "7" Then
            ' Option 7 needs no text at all; the only gate is CheckISAdmin returning 1.
            If common.CheckISAdmin <> 1 Then
                common.ResponseTips(Me.Page, "无权限执行此操作.")
                common.SetPageHref(Me.Page)
                Exit Sub
            End If
            Dim up As New DbHelper
            up.Open_Connection()
            up.OpenTransaction()
            ' Removes every row of [kb], whatever search or software filter is on screen.
            up.Update_Tran("delete From [kb]")
            up.close_transaction()
            common.TbAddLogs(manager, "", "充值卡,清空所有软件的全部充值卡")
            common.ResponseTips(Me.Page, "成功清空所有软件的全部充值卡.")
        Else
            common.ResponseTips(Me.Page, "请选择操作方式.")
        End If
        ' Shared exit for every branch that did not leave early, including the unknown-option
        ' branch.
        common.SetPageHref(Me.Page)
    End Sub
End Class
