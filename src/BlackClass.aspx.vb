Public Partial Class BlackClass
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared helper for the cookie, level, config, log and message calls; the queries use their
    ''' own instances.
    ''' </summary>
    Dim conn As New torvelin.dbonet.CommonClass
    Dim LogerName As String
    ''' <summary>
    ''' Read once per request from the "PageSize" setting and converted to Integer implicitly.
    ''' </summary>
    Dim dblPageSize As Integer = conn.GetConfigString("PageSize")            '每页记录个数
    ''' <summary>
    ''' This field is not kept across postbacks, so it starts at 0 and the handlers rebuild it from
    ''' LabelNowAllPage, the only place the current page survives.
    ''' </summary>
    Dim intNowAllPage As Integer            '当前页数
    Dim intAllRs As Integer                 '记录总数
    Dim intAllPage As Integer               '总页数

    Protected Sub BlackClass_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        LogerName = conn.CheckManagerCookies(Page)
        If IsPostBack = False Then
            ' A request with action=add also opens the add dialog through a startup script.
            If Request.Item("action") = "add" Then
                Page.RegisterStartupScript("", "<script>showDiloger('AddBlack.aspx',220,285,'黑名单添加');</script>")
            End If
            ' The dropdown must be bound before BindData, because GetWhereClause reads its
            ' SelectedValue.
            BindSoftwareList()
            BindData()
        End If

    End Sub
    '数据查询
    Private Sub BindData(Optional ByVal Tolast As Integer = 0)
        ' Counts with the same where clause as the page query, so the total and the pages agree.
        intAllRs = GetRecordCount()
        LabelAllRs.Text = intAllRs
        LabelPageSize.Text = dblPageSize

        ' The division is floating point; for example 45 records at 20 per page give 2.25, which
        ' GetCeiling turns into the page count.
        intAllPage = conn.GetCeiling(intAllRs / dblPageSize)
        If Tolast = 1 Then
            intNowAllPage = intAllPage
        End If
        ' The lower bound is checked first. A page count below 1 still leaves page 1 and the label
        ' reads "1/0"; otherwise 0 becomes 1 and 7 of 3 pages becomes 3.
        If intNowAllPage < 1 Then
            intNowAllPage = 1
        ElseIf intNowAllPage > intAllPage Then
            intNowAllPage = intAllPage
        End If
        ' GetCurrentPage later parses this "current/total" text back.
        LabelNowAllPage.Text = intNowAllPage & "/" & intAllPage

        Dim dts As DataTable = GetPageData(intNowAllPage, dblPageSize)
        rptList.DataSource = dts
        rptList.DataBind()
    End Sub

    ''' <summary>
    ''' Returns 0 when the reader could not be created; the count text is converted to Integer
    ''' implicitly.
    ''' </summary>
    Private Function GetRecordCount() As Integer
        Dim zongshu As Integer = 0
        Dim strsqlpz As String = ""
        Dim conn1 As New torvelin.dbonet.CommonClass
        conn1.SetConfigConn()
        conn1.InitConn()
        strsqlpz = GetWhereClause()
        If strsqlpz <> "" Then
            strsqlpz = "where " & strsqlpz
        End If
        Dim readrzs As SqlClient.SqlDataReader = conn1.GetReader("select count(b_id) as zongshu from [jdblack] " & strsqlpz)
        If IsNothing(readrzs) Then
            conn1.CloseConn()
            Return 0
        End If
        If (readrzs.Read()) Then
            zongshu = readrzs("zongshu").ToString.Trim
        End If
        conn1.CloseConn()
        readrzs.Close()
        readrzs.Dispose()
        Return zongshu
    End Function

    ''' <summary>
    ''' Returns the condition without "where" so callers can prefix it. The search text is matched
    ''' with LIKE against user, jqm, ip and so, and the software filter is joined to it with "and".
    ''' </summary>
    Public Function GetWhereClause() As String
        Dim strstr As String = ""
        If conn.CheckStr(ttbSearch.Text) <> "" Then
            strstr = " (b_user like '%" & conn.CheckStr(ttbSearch.Text) & "%' or b_jqm like '%" & conn.CheckStr(ttbSearch.Text) & "%' or b_ip like '%" & conn.CheckStr(ttbSearch.Text) & "%' or b_so like '%" & conn.CheckStr(ttbSearch.Text) & "%')"
        End If
        ' For levels other than 1, SSRjWhere is always applied, even when the empty "all" item is
        ' selected; level 1 filters by b_ssrj only when a code is selected.
        If conn.GetLevel <> 1 Then
            If strstr = "" Then
                strstr = conn.SSRjWhere("b_ssrj", conn.CheckStr(DropDownListrj.SelectedValue))
            Else
                strstr = conn.SSRjWhere("b_ssrj", conn.CheckStr(DropDownListrj.SelectedValue)) & " and " & strstr
            End If
        Else
            If DropDownListrj.SelectedValue <> "" Then
                If strstr = "" Then
                    strstr = "b_ssrj='" & conn.CheckStr(DropDownListrj.SelectedValue) & "'"
                Else
                    strstr = "b_ssrj='" & conn.CheckStr(DropDownListrj.SelectedValue) & "' and " & strstr
                End If
            End If
        End If
        Return strstr

    End Function

    ''' <summary>
    ''' GetPageSql builds the query for one page keyed on b_id. The table is copied before
    ''' returning, so it does not depend on the DataSet the method created.
    ''' </summary>
    Private Function GetPageData(ByVal Nowpage As Integer, ByVal dblPageSize As Integer) As DataTable
        Dim conn1 As New torvelin.dbonet.CommonClass
        Dim sqlstr As String = ""

        sqlstr = conn1.GetPageSql("[jdblack]", GetWhereClause(), "b_id", dblPageSize, Nowpage)
        conn1.SetConfigConn()
        conn1.InitConn()
        Dim dtsj As DataSet = conn1.GetDataSet(sqlstr)
        conn1.CloseConn()
        Return dtsj.Tables(0).Copy
    End Function

    ''' <summary>
    ''' intNowAllPage is 0 on a postback, so re-binding from here or from the search button always
    ''' lands on page 1.
    ''' </summary>
    Protected Sub DropDownList1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        BindData()
    End Sub

    ''' <summary>
    ''' Appends a "全部软件" row with an empty code after the rjb rows and selects it. An empty value
    ''' means no software filter for level 1.
    ''' </summary>
    Private Sub BindSoftwareList()
        Dim conn1 As New torvelin.dbonet.CommonClass
        conn1.SetConfigConn()
        conn1.InitConn()
        Dim sqlpz As String = ""
        If conn.GetLevel <> 1 Then
            sqlpz = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] where r_sszz='" & LogerName & "' order by r_id desc"
        Else
            sqlpz = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] order by r_id desc"
        End If

        Dim dt As DataSet = conn1.GetDataSet(sqlpz)
        Dim br As DataRow = Nothing
        br = dt.Tables(0).NewRow()
        br("f") = "全部软件"
        br("r_sbm") = ""
        dt.Tables(0).Rows.Add(br)
        dt.Tables(0).AcceptChanges()
        DropDownListrj.DataTextField = "f"
        DropDownListrj.DataValueField = "r_sbm"
        DropDownListrj.DataSource = dt
        DropDownListrj.DataBind()
        DropDownListrj.SelectedValue = ""

        conn1.CloseConn()
        dt.Clear()
        dt.Dispose()
    End Sub

    Protected Sub rptList_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptList.ItemCommand


    End Sub

    Protected Sub ButtonttbSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonttbSearch.Click
        BindData()
    End Sub

    Protected Sub LinkButtonFirst_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LinkButtonFirst.Click
        intNowAllPage = 1
        BindData()
    End Sub

    Protected Sub LinkButtonUp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LinkButtonUp.Click
        ' Moving up from page 1 gives 0, which BindData raises to 1; moving past the last page is
        ' capped the same way.
        intNowAllPage = GetCurrentPage() - 1
        BindData()
    End Sub

    Protected Sub LinkButtonDown_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LinkButtonDown.Click
        intNowAllPage = GetCurrentPage() + 1
        BindData()
    End Sub

    Protected Sub LinkButtonTail_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LinkButtonTail.Click
        ' BindData(1) sets the page to the page count before clamping.
        BindData(1)
    End Sub

    Protected Sub TextBoxGoTo_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' TryParse sets the page to 0 on failure, so the current page is restored; out-of-range
        ' numbers are clamped by BindData.
        If Not Integer.TryParse(TextBoxGoTo.Text, intNowAllPage) Then intNowAllPage = GetCurrentPage()
        BindData()
    End Sub
    ''' <summary>
    ''' The text before "/" is converted to Integer implicitly.
    ''' </summary>
    Public Function GetCurrentPage() As Integer
        Dim arrValue() As String
        arrValue = Split(LabelNowAllPage.Text, "/")
        Return arrValue(0)
    End Function

    ''' <summary>
    ''' Runs the operation chosen in DropDownListcz: "1" deletes the checked rows, "2" deletes every
    ''' row for the code typed in, and "3" empties the table for level 1 only.
    ''' </summary>
    Protected Sub Buttonzhix_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Buttonzhix.Click
        Dim op As String = conn.CheckStr(DropDownListcz.SelectedValue)
        If op = "1" Then
            Dim sqlpz As String = ""
            If conn.GetLevel <> 1 Then
                ' For levels other than 1, every single-row delete also carries the SSRjWhere
                ' condition.
                sqlpz = " and " & conn.SSRjWhere("b_ssrj", "")
            End If
            Dim conn1 As New torvelin.dbonet.CommonClass
            Dim delallvalue As Integer = 0
            conn1.SetConfigConn()
            conn1.InitConn()
            '判断是否选中，被选中的才删除
            For j As Integer = 0 To rptList.Items.Count - 1
                ' Each repeater item carries its b_id in hidId and its selection in chkId.
                Dim RsId As Integer = System.Convert.ToInt32(CType(rptList.Items(j).FindControl("hidId"), HiddenField).Value)
                Dim chk As CheckBox = CType(rptList.Items(j).FindControl("chkId"), CheckBox)
                '如果要删除...
                If chk.Checked Then
                    conn1.Execute("delete From [jdblack] where b_id=" & RsId & sqlpz)
                    ' Counts checked items; the result of Execute is not used.
                    delallvalue = delallvalue + 1
                End If
            Next
            conn1.CloseConn()
            '判断删除了多少个
            If delallvalue > 0 Then
                conn.AdminsLog(LogerName, "", "黑名单,删除选中数据:" & delallvalue & "个")
                conn.showmsg(Page, "成功删除选中数据:" & delallvalue & "个")
            Else
                conn.showmsg(Page, "至少选择一项.")
            End If
        ElseIf op = "2" Then
            ' Deleting by software needs a non-empty code that passes RjQuanxian; each early exit
            ' calls goback itself.
            If conn.CheckStr(TextBoxshuzhi.Text) = "" Then
                conn.showmsg(Page, "请在输入框中输入软件识别码.")
                conn.goback(Page)
                Exit Sub
            End If
            If conn.RjQuanxian(conn.CheckStr(TextBoxshuzhi.Text)) = False Then
                conn.showmsg(Page, "无权限操作此软件.")
                conn.goback(Page)
                Exit Sub
            End If
            Dim conn1 As New torvelin.dbonet.CommonClass
            conn1.SetConfigConn()
            conn1.InitConn()
            conn1.Execute("delete From [jdblack] where b_ssrj='" & conn.CheckStr(TextBoxshuzhi.Text) & "'")
            conn1.CloseConn()
            conn.AdminsLog(LogerName, TextBoxshuzhi.Text, "黑名单,删除所属软件为[" & conn.CheckStr(TextBoxshuzhi.Text) & "]的所有黑名单数据")
            conn.showmsg(Page, "成功删除所属软件为[" & conn.CheckStr(TextBoxshuzhi.Text) & "]的所有黑名单数据.")

        ElseIf op = "3" Then
            If conn.GetLevel <> 1 Then
                conn.showmsg(Page, "无权限执行此操作.")
                conn.goback(Page)
                Exit Sub
            End If
            Dim conn1 As New torvelin.dbonet.CommonClass
            conn1.SetConfigConn()
            conn1.InitConn()
            conn1.Execute("delete From [jdblack]")
            conn1.CloseConn()
            conn.AdminsLog(LogerName, "", "黑名单,清空所有黑名单数据")
            conn.showmsg(Page, "成功清空所有黑名单数据.")

        Else
            conn.showmsg(Page, "请选择操作方式.")
        End If
        ' Every path that does not exit early ends with goback.
        conn.goback(Page)

    End Sub
End Class
