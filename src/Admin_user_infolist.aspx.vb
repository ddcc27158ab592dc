Imports torvelin.dbonet.DbHelper
Imports System.Data.SqlClient

''' <summary>
''' Lists rows of [glb] a page at a time and runs bulk deletes on the rows ticked in the repeater;
''' what the list shows and what the deletes may touch both depend on thisid and on
''' fsql.function_qx().
''' </summary>
Public Class Manager
    Inherits System.Web.UI.Page
    Private fsql As New dbonet.DbHelper
    Dim thisid As String
    Private intPageSize As Integer = fsql.GetConfig("PageSize")	'每页多少项
    Private intRecordCount As Integer		'总共有多少条
    ''' <summary>
    ''' These fields start again at zero on every request, so the current page survives a postback
    ''' only as the text of LabelNowAllPage, which NowPageNum parses back.
    ''' </summary>
    Private intPageNow As Integer		'现在第几页
    Private intPageCount As Integer		'总共有多少页

    Protected Sub Manager_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' thisid is read from the cookie on every request, postbacks included, because GetStrWhere
        ' and the delete guards depend on it.
        thisid = fsql.CookieValue(Me.Page)
        ' Postback handlers call BindList themselves, so binding here only on the first request
        ' avoids querying twice.
        If Not IsPostBack Then
            BindList(0)
        End If
    End Sub

    ''' <summary>
    ''' Callers set intPageNow before calling; handlers that don't set it (search, dropdown) arrive
    ''' with 0, which the clamp below turns into page 1.
    ''' </summary>
    Private Sub BindList(ByVal ByPage As Integer) ''ByPage=0不跳转页码
        intRecordCount = GetRecordCount()
        LabelAllRs.Text = intRecordCount
        LabelPageSize.Text = intPageSize
        ' "/" is floating division here, so 45 rows with a page size of 10 pass 4.5 to
        ' PageCeiling.
        intPageCount = fsql.PageCeiling(intRecordCount / intPageSize)
        If ByPage = 1 Then
            intPageNow = intPageCount
        End If
        ' Clamps the page into 1..intPageCount; when intPageCount is 0 the first branch sets 1 and
        ' the ElseIf is skipped, so the label reads "1/0".
        If intPageNow < 1 Then
            intPageNow = 1
        ElseIf intPageNow > intPageCount Then
            intPageNow = intPageCount
        End If
        LabelNowAllPage.Text = intPageNow & "/" & intPageCount
        Dim dt As DataTable = GetDataTableInfo(intPageNow, intPageSize)
        rptList.DataSource = dt
        rptList.DataBind()
    End Sub
    Private Function GetRecordCount() As Integer
        Dim strWhere As String = ""
        Dim rstCount As Integer = 0
        ' A local DbHelper shadows the page's fsql field for this query.
        Dim fsql As New dbonet.DbHelper
        fsql.DbOpen()
        fsql.SqlConnOpen()
        ' The condition comes back without the keyword, so "where " is added only when it is
        ' non-empty; an empty condition counts the whole table.
        strWhere = GetStrWhere()
        If Not strWhere = "" Then
            strWhere = "where " & strWhere
        End If
        Dim sdr As SqlDataReader = fsql.SqlQueryReader("select count(g_id) as zongshu from [glb] " & strWhere)
        ' When SqlQueryReader returns Nothing, the connection is closed and the count is reported
        ' as 0.
        If IsNothing(sdr) Then
            fsql.SqlConnClose()
            sdr?.Close()
            sdr?.Dispose()
            Return 0
        End If
        If sdr.Read() Then
            ' The count arrives as a trimmed string and is converted implicitly to Integer.
            rstCount = sdr("zongshu").ToString.Trim
        End If
        fsql.SqlConnClose()
        sdr.Close()
        sdr.Dispose()
        Return rstCount
    End Function

    ''' <summary>
    ''' Both GetRecordCount and GetDataTableInfo call this, so the total and the shown page always
    ''' use the same filter.
    ''' </summary>
    Public Function GetStrWhere() As String
        Dim strWhere As String = ""
        If Not fsql.Trimss(ttbSearch.Text) = "" Then
            ' The trimmed search text is matched as a substring in four columns, each copy passed
            ' through SqlStr.
            strWhere = " (g_zh like '%" & SqlStr(fsql.Trimss(ttbSearch.Text)) & "%' or g_bz like '%" & SqlStr(fsql.Trimss(ttbSearch.Text)) & "%' or g_ssrj like '%" & SqlStr(fsql.Trimss(ttbSearch.Text)) & "%' or g_sjdl like '%" & SqlStr(fsql.Trimss(ttbSearch.Text)) & "%')"
        End If
        ' For any other level, rows are limited to those whose g_sjdl or g_zh equals thisid,
        ' placed ahead of any search; id "x" with search "ab" gives "(g_sjdl='x' or g_zh='x') and
        ' (g_zh like '%ab%' or ...)".
        If Not fsql.function_qx() = 1 Then	'不是管理员
            If strWhere = "" Then
                strWhere = "(g_sjdl='" & SqlStr(thisid) & "' or g_zh='" & SqlStr(thisid) & "')"
            Else
                strWhere = "(g_sjdl='" & SqlStr(thisid) & "' or g_zh='" & SqlStr(thisid) & "') and " & strWhere
            End If
        End If
        Return strWhere
    End Function

    Private Function GetDataTableInfo(ByVal nowpage As Integer, ByVal pagesize As Integer) As DataTable
        Dim fsql As New dbonet.DbHelper
        Dim strSQL As String = ""
        ' SqlMyPage receives the bare condition, the key column g_id, and the size and page number
        ' already clamped by BindList.
        strSQL = fsql.SqlMyPage("[glb]", GetStrWhere(), "g_id", pagesize, nowpage)
        fsql.DbOpen()
        fsql.SqlConnOpen()
        Dim sds As DataSet = fsql.SqlQueryDataSet(strSQL)
        fsql.SqlConnClose()
        ' Only the first table of the result is returned, as a copy, for binding to rptList.
        Return sds.Tables(0).Copy()
    End Function

    Protected Sub DropDownList1_SelectedIndexChanged(sender As Object, e As EventArgs)
        BindList(0)
    End Sub

    Protected Sub rptList_ItemCommand(ByVal sender As Object, ByVal e As RepeaterCommandEventArgs) Handles rptList.ItemCommand
    End Sub

    Protected Sub ButtonttbSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonttbSearch.Click
        BindList(0)
    End Sub

    Protected Sub LinkButtonFirst_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LinkButtonFirst.Click
        intPageNow = 1
        BindList(0)
    End Sub

    Protected Sub LinkButtonUp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LinkButtonUp.Click
        ' Previous and next start from the number shown in the label; stepping past either end is
        ' clamped back by BindList.
        intPageNow = NowPageNum() - 1
        BindList(0)
    End Sub

    Protected Sub LinkButtonDown_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LinkButtonDown.Click
        intPageNow = NowPageNum() + 1
        BindList(0)
    End Sub

    Protected Sub LinkButtonTail_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LinkButtonTail.Click
        ' Passing 1 makes BindList recount and then move to the last page.
        BindList(1)
    End Sub

    Protected Sub TextBoxGoTo_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Non-numeric input falls back to the page currently shown; numbers out of range are
        ' clamped in BindList.
        If Not Integer.TryParse(TextBoxGoTo.Text, intPageNow) Then intPageNow = NowPageNum()
        BindList(0)
    End Sub

    Public Function NowPageNum() As Integer	'得到现在第几页
        Dim jsplit() As String
        jsplit = Split(LabelNowAllPage.Text, "/")
        ' Returns the part before "/" of text such as "3/7", converted implicitly to Integer.
        Return jsplit(0)
    End Function


    ''' <summary>
    ''' False gives the plain normal status; any other value gives red locked text.
    ''' </summary>
    Protected Function Getg_zt(ByVal n As Object) As String
        If n = False Then
            Return "正常"
        Else
            Return "<font color='#FF0000'>锁定</font>"
        End If
    End Function
    ''' <summary>
    ''' 0 gives agent, 1 red administrator, 2 blue author, and any other value unknown.
    ''' </summary>
    Protected Function Getg_lx(ByVal n As Object) As String
        If n = 0 Then
            Return "代理商"
        ElseIf n = 1 Then
            Return "<font color='#FF0000'>管理员</font>"
        ElseIf n = 2 Then
            Return "<font color='#0000FF'>作者</font>"
        Else
            Return "未知"
        End If
    End Function
    ''' <summary>
    ''' False gives forbidden; any other value gives red allowed.
    ''' </summary>
    Protected Function Getg_tjzd(ByVal n As Object) As String
        If n = False Then
            Return "禁止"
        Else
            Return "<font color='#FF0000'>允许</font>"
        End If
    End Function

    Protected Sub Buttonzhix_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Buttonzhix.Click
        ' "1" deletes the ticked rows, "2" empties the table, anything else only asks for a
        ' choice; every branch ends in jsmuen.
        Dim czzhi As String = fsql.Trimss(DropDownListcz.SelectedValue)
        If czzhi = "1" Then
            Dim wheresql As String = ""
            ' When function_qx() is not 1, deletes are also limited to rows whose g_sjdl equals
            ' the current id.
            If Not fsql.function_qx() = 1 Then
                wheresql = " and g_sjdl='" & SqlStr(thisid) & "'"
            End If
            Dim dosth As New dbonet.DbHelper
            Dim ntime As Integer = 0
            dosth.DbOpen()
            dosth.SqlConnOpen()
            For i As Integer = 0 To rptList.Items.Count - 1
                ' The hidden field must hold an integer, which is placed straight into the delete
                ' statement.
                Dim id As Integer = Convert.ToInt32(CType(rptList.Items(i).FindControl("hidId"), HiddenField).Value)
                Dim chkid As CheckBox = CType(rptList.Items(i).FindControl("chkId"), CheckBox)
                If chkid.Checked = True Then
                    ' g_zh<>thisid keeps the current user's own row from ever being deleted.
                    dosth.SqlCommandNoQuery("delete From [glb] where g_id=" & id & " and g_zh<>'" & SqlStr(thisid) & "'" & wheresql)
                    ' ntime counts ticked boxes, not rows the delete removed, so rows excluded by
                    ' the guards still count.
                    ntime = ntime + 1
                End If
            Next
            dosth.SqlConnClose()
            If ntime > 0 Then
                fsql.Adminmesc(thisid, "", "管理列表,删除选中数据:" & ntime & "个")
                fsql.Alert(Me.Page, "成功删除选中数据:" & ntime & "个")
            Else
                fsql.Alert(Me.Page, "至少选择一项.")
            End If
        ElseIf czzhi = "2" Then
            ' Only function_qx() 1 may clear the table; others get a notice and leave before any
            ' delete.
            If Not fsql.function_qx() = 1 Then
                fsql.Alert(Me.Page, "无权限执行此操作.")
                fsql.jsmuen(Me.Page)
                Exit Sub
            End If
            Dim dosth As New dbonet.DbHelper
            dosth.DbOpen()
            dosth.SqlConnOpen()
            ' Every row except the one whose g_zh is the current id is removed.
            dosth.SqlCommandNoQuery("delete From [glb] where g_zh<>'" & SqlStr(thisid) & "'")
            dosth.SqlConnClose()
            fsql.Adminmesc(thisid, "", "管理列表,成功清空所有账号")
            fsql.Alert(Me.Page, "成功清空所有账号.")
        Else
            fsql.Alert(Me.Page, "请选择操作方式.")
        End If
        fsql.jsmuen(Me.Page)
    End Sub

    ''' <summary>
    ''' Doubles each apostrophe so the value stays inside a quoted SQL literal, e.g. O'Neil becomes
    ''' O''Neil; Nothing gives an empty string.
    ''' </summary>
    Private Function SqlStr(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Return s.Replace("'", "''")
    End Function
End Class
