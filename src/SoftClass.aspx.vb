Imports Microsoft.VisualBasic
Imports System.Web.HttpContext
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Class SoftClass
    Inherits System.Web.UI.Page
    Private dbHelper As New torvelin.dbonet.CommonClass
    Dim currentUser As String
    ''' <summary>
    ''' PageSize is read from configuration when the page object is created, and the string is
    ''' implicitly converted to Integer, so a non-numeric setting makes page construction fail.
    ''' </summary>
    Dim PageSize As Integer = dbHelper.GetConfigString("PageSize")      '每页显示行数
    ''' <summary>
    ''' These fields start at zero on every request; the current page survives postbacks only as the
    ''' text of LabelNowAllPage, which GetNowPage reads back.
    ''' </summary>
    Dim totalRecords, currentPage, totalPages As Integer

    Protected Sub SoftClass_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        currentUser = dbHelper.CheckManagerCookies(Me.Page)
        ' This runs on first load only; action=add additionally registers a script that opens the
        ' add dialog, and the list then shows page 1.
        If Not IsPostBack Then
            If Request("action") = "add" Then
                Me.Page.RegisterStartupScript("", "<script>showDiloger('AddSoft.aspx',400,660,'软件分类添加');</script>")
            End If
            BindList(0)
        End If
    End Sub

    ''' <summary>
    ''' Callers set currentPage before calling; mode 1 overrides it with the last page. VB's "/" is
    ''' floating-point division, so 45 records with PageSize 20 pass 2.25 to GetCeiling.
    ''' </summary>
    Private Sub BindList(ByVal mode As Integer)
        '3、首先获得总记录数、总页数、当前所在页
        '3.1 获得总记录数
        '3.2 获得总页数
        '3.3 获得当前页
        '4、构造SQL语句，绑定
        totalRecords = GetRecordCount()             '总记录数
        LabelAllRs.Text = totalRecords
        LabelPageSize.Text = PageSize
        totalPages = dbHelper.GetCeiling(totalRecords / PageSize)    '总页数
        If mode = 1 Then
            '表示点击尾页
            currentPage = totalPages
        End If
        ' Because this is If/ElseIf, a value below 1 becomes 1 even when totalPages is 0; only
        ' values already at least 1 are capped at totalPages.
        If currentPage < 1 Then
            currentPage = 1
        ElseIf currentPage > totalPages Then
            currentPage = totalPages
        End If
        ' This "current/total" text is the paging state that GetNowPage parses on the next
        ' postback.
        LabelNowAllPage.Text = currentPage & "/" & totalPages
        Dim dtbPage As DataTable = GetPageTable(currentPage, PageSize)
        rptList.DataSource = dtbPage
        rptList.DataBind()
    End Sub

    ''' <summary>
    ''' The count uses the same GetSearchWhere condition as GetPageTable, so the page total matches
    ''' the rows that can be paged. A reader of Nothing yields 0.
    ''' </summary>
    Private Function GetRecordCount() As Integer
        '1.用户的权限，系统管理员可以查看所有用户
        '2.求总记录数
        Dim sql As String = ""
        Dim zongjilushu As Integer = 0
        Dim ms As New torvelin.dbonet.CommonClass
        ms.SetConfigConn()    '开启连接
        ms.InitConn()   '开启事务
        sql = GetSearchWhere()
        If sql <> "" Then
            sql = "where " & sql
        End If
        Dim dr As SqlDataReader = ms.GetReader("select count(r_id) as zongshu from [rjb] " & sql)
        If IsNothing(dr) Then
            ms.CloseConn()    '回滚
            Return 0
        End If
        If dr.Read = True Then
            zongjilushu = dr("zongshu").ToString.Trim
        End If
        ms.CloseConn()    '回滚
        dr.Close()
        dr.Dispose()
        Return zongjilushu
    End Function

    ''' <summary>
    ''' The condition is returned without the "where" keyword, and it is empty for level 1 with no
    ''' search text. For example, a level-2 user "u" searching "abc" gets "r_sszz='u' and  (r_mc
    ''' like '%abc%' or r_sbm like ... or r_gg like '%abc%')".
    ''' </summary>
    Public Function GetSearchWhere() As String
        Dim where1 As String = ""
        If ttbSearch.Text <> "" Then
            where1 = " (r_mc like '%" & dbHelper.CheckStr(ttbSearch.Text) & "%' or r_sbm like '%" & dbHelper.CheckStr(ttbSearch.Text) & "%' or r_bb like '%" & dbHelper.CheckStr(ttbSearch.Text) & "%' or r_gg like '%" & dbHelper.CheckStr(ttbSearch.Text) & "%')"
        End If

        If dbHelper.GetLevel() <> 1 Then
            If where1 = "" Then
                where1 = "r_sszz='" & currentUser & "'"
            Else
                where1 = "r_sszz='" & currentUser & "' and " & where1
            End If
        End If

        Return where1
    End Function

    ''' <summary>
    ''' GetPageSql builds the page query from the table, the search condition, key column r_id, the
    ''' page size and the page index; a copy of the first table is returned after the connection is
    ''' closed.
    ''' </summary>
    Private Function GetPageTable(ByVal pageIndex As Integer, ByVal rowsPerPage As Integer) As DataTable
        Dim ms As New torvelin.dbonet.CommonClass
        Dim SelStr As String = ""
        Dim ds As DataSet
        SelStr = ms.GetPageSql("[rjb]", GetSearchWhere(), "r_id", rowsPerPage, pageIndex)
        ms.SetConfigConn()    '开启连接
        ms.InitConn()   '开启事务
        ds = ms.GetDataSet(SelStr)
        ms.CloseConn()    '回滚
        Return ds.Tables(0).Copy
    End Function

    Protected Sub rptList_ItemCommand(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptList.ItemCommand

    End Sub

    ''' <summary>
    ''' currentPage is still 0 on this request, so BindList clamps it to 1 and a new search always
    ''' starts on page 1.
    ''' </summary>
    Protected Sub ButtonttbSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonttbSearch.Click
        BindList(0)
    End Sub

    Protected Sub LinkButtonFirst_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButtonFirst.Click
        currentPage = 1
        BindList(0)
    End Sub

    ''' <summary>
    ''' Previous and next are computed from the displayed page; BindList clamps them, so previous on
    ''' page 1 stays at 1 and next on the last page stays there.
    ''' </summary>
    Protected Sub LinkButtonUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButtonUp.Click
        currentPage = GetNowPage() - 1
        BindList(0)
    End Sub

    Protected Sub LinkButtonDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButtonDown.Click
        currentPage = GetNowPage() + 1
        BindList(0)
    End Sub

    Protected Sub LinkButtonTail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButtonTail.Click
        BindList(1)
    End Sub

    ''' <summary>
    ''' Non-numeric input keeps the displayed page; numbers out of range are clamped by BindList.
    ''' </summary>
    Protected Sub TextBoxGoTo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not Integer.TryParse(TextBoxGoTo.Text, currentPage) Then currentPage = GetNowPage()
        BindList(0)
    End Sub

    ''' <summary>
    ''' The part before "/" is converted with CInt, so the label must still hold text in the "n/m"
    ''' form.
    ''' </summary>
    Public Function GetNowPage() As Integer
        '获取当前页
        Dim strs() As String = Split(LabelNowAllPage.Text, "/")
        Return CInt(strs(0))
    End Function

    ''' <summary>
    ''' Values are compared through ToString, so 0 and "0" give the same result; any value other
    ''' than 0 or 1 is shown as stopped. The returned HTML is inserted into the repeater output.
    ''' </summary>
    Protected Function Getr_zt(ByVal value As Object) As String
        If value.ToString() = "0" Then
            Return "免费开放"
        ElseIf value.ToString() = "1" Then
            Return "<font color='#0000FF'>收费运营</font>"
        Else
            Return "<font color='#FF0000'>停止运行</font>"
        End If
    End Function
    Protected Function Getr_zcms(ByVal value As Object) As String
        If value.ToString() = "0" Then
            Return "关闭注册"
        ElseIf value.ToString() = "1" Then
            Return "<font color='#0000FF'>机器唯一</font>"
        ElseIf value.ToString() = "2" Then
            Return "<font color='#FF0000'>完全开放</font>"
        ElseIf value.ToString() = "3" Then
            Return "<font color='#FF0000'>需充值卡</font>"
        Else
            Return "<font color='#FF0000'>无法识别</font>"
        End If
    End Function
    Protected Function Getr_bdms(ByVal value As Object) As String
        If value.ToString() = "0" Then
            Return "关闭绑定"
        ElseIf value.ToString() = "1" Then
            Return "<font color='#FF0000'>所有绑定</font>"
        ElseIf value.ToString() = "2" Then
            Return "<font color='#0000FF'>机器绑定</font>"
        Else
            Return "<font color='#0000FF'>游号绑定</font>"
        End If
    End Function
    Protected Function Getr_jbms(ByVal value As Object) As String
        If value.ToString() = "0" Then
            Return "关闭解绑"
        ElseIf value.ToString() = "1" Then
            Return "<font color='#0000FF'>本机解绑</font>"
        ElseIf value.ToString() = "2" Then
            Return "<font color='#FF0000'>一天一次</font>"
        ElseIf value.ToString() = "3" Then
            Return "<font color='#FF0000'>解绑计次</font>"
        Else
            Return "<font color='#FF0000'>无限解绑</font>"
        End If
    End Function
    ''' <summary>
    ''' DropDownListcz chooses the action: 1 deletes the checked rows, 2 deletes all rows of the
    ''' author typed in TextBoxshuzhi, and 3 deletes every row. Actions 2 and 3 require level 1.
    ''' </summary>
    Protected Sub Buttonzhix_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Buttonzhix.Click
        Dim czbshi As String = dbHelper.CheckStr(DropDownListcz.SelectedValue)
        If czbshi = "1" Then
            Dim wherezz As String = ""
            If dbHelper.GetLevel() <> 1 Then
                wherezz = " and r_sszz='" & currentUser & "'"
            End If
            Dim ms As New torvelin.dbonet.CommonClass
            Dim zongshu As Integer = 0
            ms.SetConfigConn()    '开启连接
            ms.InitConn()   '开启事务
            Dim i As Integer
            Dim r_id As Integer
            Dim chkId As CheckBox
            ' Each repeater item supplies its id from the hidden field hidId and its selection
            ' from chkId. zongshu counts checked rows rather than rows actually deleted, so rows
            ' excluded by the r_sszz filter are still counted.
            For i = 0 To rptList.Items.Count - 1
                r_id = Convert.ToInt32(CType(rptList.Items(i).FindControl("hidId"), HiddenField).Value)
                chkId = rptList.Items(i).FindControl("chkId")
                If chkId.Checked Then
                    ms.Execute("delete From [rjb] where r_id=" & r_id & wherezz)
                    zongshu += 1
                End If
            Next
            ms.CloseConn()    '回滚
            ' The log entry and success message appear only when at least one row was checked;
            ' otherwise the user is asked to select one.
            If zongshu > 0 Then
                dbHelper.AdminsLog(currentUser, "", "软件列表,删除选中数据:" & zongshu & "个")
                dbHelper.showmsg(Me.Page, "成功删除选中数据:" & zongshu & "个")
            Else
                dbHelper.showmsg(Me.Page, "至少选择一项.")
            End If
        ElseIf czbshi = "2" Then
            ' The level check comes before any connection is opened, and Exit Sub returns
            ' immediately after calling goback.
            If dbHelper.GetLevel() <> 1 Then
                dbHelper.showmsg(Me.Page, "无权限执行此操作.")
                dbHelper.goback(Me.Page)
                Exit Sub
            End If
            ' The author name is checked after CheckStr, and the same CheckStr value is used in
            ' the delete statement, the log and the message.
            If dbHelper.CheckStr(TextBoxshuzhi.Text) = "" Then
                dbHelper.showmsg(Me.Page, "请在输入框中输入作者账号.")
                dbHelper.goback(Me.Page)
                Exit Sub
            End If
            Dim ms As New torvelin.dbonet.CommonClass
            ms.SetConfigConn()    '开启连接
            ms.InitConn()   '开启事务
            ms.Execute("delete From [rjb] where r_sszz='" & dbHelper.CheckStr(TextBoxshuzhi.Text) & "'")
            ms.CloseConn()    '回滚

            dbHelper.AdminsLog(currentUser, "", "软件列表,删除作者" & dbHelper.CheckStr(TextBoxshuzhi.Text) & "的所有软件")
            dbHelper.showmsg(Me.Page, "成功删除作者" & dbHelper.CheckStr(TextBoxshuzhi.Text) & "的所有软件.")
        ElseIf czbshi = "3" Then
            If dbHelper.GetLevel() <> 1 Then
                dbHelper.showmsg(Me.Page, "无权限执行此操作.")
                dbHelper.goback(Me.Page)
                Exit Sub
            End If
            Dim ms As New torvelin.dbonet.CommonClass
            ms.SetConfigConn()    '开启连接
            ms.InitConn()   '开启事务
            ms.Execute("delete From [rjb]")
            ms.CloseConn()    '回滚
            dbHelper.AdminsLog(currentUser, "", "软件列表,清空所有软件")
            dbHelper.showmsg(Me.Page, "成功清空所有软件.")
        Else
            dbHelper.showmsg(Me.Page, "请选择操作方式.")
        End If
        ' Every branch that does not exit early finishes here with goback, after its message has
        ' been shown.
        dbHelper.goback(Me.Page)
    End Sub
End Class
