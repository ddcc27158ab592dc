Option Strict Off
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Partial Public Class StrainClass
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared helper for config, query text, messages and logs; each database query instead opens
    ''' its own separate DbHelper instance and closes it when done.
    ''' </summary>
    Dim lx As New dbonet.DbHelper '数据操作类
    Dim Smic As String '代理识别码
    ''' <summary>
    ''' Read when the page object is built on every request; it is both the divisor for the page
    ''' count in fenye and the row count passed to pBinded.
    ''' </summary>
    Dim Pages As Integer = lx.GetConfig("PageSize") '每页记录数，固定不可为空
    Dim PageInt As Integer '循环页数
    Dim RsInt As Integer '总记录数
    ''' <summary>
    ''' Page fields start fresh on each request, so a handler that moves pages first rebuilds
    ''' NowPageInt from LabelNowAllPage through nowpage(); otherwise it is 0 and fenye clamps it to
    ''' 1.
    ''' </summary>
    Dim NowPageInt As Integer '当前页数
    Dim AllPageInt As Integer '总页数
    ''' <summary>
    ''' 转入页面加载
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub StrainClass_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Loaded on every request, postbacks included, because zhuangshuju filters by it and every
        ' log entry written in Buttonzhix_Click carries it.
        Smic = lx.daililoginsmic(Me.Page)
        If Not Me.IsPostBack Then
            ' With action=add in the request, the add dialog opens as a startup script over the
            ' list.
            If Request("action") = "add" Then Me.Page.RegisterStartupScript("", "<script>showDiloger('AddStrain.aspx',385,400,'卡种分类添加');</script>")
            ' Must run before fenye, since pPromise reads DropDownListrj.SelectedValue, which is
            ' set to the "全部软件" row here; both calls happen only on the first load.
            zhuangshuju()
            fenye(0)
        End If
    End Sub
    ''' <summary>
    ''' 分页
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub fenye(ByVal showend As Integer)
        RsInt = fenyezong()
        LabelAllRs.Text = RsInt
        LabelPageSize.Text = Pages
        ' In VB, "/" is floating division, so 45 rows with Pages = 20 gives 2.25, which
        ' lx.PageCeiling turns into the page count.
        PageInt = lx.PageCeiling(RsInt / Pages)
        If showend = 1 Then NowPageInt = PageInt
        ' The lower bound is checked first: with PageInt = 3 a request for page 5 becomes 3 and
        ' page 0 becomes 1, while an empty result with PageInt = 0 still shows page 1.
        If NowPageInt < 1 Then
            NowPageInt = 1
        ElseIf NowPageInt > PageInt Then
            NowPageInt = PageInt
        End If
        ' nowpage() splits this "current/total" text on "/" to recover the page, so a change to
        ' this format also breaks every paging button.
        LabelNowAllPage.Text = NowPageInt & "/" & PageInt
        '绑定
        Dim datatablesjk As DataTable = pBinded(NowPageInt, Pages)
        rptList.DataSource = datatablesjk
        rptList.DataBind()
    End Sub
    ''' <summary>
    ''' 返回总记录数
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fenyezong() As Integer
        Dim sc As String = "" '查询语句
        Dim rs As Integer = 0 '取出总记录数
        Dim sdata As New dbonet.DbHelper '数据操作类
        sdata.sqlcon()
        sdata.sqllink()
        sc = pPromise()
        ' pPromise returns only the condition, so WHERE is added only when there is one; an empty
        ' string counts the whole table.
        If sc <> "" Then
            sc = "where " & sc
        End If
        Dim dread As SqlDataReader = sdata.sqlreader("select count(a_id) as zongshu from [ajg] " & sc)
        ' With no reader, the connection is closed and the count is 0, which leaves an empty list.
        If IsNothing(dread) = True Then sdata.sqlclose() : Return 0
        ' The string is put into an Integer through implicit conversion, which Option Strict Off
        ' allows.
        If dread.Read() = True Then rs = dread("zongshu").ToString.Trim()
        sdata.sqlclose()
        dread.Close()
        dread.Dispose()
        Return rs
    End Function
    ''' <summary>
    ''' 组合分页查询语句
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function pPromise() As String
        ' The one filter source for both fenyezong and pBinded, so the total and the bound page
        ' always use the same condition.
        Dim sc As String = ""
        '生成查询语句
        If ttbSearch.Text <> "" Then
            ' The search text is matched as a substring, ORed across four columns.
            sc = " (a_klssrj like '%" & lx.psc(ttbSearch.Text) & "%' or a_klmc like '%" & lx.psc(ttbSearch.Text) & "%' or a_klssdl like '%" & lx.psc(ttbSearch.Text) & "%' or a_klkt like '%" & lx.psc(ttbSearch.Text) & "%')"
        End If
        ' When lx.sqlguanliyuan is not 1, the lx.SqlWhereString condition on a_klssrj always
        ' leads, and the early return means the plain equality below applies only when it is 1.
        If lx.sqlguanliyuan <> 1 Then
            If sc = "" Then
                sc = lx.SqlWhereString("a_klssrj", lx.psc(DropDownListrj.SelectedValue))
            Else
                sc = lx.SqlWhereString("a_klssrj", lx.psc(DropDownListrj.SelectedValue)) & " and " & sc
            End If
            Return sc
        End If
        ' An empty value is the "全部软件" row added in zhuangshuju, meaning no software filter.
        If DropDownListrj.SelectedValue <> "" Then
            If sc = "" Then
                sc = "a_klssrj='" & lx.psc(DropDownListrj.SelectedValue) & "'"
            Else
                sc = "a_klssrj='" & lx.psc(DropDownListrj.SelectedValue) & "' and " & sc
            End If
        End If
        Return sc
    End Function
    ''' <summary>
    ''' pageline is the page number and linenumb is the page size, as fenye passes them; PagerQuery
    ''' gets the table, condition, key column a_id, size and page.
    ''' </summary>
    Private Function pBinded(ByVal pageline As Integer, ByVal linenumb As Integer) As DataTable
        Dim pda As New dbonet.DbHelper '数据处理类
        Dim strsql As String = "" '查询语句
        strsql = pda.PagerQuery("[ajg]", pPromise(), "a_id", linenumb, pageline)
        pda.sqlcon()
        pda.sqllink()
        Dim dset As DataSet = pda.sqldset(strsql)
        pda.sqlclose()
        Return dset.Tables(0).Copy()
    End Function

    ''' <summary>
    ''' Runs on a fresh request, so NowPageInt is 0 and the list returns to page 1 under the new
    ''' filter.
    ''' </summary>
    Protected Sub DropDownList1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        '更新数据显示
        fenye(0)
    End Sub
    ''' <summary>
    ''' Fills the software dropdown with "name-code" as text and the code as value; when
    ''' lx.sqlguanliyuan is not 1, only rows whose r_sszz equals Smic are listed.
    ''' </summary>
    Private Sub zhuangshuju()
        Dim sjk As New dbonet.DbHelper '数据处理类
        sjk.sqlcon()
        sjk.sqllink()
        Dim sczq As String = ""
        '读取软件
        If lx.sqlguanliyuan <> 1 Then
            sczq = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] where r_sszz='" & Smic & "' order by r_id desc"
        Else
            sczq = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] order by r_id desc"
        End If
        Dim mdset As DataSet = sjk.sqldset(sczq)
        Dim mdrow As DataRow = Nothing
        ' The "全部软件" row with an empty value is appended after the queried rows, then selected so
        ' the first load is unfiltered.
        mdrow = mdset.Tables(0).NewRow()
        mdrow("f") = "全部软件"
        mdrow("r_sbm") = ""
        mdset.Tables(0).Rows.Add(mdrow)
        mdset.Tables(0).AcceptChanges()
        DropDownListrj.DataTextField = "f"
        DropDownListrj.DataValueField = "r_sbm"
        DropDownListrj.DataSource = mdset
        DropDownListrj.DataBind()
        DropDownListrj.SelectedValue = ""
        sjk.sqlclose()
        ' Clearing is done after DataBind has copied the items into the dropdown.
        mdset.Clear()
        mdset.Dispose()
    End Sub

    Protected Sub rptList_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptList.ItemCommand

    End Sub

    '查询
    Protected Sub ButtonttbSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonttbSearch.Click
        ' As in DropDownList1_SelectedIndexChanged, NowPageInt is still 0 here, so a new search
        ' starts at page 1.
        fenye(0)
    End Sub
    '第一页
    Protected Sub LinkButtonFirst_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonFirst.Click
        NowPageInt = 1
        fenye(0)
    End Sub
    Protected Sub LinkButtonUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonUp.Click
        ' Page 0 before the first page and a page past the last are both pulled back into range by
        ' fenye.
        NowPageInt = nowpage() - 1
        fenye(0)
    End Sub
    Protected Sub LinkButtonDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonDown.Click
        NowPageInt = nowpage() + 1
        fenye(0)
    End Sub
    '最后页
    Protected Sub LinkButtonTail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonTail.Click
        fenye(1)
    End Sub
    Protected Sub TextBoxGoTo_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' On a non-number the page stays where it is; any number out of range is clamped by fenye.
        If Not Integer.TryParse(TextBoxGoTo.Text, NowPageInt) Then NowPageInt = nowpage()
        fenye(0)
    End Sub
    Public Function nowpage() As Integer
        Dim strr() As String = Split(LabelNowAllPage.Text, "/")
        ' For "2/5" this returns 2; CInt throws if the label text is not numeric.
        Return CInt(strr(0))
    End Function

    ''' <summary>
    ''' Status 0, 1 and 2 map to labels, and any other value shows as closed in red; the comparison
    ''' is late-bound under Option Strict Off.
    ''' </summary>
    Protected Function Geta_zt(ByVal value As Object) As String
        If value = "0" Then Return "全部可用"
        If value = "1" Then Return "<font color='#0000FF'>管理可用</font>"
        If value = "2" Then Return "<font color='#0000FF'>代理可用</font>"
        Return "<font color='#FF0000'>关闭使用</font>"
    End Function
    ''' <summary>
    ''' Values 0 to 3 map to key length and character-set labels.
    ''' </summary>
    Protected Function Geta_klws(ByVal value As Object) As String
        If (value = 0) Then Return "32位[字母+数字]"
        If (value = 1) Then Return "16位[字母+数字]"
        If (value = 2) Then Return "32位[-纯字母--]"
        If (value = 3) Then Return "32位[-纯数字--]"
        Return "未知错误"
    End Function
    '执行操作
    Protected Sub Buttonzhix_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Buttonzhix.Click
        Dim SelectType As String = lx.psc(DropDownListcz.SelectedValue)
        If SelectType = "1" Then '删除选中
            Dim sczizu As String = ""
            ' When lx.sqlguanliyuan is not 1, every delete also carries the lx.SqlWhereString
            ' condition, built here with an empty value.
            If lx.sqlguanliyuan <> 1 Then
                sczizu = " and " & lx.SqlWhereString("a_klssrj", "")
            End If
            Dim lin As Integer
            Dim id As Integer
            Dim chk As CheckBox
            Dim lxd As New dbonet.DbHelper
            Dim deleted As Integer = 0
            lxd.sqlcon()
            lxd.sqllink()
            ' Only rows bound on the current page are seen; each row's hidId gives the a_id and
            ' chkId tells whether it is checked.
            For lin = 0 To Me.rptList.Items.Count - 1
                id = Convert.ToInt32((CType(Me.rptList.Items(lin). _
                    FindControl("hidId"), HiddenField)).Value)
                chk = CType(Me.rptList.Items(lin).FindControl("chkId"), CheckBox)
                If chk.Checked = True Then
                    lxd.sqlnonquery("delete From [ajg] where a_id=" & id & sczizu)
                    deleted = deleted + 1
                End If
            Next
            lxd.sqlclose()
            ' deleted counts checked rows, not rows the statements actually removed.
            If deleted > 0 Then
                lx.CreateLog(Smic, "", "卡种列表,删除选中数据:" & deleted & "个")
                lx.ShowMessage(Me.Page, "成功删除选中数据:" & deleted & "个")
            Else
                lx.ShowMessage(Me.Page, "至少选择一项.")
            End If
        ElseIf SelectType = "2" Then  '删除此软件所有卡种
            ' The software code comes from the text box and must pass lx.readsqljurisdiction
            ' before all its rows are deleted.
            If lx.psc(TextBoxshuzhi.Text) = "" Then lx.ShowMessage(Me.Page, "请在输入框中输入软件识别码.") : lx.RegBack(Me.Page) : Exit Sub
            If lx.readsqljurisdiction(lx.psc(TextBoxshuzhi.Text)) = False Then lx.ShowMessage(Me.Page, "无权限操作此软件.") : lx.RegBack(Me.Page) : Exit Sub
            Dim sjk As New dbonet.DbHelper
            sjk.sqlcon()
            sjk.sqllink()
            sjk.sqlnonquery("delete From [ajg] where a_klssrj='" & lx.psc(TextBoxshuzhi.Text) & "'")
            sjk.sqlclose()
            lx.CreateLog(Smic, TextBoxshuzhi.Text, "卡种列表,删除所属软件为[" & lx.psc(TextBoxshuzhi.Text) & "]的所有卡种")
            lx.ShowMessage(Me.Page, "成功删除所属软件为[" & lx.psc(TextBoxshuzhi.Text) & "]的所有卡种.")
        ElseIf SelectType = "3" Then '删除指定代理下的所有卡种
            If lx.psc(TextBoxshuzhi.Text) = "" Then lx.ShowMessage(Me.Page, "请在输入框中输入代理账号.") : lx.RegBack(Me.Page) : Exit Sub
            ' Here the text box holds the agent account, while the permission check and the
            ' delete's software filter both use the dropdown value.
            If lx.readsqljurisdiction(lx.psc(DropDownListrj.SelectedValue)) = False Then lx.ShowMessage(Me.Page, "无权限操作此软件.") : lx.RegBack(Me.Page) : Exit Sub
            Dim lxd As New dbonet.DbHelper
            lxd.sqlcon()
            lxd.sqllink()
            lxd.sqlnonquery("delete From [ajg] where a_klssdl='" & lx.psc(TextBoxshuzhi.Text) & "' and a_klssrj='" & lx.psc(DropDownListrj.SelectedValue) & "'")
            lxd.sqlclose()
            lx.CreateLog(Smic, lx.psc(DropDownListrj.SelectedValue), "卡种列表,删除所属代理为[" & lx.psc(TextBoxshuzhi.Text) & "]的所有卡种")
            lx.ShowMessage(Me.Page, "成功删除所属代理为[" & lx.psc(TextBoxshuzhi.Text) & "],所属软件为[" & lx.psc(DropDownListrj.SelectedValue) & "]的所有卡种.")
        ElseIf SelectType = "4" Then
            ' Emptying the whole table is allowed only when lx.sqlguanliyuan is 1.
            If lx.sqlguanliyuan <> 1 Then lx.ShowMessage(Me.Page, "无权限执行此操作.") : lx.RegBack(Me.Page) : Exit Sub
            Dim sjk As New dbonet.DbHelper
            sjk.sqlcon()
            sjk.sqllink()
            sjk.sqlnonquery("delete From [ajg]")
            sjk.sqlclose()
            lx.CreateLog(Smic, "", "卡种列表,清空所有卡种")
            lx.ShowMessage(Me.Page, "成功清空所有卡种.")
        Else
            lx.ShowMessage(Me.Page, "请选择操作方式.")
        End If
        ' Every branch that reaches the end ends here; early exits call RegBack themselves, and
        ' the list is not rebound in this handler.
        lx.RegBack(Me.Page)
    End Sub

End Class
