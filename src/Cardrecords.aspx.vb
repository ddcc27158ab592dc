Imports System
Imports System.Data
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Class Cardrecords
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Page-level helper used for the login check, filter building, logging and messages.
    ''' TotalRecord, GetData and bindDL each declare a local of the same name for their own
    ''' connection, and that local hides this field inside those methods.
    ''' </summary>
    Dim gjb As New torvelin.dbonet.CommonClass
    Dim adminname As String
    ''' <summary>
    ''' Read when the page object is built, so every request, postback or not, has it before Load
    ''' runs.
    ''' </summary>
    Dim pageSize As Integer = gjb.PageSize("PageSize")  '每页分页

    ''' <summary>
    ''' These fields are not kept between requests. On every postback they start again at zero, so
    ''' the current page is recovered from LabelNowAllPage through nowPage().
    ''' </summary>
    Dim totalPage As Integer '要分页数
    Dim allRs As Integer '总记录数
    Dim nowAllPage As Integer  '当前页

    Protected Sub Cardrecords_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs on every request, before any click handler. bindDL, the software scope and the
        ' delete logging all rely on adminname being set here.
        adminname = gjb.CheckMMLogin(Me.Page)

        ' Only the first request fills the software list and the grid. On postbacks, each event
        ' handler calls ArticleBind itself, after setting nowAllPage.
        If Not IsPostBack Then
            bindDL()
            ArticleBind(0)
        End If
    End Sub

    ''' <summary>
    ''' isEnd = 1 jumps to the last page; otherwise the nowAllPage set by the caller is used. The
    ''' total is recounted on each call, so a changed filter changes the page count at once.
    ''' </summary>
    Private Sub ArticleBind(ByVal isEnd As Integer)
        allRs = TotalRecord()
        LabelAllRs.Text = allRs
        LabelPageSize.Text = pageSize

        ' With 45 records and a page size of 20, the quotient passed to GetCeiling is 2.25. With
        ' no records it is 0.
        totalPage = gjb.GetCeiling(allRs / pageSize)

        If isEnd = 1 Then
            nowAllPage = totalPage
        End If

        '控制显示状态 
        If nowAllPage < 1 Then
            nowAllPage = 1
        ElseIf nowAllPage > totalPage Then
            nowAllPage = totalPage
        End If

        ' This "current/total" text is what nowPage parses on later postbacks. Changing its format
        ' breaks Up, Down and the go-to box.
        LabelNowAllPage.Text = nowAllPage & "/" & totalPage

        Dim dt As DataTable = GetData(nowAllPage, pageSize)
        rptList.DataSource = dt
        rptList.DataBind()
    End Sub

    '获取总记录数
    Private Function TotalRecord() As Integer
        Dim strWhere As String = ""
        Dim zongshu As Integer = 0
        Dim gjb As New torvelin.dbonet.CommonClass
        gjb.SetConfigConn()
        gjb.InitConn()
        strWhere = SearchSqlWhere()
        If strWhere <> "" Then
            strWhere = "where " & strWhere
        End If
        Dim xnr As SqlClient.SqlDataReader = gjb.GetReader("select count(j_id) as zongshu from [jb] " & strWhere)
        If IsNothing(xnr) Then
            gjb.CloseConn()
            Return 0
        Else
            If xnr.Read Then
                ' The trimmed count text is converted implicitly to Integer.
                zongshu = xnr("zongshu").ToString.Trim
            End If
        End If
        gjb.CloseConn()
        xnr.Close()
        xnr.Dispose()
        Return zongshu

    End Function

    '当前页数据
    'getTopNowPageRs 方法获取当前页
    Private Function GetData(ByVal iPageNow As Integer, ByVal iPageSize As Integer) As DataTable

        Dim gjb As New torvelin.dbonet.CommonClass
        Dim strJF As String = ""

        strJF = gjb.getTopNowPageRs("[jb]", SearchSqlWhere(), "j_id", iPageSize, iPageNow)
        gjb.SetConfigConn()
        gjb.InitConn()
        Dim xnr As DataSet = gjb.GetDataSet(strJF)
        gjb.CloseConn()
        Return xnr.Tables(0).Copy

    End Function

    '获取检索SQL
    Public Function SearchSqlWhere() As String
        Dim strWhere As String = ""

        If ttbSearch.Text <> "" Then
            ' The same escaped text is matched with LIKE against four columns. A row matches if
            ' any one of them contains it.
            strWhere = " (j_czk like '%" & gjb.CheckStr(ttbSearch.Text) & "%' or j_zkr like '%" & gjb.CheckStr(ttbSearch.Text) & "%' or j_bz like '%" & gjb.CheckStr(ttbSearch.Text) & "%' or j_yhzh like '%" & gjb.CheckStr(ttbSearch.Text) & "%')"
        End If

        ' When RejurdeLogin is 1, software is filtered only if a specific code is selected.
        ' Otherwise SSRjWhere always adds a scope, even for the empty "all" value.
        If gjb.RejurdeLogin = 1 Then
            If DropDownListrj.SelectedValue <> "" Then
                If strWhere = "" Then
                    strWhere = "j_ssrj='" & gjb.CheckStr(DropDownListrj.SelectedValue) & "'"
                Else
                    strWhere = "j_ssrj='" & gjb.CheckStr(DropDownListrj.SelectedValue) & "' and " & strWhere
                End If
            End If
        Else
            If strWhere = "" Then
                strWhere = gjb.SSRjWhere("j_ssrj", gjb.CheckStr(DropDownListrj.SelectedValue))
            Else
                strWhere = gjb.SSRjWhere("j_ssrj", gjb.CheckStr(DropDownListrj.SelectedValue)) & " and " & strWhere
            End If

        End If

        ' "" keeps only today's rows, "1" yesterday's, "3" the current calendar month and "4" the
        ' previous month. Any other value adds no date condition. In each pair the second If sees
        ' the already-extended string, so only one of the two runs.
        If DropDownListsj.SelectedValue = "" Then
            If strWhere <> "" Then
                strWhere = strWhere & " and DATEDIFF(DD,j_czsj,getdate())=0"
            End If
            If strWhere = "" Then
                strWhere = "DATEDIFF(DD,j_czsj,getdate())=0"
            End If
        ElseIf DropDownListsj.SelectedValue = "1" Then
            If strWhere <> "" Then
                strWhere = strWhere & " and DATEDIFF(DD,j_czsj,getdate())=1"
            End If
            If strWhere = "" Then
                strWhere = "DATEDIFF(DD,j_czsj,getdate())=1"
            End If
        ElseIf DropDownListsj.SelectedValue = "3" Then
            If strWhere <> "" Then
                strWhere = strWhere & " and DATEDIFF(MM,j_czsj,getdate())=0"
            End If
            If strWhere = "" Then
                strWhere = "DATEDIFF(MM,j_czsj,getdate())=0"
            End If
        ElseIf DropDownListsj.SelectedValue = "4" Then
            If strWhere <> "" Then
                strWhere = strWhere & " and DATEDIFF(MM,j_czsj,getdate())=1"
            End If
            If strWhere = "" Then
                strWhere = "DATEDIFF(MM,j_czsj,getdate())=1"
            End If
        End If
        Return strWhere
    End Function

    Protected Sub DropDownList1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' nowAllPage is 0 on this postback, so ArticleBind clamps it and the list restarts at page
        ' 1.
        ArticleBind(0)
    End Sub

    '绑定软件下拉列表
    Private Sub bindDL()
        Dim gjb As New torvelin.dbonet.CommonClass
        gjb.SetConfigConn()
        gjb.InitConn()
        Dim dst As String = ""
        If Me.gjb.RejurdeLogin = 1 Then
            dst = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] order by r_id desc"
        Else
            dst = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] where r_sszz='" & Me.gjb.CheckStr(adminname) & "' order by r_id desc"
        End If
        Dim ds As DataSet = gjb.GetDataSet(dst)
        Dim dr As DataRow = Nothing
        dr = ds.Tables(0).NewRow
        ' The added "all" entry has an empty value, which SearchSqlWhere reads as no specific
        ' software. It is appended last but selected below.
        dr.Item("f") = "全部软件"
        dr.Item("r_sbm") = ""
        ds.Tables(0).Rows.Add(dr)
        ds.Tables(0).AcceptChanges()
        Me.DropDownListrj.DataTextField = "f"
        Me.DropDownListrj.DataValueField = "r_sbm"
        Me.DropDownListrj.DataSource = ds
        Me.DropDownListrj.DataBind()
        Me.DropDownListrj.SelectedValue = ""
        gjb.CloseConn()

        ' DataBind has already copied the items into the list, so clearing the dataset does not
        ' empty it.
        ds.Clear()
        ds.Dispose()
    End Sub


    Protected Sub rptList_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptList.ItemCommand
    End Sub


    Protected Sub ButtonttbSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonttbSearch.Click
        ArticleBind(0)
    End Sub

    '首页
    Protected Sub LinkButtonFirst_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonFirst.Click
        ' Up and Down start from the page shown in the label. Up from page 1 asks for 0, which
        ' ArticleBind raises back to 1.
        nowAllPage = 1
        ArticleBind(0)
    End Sub

    '上一页
    Protected Sub LinkButtonUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonUp.Click
        nowAllPage = nowPage() - 1
        ArticleBind(0)
    End Sub

    '下一页
    Protected Sub LinkButtonDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonDown.Click
        nowAllPage = nowPage() + 1
        ArticleBind(0)
    End Sub

    '尾页
    Protected Sub LinkButtonTail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonTail.Click
        ' Passing 1 makes ArticleBind set the page to the freshly counted total.
        ArticleBind(1)
    End Sub

    '转到页
    Protected Sub TextBoxGoTo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Non-numeric input keeps the current page. A number out of range is clamped, so "99" with
        ' 3 pages shows page 3.
        If Not Integer.TryParse(TextBoxGoTo.Text, nowAllPage) Then nowAllPage = nowPage()
        ArticleBind(0)
    End Sub

    '获取现在所在页
    Public Function nowPage() As Integer
        Dim strSplit As String() '获取当前页
        strSplit = Split(LabelNowAllPage.Text, "/")
        ' CInt throws if the label text before "/" is not a number.
        Return CInt(strSplit(0))
    End Function

    Protected Sub Buttonzhix_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Buttonzhix.Click
        ' "1" deletes the checked rows of the current page, "2" every row of a typed software
        ' code, "3" the rows of a typed agent account within the selected software, and "4" the
        ' whole table. Each completed delete is logged and reported.
        Dim init As String = gjb.CheckStr(DropDownListcz.SelectedValue)
        If init = "1" Then
            Dim ssrjstr As String = ""
            If gjb.RejurdeLogin <> 1 Then
                ' For logins other than 1, each row delete also carries the SSRjWhere scope, so a
                ' row outside it is left alone. iCount still counts every checked box.
                ssrjstr = " and " & gjb.SSRjWhere("j_ssrj", "")
            End If
            Dim delGjb As New torvelin.dbonet.CommonClass
            Dim iCount As Integer = 0
            delGjb.SetConfigConn()
            delGjb.InitConn()
            For i As Integer = 0 To rptList.Items.Count - 1
                ' Each repeater item needs a hidId holding a numeric id and a chkId checkbox;
                ' otherwise the conversion or the Checked test fails.
                Dim vId As Integer = Convert.ToInt32(CType(rptList.Items(i).FindControl("hidId"), HiddenField).Value)
                Dim chkId As CheckBox = rptList.Items(i).FindControl("chkId")
                If chkId.Checked Then
                    delGjb.Execute("delete From [jb] where j_id=" & vId & ssrjstr)
                    iCount += 1
                End If
            Next
            delGjb.CloseConn()
            If iCount > 0 Then
                gjb.AdminsLog(adminname, "", "充值记录,删除选中数据:" & iCount & "个")
                gjb.showmsg(Me.Page, "成功删除选中数据:" & iCount & "个")
            Else
                gjb.showmsg(Me.Page, "至少选择一项.")
            End If
        ElseIf init = "2" Then
            If gjb.CheckStr(TextBoxshuzhi.Text) = "" Then
                gjb.showmsg(Me.Page, "请在输入框中输入软件识别码.")
                gjb.goback(Me.Page)
                Exit Sub
            End If
            ' Permission is checked against the typed code before its records are removed.
            If gjb.RjQuanxian(gjb.CheckStr(TextBoxshuzhi.Text)) = False Then
                gjb.showmsg(Me.Page, "无权限操作此软件.")
                gjb.goback(Me.Page)
                Exit Sub
            End If
            Dim delGjb As New torvelin.dbonet.CommonClass
            delGjb.SetConfigConn()
            delGjb.InitConn()
            delGjb.Execute("delete From [jb] where j_ssrj='" & gjb.CheckStr(TextBoxshuzhi.Text) & "'")
            delGjb.CloseConn()
            gjb.AdminsLog(adminname, gjb.CheckStr(TextBoxshuzhi.Text), "充值记录,删除此识别码的所有充值记录")
            gjb.showmsg(Me.Page, "成功删除软件识别码为[" & gjb.CheckStr(TextBoxshuzhi.Text) & "]的所有充值记录.")
        ElseIf init = "3" Then
            If gjb.CheckStr(TextBoxshuzhi.Text) = "" Then
                gjb.showmsg(Me.Page, "请在输入框中输入代理账号.")
                gjb.goback(Me.Page)
                Exit Sub
            End If
            ' Both the permission check and the delete use the dropdown's software value, not the
            ' text box, which supplies only the agent account.
            If gjb.RjQuanxian(gjb.CheckStr(DropDownListrj.SelectedValue)) = False Then
                gjb.showmsg(Me.Page, "无权限操作此软件.")
                gjb.goback(Me.Page)
                Exit Sub
            End If
            Dim delGjb As New torvelin.dbonet.CommonClass
            delGjb.SetConfigConn()
            delGjb.InitConn()
            delGjb.Execute("delete From [jb] where j_zkr='" & gjb.CheckStr(TextBoxshuzhi.Text) & "' and j_ssrj='" & gjb.CheckStr(DropDownListrj.SelectedValue) & "'")
            delGjb.CloseConn()
            gjb.AdminsLog(adminname, gjb.CheckStr(DropDownListrj.SelectedValue), "充值记录,删除代理账号为[" & gjb.CheckStr(TextBoxshuzhi.Text) & "]")
            gjb.showmsg(Me.Page, "成功删除代理账号为[" & gjb.CheckStr(TextBoxshuzhi.Text) & "],所属软件为[" & gjb.CheckStr(DropDownListrj.SelectedValue) & "]的所有充值记录.")
        ElseIf init = "4" Then
            ' Clearing every record is allowed only when RejurdeLogin is 1.
            If gjb.RejurdeLogin <> 1 Then
                gjb.showmsg(Me.Page, "无权限执行此操作.")
                gjb.goback(Me.Page)
                Exit Sub
            End If
            Dim delGjb As New torvelin.dbonet.CommonClass
            delGjb.SetConfigConn()
            delGjb.InitConn()
            delGjb.Execute("delete From [jb]")
            delGjb.CloseConn()
            gjb.AdminsLog(adminname, "", "充值记录,清空所有软件的全部记录")
            gjb.showmsg(Me.Page, "成功清空所有软件的全部充值记录.")
        Else
            gjb.showmsg(Me.Page, "请选择操作方式.")
        End If
        ' Each path, including the early exits that call goback themselves before Exit Sub, ends
        ' in exactly one goback. The grid is not rebound here.
        gjb.goback(Me.Page)


    End Sub
End Class
