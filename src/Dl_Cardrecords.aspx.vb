Public Partial Class Dl_Cardrecords
    Inherits System.Web.UI.Page

    Private gf As New torvelin.dbonet.GFunction
    Private Zh As String
    ''' <summary>
    ''' Page size is read once per page instance from the PageSize app setting, and every count and
    ''' page query uses it.
    ''' </summary>
    Private Page_Size As Integer = CInt(gf.GetAppSetting("PageSize")) '-------------------每页的数量
    Private AllRsj As Integer '-------------------共有几条记录
    ''' <summary>
    ''' NowPage is not kept between requests. It starts at 0 on each postback, and a handler sets it
    ''' (often from the label text via GetNowPage) before GetList clamps it.
    ''' </summary>
    Private NowPage As Integer '-------------------当前第几页
    Private AllPages As Integer '-------------------共有几页
    Protected Sub Dl_Cardrecords_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Zh holds the value returned by Login_Compartence, and SetSearchWhere later limits every
        ' query to rows whose j_zkr equals it.
        Zh = gf.Login_Compartence(Page) '------------------用户
        ' On first load the software list is filled before the first GetList, so SetSearchWhere
        ' sees the empty "all software" selection.
        If Not IsPostBack Then
            Call AddJQCB()
            Call GetList(0) '-----------默认记录集从第一页开始显示
        End If
    End Sub
    Private Sub GetList(ByVal int_option As Integer)

        '-----------------当前用户的满足条件的记录数量----------------------
        AllRsj = CountAll()

        '-----------------------显示当前信息--------------------
        LabelAllRs.Text = AllRsj '-----------------满足条件的记录数量
        LabelPageSize.Text = Page_Size '--------------------每页的记录数量

        '--------------------共有几页-------------------
        AllPages = gf.ZheZheng(AllRsj / Page_Size)


        '------------------显示第几页---------------------
        If int_option = 1 Then
            '--------------int_option等于1时,直接定位到尾页
            NowPage = AllPages
        End If
        ' The order of the clamp matters. With no records AllPages is 0, a requested page 0
        ' becomes 1 and the ElseIf is skipped, so the label reads "1/0".
        If NowPage < 1 Then
            '-----------------输入的页数小于1
            NowPage = 1
        ElseIf NowPage > AllPages Then
            '-----------------输入的页数大于总页数
            NowPage = AllPages
        End If
        ' This label is the only record of the current page across postbacks, and GetNowPage
        ' parses it back.
        LabelNowAllPage.Text = NowPage & "/" & AllPages '--------显示第几页/共几页

        Dim dt As DataTable = GetPageTable(NowPage, Page_Size)
        rptList.DataSource = dt
        rptList.DataBind()
    End Sub
    ''' <summary>
    ''' Counts rows with the same filter that GetPageTable pages through, so the total and the
    ''' listed pages agree.
    ''' </summary>
    Private Function CountAll() As Integer
        Dim sWhere As String = "" '------------------查询数据库的WHERE语句
        Dim int_count As Integer = 0

        Dim gFun As New torvelin.dbonet.GFunction
        gFun.DbConn()
        gFun.OpenDB()

        '---------------------查询数据库的WHERE语句--------------------
        sWhere = SetSearchWhere()
        ' SetSearchWhere always returns at least the j_zkr condition, so the where prefix is
        ' always added.
        If sWhere <> "" Then
            sWhere = "where " & sWhere
        End If

        '--------------------查询符合条件的记录数--------------------
        Dim dbo_sqlCount As SqlClient.SqlDataReader = gFun.ExeReader("select count(j_id) as zongshu from [jb] " & sWhere)
        ' A missing reader yields a count of 0, and the null-conditional calls then do nothing.
        If IsNothing(dbo_sqlCount) = True Then
            gFun.CloseDB()
            dbo_sqlCount?.Close()
            dbo_sqlCount?.Dispose()
            Return 0
        Else
            If dbo_sqlCount.Read Then
                ' The count comes back as text and is converted implicitly when stored in the
                ' Integer.
                int_count = dbo_sqlCount("zongshu").ToString.Trim
            End If
        End If
        gFun.CloseDB()
        dbo_sqlCount.Close()
        dbo_sqlCount.Dispose()
        Return int_count
    End Function
    Private Function GetPageTable(ByVal int_nowPage As Integer, ByVal int_pageSize As Integer) As DataTable
        Dim gfun As New torvelin.dbonet.GFunction
        Dim ssql As String = ""

        ' The paging SQL is built from the table, the filter without its where keyword, the j_id
        ' key, the page size and the page number.
        ssql = gfun.GetTablePage("[jb]", SetSearchWhere, "j_id", int_pageSize, int_nowPage)

        gfun.DbConn()
        gfun.OpenDB()
        Dim ds As DataSet = gfun.ExeDataSet(ssql)
        gfun.CloseDB()

        Return ds.Tables(0).Copy()

    End Function

    ''' <summary>
    ''' Builds the filter in this order: j_zkr, software, keyword, date. For example, user u,
    ''' software A1, keyword x and the default date give "j_zkr='u' and j_ssrj='A1' and  (j_czk like
    ''' '%x%' ...) and DATEDIFF(DD,j_czsj,getdate())=0".
    ''' </summary>
    Public Function SetSearchWhere() As String
        Dim sWhere As String = ""

        If ttbSearch.Text <> "" Then
            ' The keyword matches as a substring in any of three columns, and the parentheses keep
            ' the ORs apart from the ANDs added later.
            sWhere = " (j_czk like '%" & gf.Pikstr(ttbSearch.Text) & "%' or j_bz like '%" & gf.Pikstr(ttbSearch.Text) & "%' or j_yhzh like '%" & gf.Pikstr(ttbSearch.Text) & "%')"
        End If

        '------------------按使用软件-----------------
        If DropDownListrj.SelectedValue <> "" Then
            If sWhere = "" Then
                sWhere = "j_ssrj='" & gf.Pikstr(DropDownListrj.SelectedValue) & "'"
            Else
                sWhere = "j_ssrj='" & gf.Pikstr(DropDownListrj.SelectedValue) & "' and " & sWhere
            End If
        End If
        '-----------------按时间条件-----------------------
        If DropDownListsj.SelectedValue = "" Then
            If sWhere <> "" Then
                sWhere = sWhere & " and DATEDIFF(DD,j_czsj,getdate())=0"
            End If
            If sWhere = "" Then
                sWhere = "DATEDIFF(DD,j_czsj,getdate())=0"
            End If
        ElseIf DropDownListsj.SelectedValue = "1" Then
            If sWhere <> "" Then
                sWhere = sWhere & " and DATEDIFF(DD,j_czsj,getdate())=1"
            End If
            If sWhere = "" Then
                sWhere = "DATEDIFF(DD,j_czsj,getdate())=1"
            End If
        ElseIf DropDownListsj.SelectedValue = "3" Then
            If sWhere <> "" Then
                sWhere = sWhere & " and DATEDIFF(MM,j_czsj,getdate())=0"
            End If
            If sWhere = "" Then
                sWhere = "DATEDIFF(MM,j_czsj,getdate())=0"
            End If
        ElseIf DropDownListsj.SelectedValue = "4" Then
            If sWhere <> "" Then
                sWhere = sWhere & " and DATEDIFF(MM,j_czsj,getdate())=1"
            End If
            If sWhere = "" Then
                sWhere = "DATEDIFF(MM,j_czsj,getdate())=1"
            End If
        End If
        '---------------------判断操作员-------------------
        '-------------------------操作员-------------------------
        If sWhere = "" Then
            ' Single quotes in the account are doubled so the string literal stays closed.
            sWhere = "j_zkr='" & Replace(Zh, "'", "''") & "'"
        Else
            sWhere = "j_zkr='" & Replace(Zh, "'", "''") & "' and " & sWhere
        End If
        Return sWhere
    End Function
    Protected Sub DropDownList1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Any filter change restarts at page 1, because NowPage is 0 here and GetList clamps it
        ' up.
        Call GetList(0)
    End Sub
    ''' <summary>
    ''' Fills the software drop-down with rjb entries (newest r_id first) whose r_sbm appears in the
    ''' comma-space list from Login_sxrjlb, then appends an "all software" entry with an empty
    ''' value.
    ''' </summary>
    Private Sub AddJQCB()

        Dim dt11 As New DataTable
        Dim col11 As DataColumn = New DataColumn("f", GetType(System.String)) '生成列实例
        Dim col12 As DataColumn = New DataColumn("r_sbm", GetType(System.String)) '生成列实例
        dt11.Columns.Add(col11) '增加列实例到表中
        dt11.Columns.Add(col12) '增加列实例到表中
        Dim gf11 As New torvelin.dbonet.GFunction
        Dim softCode As String
        softCode = ""
        gf11.DbConn()
        gf11.OpenDB()
        Dim dbo_jq11 As SqlClient.SqlDataReader = gf11.ExeReader("select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] order by r_id desc")
        ' Without a reader the user is sent to the login page and the response ends here.
        If IsNothing(dbo_jq11) = True Then
            gf11.CloseDB()
            Response.Redirect("../Login.aspx")
            Response.End()

        End If
        While dbo_jq11.Read
            softCode = dbo_jq11("r_sbm").ToString.Trim
            ' The list is fetched and split again for every row, so a code listed twice adds its
            ' row twice.
            Dim arrStr As String() = Split(gf.Login_sxrjlb(), ", ")
            Dim myRow11 As DataRow, i As Integer
            For i = 0 To UBound(arrStr)
                If arrStr(i) = softCode Then
                    myRow11 = dt11.NewRow
                    myRow11(0) = dbo_jq11("f").ToString.Trim
                    myRow11(1) = softCode
                    dt11.Rows.Add(myRow11)
                End If
            Next
        End While
        Dim myRow11a As DataRow
        myRow11a = dt11.NewRow
        myRow11a(0) = "全部软件"
        myRow11a(1) = ""
        dt11.Rows.Add(myRow11a)
        gf11.CloseDB()
        dbo_jq11.Close()
        dbo_jq11.Dispose()
        DropDownListrj.DataTextField = "f"
        DropDownListrj.DataValueField = "r_sbm"
        DropDownListrj.DataSource = dt11 '绑定数据源

        DropDownListrj.DataBind()
        ' The empty value means SetSearchWhere adds no software condition at all.
        DropDownListrj.SelectedValue = ""
        ' Clearing after DataBind leaves the drop-down items in place, since binding copies them
        ' into list items.
        dt11.Clear()
        dt11.Dispose()
    End Sub
    Protected Sub rptList_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptList.ItemCommand

    End Sub
    Protected Sub ButtonttbSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonttbSearch.Click
        Call GetList(0)
    End Sub
    Protected Sub LinkButtonFirst_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonFirst.Click
        NowPage = 1
        Call GetList(0)
    End Sub
    Protected Sub LinkButtonUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonUp.Click
        ' From page 1 this asks for page 0, which GetList clamps back to 1; likewise, Down past
        ' the last page stops at AllPages.
        NowPage = GetNowPage() - 1
        Call GetList(0)
    End Sub
    Protected Sub LinkButtonDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonDown.Click
        NowPage = GetNowPage() + 1
        Call GetList(0)
    End Sub
    Protected Sub LinkButtonTail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonTail.Click
        ' Option 1 makes GetList jump to the last page whatever NowPage holds.
        Call GetList(1)
    End Sub
    Protected Sub TextBoxGoTo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Text that is not a whole number keeps the current page, and out-of-range numbers are
        ' clamped by GetList.
        If Not Integer.TryParse(TextBoxGoTo.Text, NowPage) Then NowPage = GetNowPage()
        Call GetList(0)
    End Sub
    Public Function GetNowPage() As Integer
        Dim arrStr As String() = Split(LabelNowAllPage.Text, "/")
        ' The part before the slash is converted implicitly, which needs the label already filled
        ' by an earlier GetList.
        Return arrStr(0)
    End Function
End Class
