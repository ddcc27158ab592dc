Option Explicit On
Imports System.Web.UI.WebControls
Imports torvelin.dbonet

Public Class Dl_Userclass
    Inherits System.Web.UI.Page
#Region "辅助定义"
    ''' <summary>
    ''' Helper instance shared by the page's methods for configuration, login, encoding, messaging
    ''' and logging calls; methods that query the database create their own GClass instance.
    ''' </summary>
    Dim gcls As New GClass()
    Dim ls_loginid As String
    ''' <summary>
    ''' Read from configuration each time a page instance is created. It divides the record count in
    ''' relist, so it must be non-zero.
    ''' </summary>
    Dim pagesize As Integer = gcls.GetWebConfig("PageSize")
    ''' <summary>
    ''' Page fields start fresh on every request, so this is 0 unless a handler sets it before
    ''' calling relist. Because relist raises 0 to 1, any plain relist(0) shows the first page.
    ''' </summary>
    Dim nowpage As Integer
    Dim allpage As Integer
    Dim allRecords As Integer
#End Region

    Protected Sub Dl_Userclass_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Set on every request, including postbacks, because GetWhere and the batch handlers
        ' filter every query and update by this login id.
        ls_loginid = gcls.GetLoginID(Page)
        If Not Page.IsPostBack Then
            If Request("action") = "add" Then
                Page.RegisterStartupScript("", "<script>showDiloger('Dl_AddUser.aspx',240,400,'会员账号添加');</script>")
            End If
            ' Fills the software list before the first listing, because GetWhere reads
            ' DropDownListrj.SelectedValue.
            BindRuanjian()
            relist(0)
        End If
    End Sub

#Region "列表操作"

    ''' <summary>
    ''' Counts the matching rows, works out the page count, clamps nowpage and binds one page to
    ''' rptList. A style of 1 jumps to the last page. Otherwise the page set by the caller is used.
    ''' </summary>
    Private Sub relist(ByVal ls_style As Integer)
        allRecords = Getrs()
        LabelAllRs.Text = allRecords
        LabelPageSize.Text = pagesize
        ' VB "/" is floating division, so GetPageCount receives a fraction. For example, 45
        ' records at 20 per page gives 2.25.
        allpage = gcls.GetPageCount(allRecords / pagesize)
        If ls_style = 1 Then
            nowpage = allpage
        End If
        ' Keeps nowpage within 1..allpage. With no records, allpage may be 0, the first branch
        ' still gives 1, and the label reads "1/0".
        If nowpage < 1 Then
            nowpage = 1
        ElseIf nowpage > allpage Then
            nowpage = allpage
        End If
        ' This "now/all" text is the only record of the current page between requests. GetNowPage
        ' parses it back.
        LabelNowAllPage.Text = nowpage & "/" & allpage
        Dim dt As DataTable = GetDetailList(nowpage, pagesize)
        rptList.DataSource = dt
        rptList.DataBind()
    End Sub

    Private Function Getrs() As Integer
        Dim ls_where As String = ""
        Dim ls_count As Integer = 0
        Dim dbc As New GClass
        dbc.Clear()
        dbc.Open()
        ls_where = GetWhere()
        ' GetWhere always returns at least the login clause, so in practice the count is always
        ' filtered.
        If ls_where <> "" Then
            ls_where = "where " & ls_where
        End If
        Dim rdo As SqlClient.SqlDataReader = dbc.Getrs("select count(y_id) as zongshu from [yhb] " & ls_where)
        If IsNothing(rdo) Then
            dbc.Close()
            Return 0
        End If
        If rdo.Read Then
            ls_count = CInt(rdo("zongshu").ToString.Trim)
        End If
        dbc.Close()
        rdo.Close()
        rdo.Dispose()
        Return ls_count
    End Function

    ''' <summary>
    ''' Builds the filter clause in a fixed order: login id first, then software, then the search
    ''' text, then the status option. Example: search "ab", software "X", option 1 gives
    ''' "y_ssdl='id' and y_ssrj='X' and  (y_zh like '%ab%' or ...) and y_zx=1".
    ''' </summary>
    Function GetWhere() As String
        Dim ls_where As String = ""
        If ttbSearch.Text <> "" Then
            ls_where = " (y_zh like '%" & gcls.EncodeSQL(ttbSearch.Text) & "%' or y_bz like '%" & gcls.EncodeSQL(ttbSearch.Text) & "%' or y_ip like '%" & gcls.EncodeSQL(ttbSearch.Text) & "%')"
        End If
        If DropDownListrj.SelectedValue <> "" Then
            If ls_where = "" Then
                ls_where = "y_ssrj='" & gcls.EncodeSQL(DropDownListrj.SelectedValue) & "'"
            Else
                ls_where = "y_ssrj='" & gcls.EncodeSQL(DropDownListrj.SelectedValue) & "' and " & ls_where
            End If
        End If
        ' In each case the first If appends when a clause exists. That makes ls_where non-empty,
        ' so the second If only fires when nothing came before. Any value other than 1..8 adds no
        ' status clause.
        Select Case DropDownList2.SelectedValue
            Case "1"
                If ls_where <> "" Then
                    ls_where = ls_where & " and y_zx=1"
                End If
                If ls_where = "" Then
                    ls_where = "y_zx=1"
                End If
            Case "2"
                If ls_where <> "" Then
                    ls_where = ls_where & " and y_zx=0"
                End If
                If ls_where = "" Then
                    ls_where = "y_zx=0"
                End If
            Case "3"
                If ls_where <> "" Then
                    ls_where = ls_where & " and y_lx=0"
                End If
                If ls_where = "" Then
                    ls_where = "y_lx=0"
                End If
            Case "4"
                If ls_where <> "" Then
                    ls_where = ls_where & " and y_lx=1"
                End If
                If ls_where = "" Then
                    ls_where = "y_lx=1"
                End If
            Case "5"
                If ls_where <> "" Then
                    ls_where = ls_where & " and getdate()>y_dq"
                End If
                If ls_where = "" Then
                    ls_where = "getdate()>y_dq"
                End If
            Case "6"
                If ls_where <> "" Then
                    ls_where = ls_where & " and y_dq>getdate()"
                End If
                If ls_where = "" Then
                    ls_where = "y_dq>getdate()"
                End If
            Case "7"
                If ls_where <> "" Then
                    ls_where = ls_where & " and y_zt=1"
                End If
                If ls_where = "" Then
                    ls_where = "y_zt=1"
                End If
            Case "8"
                If ls_where <> "" Then
                    ls_where = ls_where & " and y_zt<>1"
                End If
                If ls_where = "" Then
                    ls_where = "y_zt<>1"
                End If
        End Select
        ' Always added, so every listing and count covers only members whose y_ssdl is the current
        ' login.
        If ls_where = "" Then
            ls_where = "y_ssdl='" & gcls.EncodeSQL(ls_loginid) & "'"
        Else
            ls_where = "y_ssdl='" & gcls.EncodeSQL(ls_loginid) & "' and " & ls_where
        End If
        Return ls_where
    End Function

    ''' <summary>
    ''' The same filter as Getrs is used, so the page contents agree with the count. CheckBoxpl2
    ''' switches the ordering from y_id descending to y_pl descending. A copy of the first result
    ''' table is returned.
    ''' </summary>
    Private Function GetDetailList(ByVal ls_nowpage As Integer, ByVal ls_pagesize As Integer) As DataTable
        Dim dbc As New GClass
        Dim ls_sqlpage As String = ""
        If CheckBoxpl2.Checked = True Then
            ls_sqlpage = dbc.GetPageSQL("[yhb]", GetWhere(), "y_id", ls_pagesize, ls_nowpage, "y_pl desc")
        Else
            ls_sqlpage = dbc.GetPageSQL("[yhb]", GetWhere(), "y_id", ls_pagesize, ls_nowpage, "y_id desc")
        End If
        dbc.Clear()
        dbc.Open()
        Dim ds As DataSet = dbc.GetDS(ls_sqlpage)
        dbc.Close()
        Return ds.Tables(0).Copy()
    End Function

    Protected Sub DropDownList1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        relist(0)
    End Sub
#End Region

#Region "功能函数"
    ''' <summary>
    ''' Fills DropDownListrj with software whose r_sbm appears in the comma-and-space separated list
    ''' from gcls.GetQxRjNow. The display text is "name-code".
    ''' </summary>
    Private Sub BindRuanjian()
        Dim ruanjian As New DataTable()
        Dim column As New DataColumn("f", GetType(String))
        Dim column1 As New DataColumn("r_sbm", GetType(String))
        ruanjian.Columns.Add(column)
        ruanjian.Columns.Add(column1)
        Dim dbc As New GClass()
        Dim ls_sbm As String = ""
        dbc.Clear()
        dbc.Open()
        Dim rdo As SqlClient.SqlDataReader = dbc.Getrs("select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] order by r_id desc")
        ' With no reader, the user is sent to the login page and the response ends, so the loop
        ' below never runs.
        If IsNothing(rdo) Then
            dbc.Close()
            Response.Redirect("../Login.aspx")
            Response.End()
        End If
        While rdo.Read
            ls_sbm = rdo("r_sbm").ToString.Trim
            Dim i As Integer
            Dim arraysbm As String() = Split(gcls.GetQxRjNow, ", ")
            ' A code that appears more than once in the permission list adds a duplicate row.
            For i = 0 To UBound(arraysbm)
                If arraysbm(i) = ls_sbm Then
                    Dim row As DataRow = ruanjian.NewRow()
                    row(0) = rdo("f").ToString.Trim
                    row(1) = ls_sbm
                    ruanjian.Rows.Add(row)
                End If
            Next
        End While
        ' The "all software" entry is added last with an empty value. It is then selected by
        ' default, and an empty value makes GetWhere skip the y_ssrj clause.
        Dim row1 As DataRow = ruanjian.NewRow()
        row1(0) = "全部软件"
        row1(1) = ""
        ruanjian.Rows.Add(row1)
        dbc.Close()
        rdo.Close()
        rdo.Dispose()
        DropDownListrj.DataTextField = "f"
        DropDownListrj.DataValueField = "r_sbm"
        DropDownListrj.DataSource = ruanjian
        DropDownListrj.DataBind()
        DropDownListrj.SelectedValue = ""
        ruanjian.Clear()
        ruanjian.Dispose()
    End Sub


    Protected Sub rptList_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptList.ItemCommand
    End Sub

#End Region

#Region "翻页控件"

    Protected Sub ButtonttbSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonttbSearch.Click
        relist(0)
    End Sub

    Protected Sub LinkButtonFirst_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonFirst.Click
        nowpage = 1
        relist(0)
    End Sub

    Protected Sub LinkButtonUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonUp.Click
        ' The current page comes from the label text, because fields do not survive a postback.
        ' Going up from page 1 gives 0, which relist raises back to 1.
        nowpage = GetNowPage() - 1
        relist(0)
    End Sub

    Protected Sub LinkButtonDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonDown.Click
        nowpage = GetNowPage() + 1
        relist(0)
    End Sub

    Protected Sub LinkButtonTail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonTail.Click
        ' relist(1) sets nowpage to allpage after the count is known.
        relist(1)
    End Sub


    Protected Sub TextBoxGoTo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' TryParse leaves 0 on failure, so the current page is restored. A parsed value out of
        ' range is clamped by relist. For example, 99 with 5 pages shows page 5.
        If Not Integer.TryParse(TextBoxGoTo.Text, nowpage) Then nowpage = GetNowPage()
        relist(0)
    End Sub
    Public Function GetNowPage() As Integer
        Dim s() As String = Split(LabelNowAllPage.Text, "/")
        ' Expects the "now/all" form written by relist. The text before "/" must be an integer, or
        ' CInt throws.
        Return CInt(s(0))
    End Function
#End Region

#Region "字段显示"
    Protected Function Gety_lx(ByVal value As Object) As String
        If value = True Then
            Return "收费"
        End If
        Return "免费"
    End Function

    Protected Function Gety_zx(ByVal value As Object) As String
        If value = True Then
            Return "<font color='#0000FF'>在线</font>"
        End If
        Return "离线"
    End Function

    ''' <summary>
    ''' Shows the minutes elapsed since the value in rising units: months count as 30 days and years
    ''' as 365 days. For example, 150 minutes gives Math.Round(2.5), which rounds to even, so it
    ''' reads "2 小时". Anything up to 60 minutes, including future times, is shown in minutes.
    ''' </summary>
    Protected Function Gety_jubing(ByVal value As Object) As String
        If IsDate(value) Then
            Dim ret As Long = DateDiff("n", value, Now)
            If ret > 60 And ret <= 60 * 24 Then
                Return "<font color='#FF0000'>" & Math.Round(ret / 60, 0) & " 小时</font>"
            ElseIf ret > 60 * 24 And ret <= 60 * 24 * 30 Then
                Return "<font color='#FF0000'>" & Math.Round(ret / (60 * 24), 0) & " 天</font>"
            ElseIf ret > 60 * 24 * 30 And ret <= 60 * 24 * 365 Then
                Return "<font color='#FF0000'>" & Math.Round(ret / (60 * 24 * 30), 0) & " 月</font>"
            ElseIf ret > 60 * 24 * 365 Then
                Return "<font color='#FF0000'>" & Math.Round(ret / (60 * 24 * 365), 0) & " 年</font>"
            Else
                Return "<font color='#0000FF'>" & ret & " 分钟</font>"
            End If
        Else
            Return "无记录"
        End If
    End Function

    ''' <summary>
    ''' Only "1" and "2" are named. Any other status, empty included, falls to the last label.
    ''' </summary>
    Protected Function Gety_zt(ByVal value As Object) As String
        If value = "1" Then
            Return "正常"
        ElseIf value = "2" Then
            Return "<font color='#0000FF'>锁定</font>"
        Else
            Return "<font color='#FF0000'>深锁</font>"
        End If
    End Function
#End Region

    Protected Sub CheckBoxpl2_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The page is reset to 1 because the new ordering changes which rows fall on each page.
        nowpage = 1
        relist(0)
    End Sub


    Protected Sub Buttonzhix_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Buttonzhix.Click
        Dim czseltext As String = gcls.EncodeSQL(DropDownListxzcz.SelectedValue)
        Dim ls_sql As String = ""
        Dim ls_log As String = ""
        ' Lock only touches rows in status 1, and unlock only rows in status 2. Option 6 clears
        ' y_jqm whatever the status is. Other options update nothing.
        Select Case czseltext
            Case "3"
                ls_sql = "update [yhb] Set y_zt=2 where y_zt=1 and y_id="
                ls_log = "会员列表,锁定选中数据"
            Case "5"
                ls_sql = "update [yhb] Set y_zt=1 where y_zt=2 and y_id="
                ls_log = "会员列表,解锁选中数据"
            Case "6"
                ls_sql = "update [yhb] Set y_jqm='' where y_id="
                ls_log = "会员列表,解绑选中数据"
        End Select

        If ls_sql = "" Then
            gcls.MsgTop(Page, "请选择操作方式.")
            gcls.Redirect(Page)
            Exit Sub
        End If

        Dim dbc As New GClass
        Dim i, ret As Integer
        Dim rid As Integer = 0
        Dim chkId As CheckBox
        dbc.Clear()
        dbc.Open()
        ' Only the rows bound on the current page are visited. Each hidden id is matched with its
        ' checkbox in the same repeater item.
        For i = 0 To rptList.Items.Count - 1
            rid = Convert.ToInt32((CType(rptList.Items(i).FindControl("hidId"), HiddenField)).Value)
            chkId = CType(rptList.Items(i).FindControl("chkId"), CheckBox)
            If chkId.Checked = True Then
                ' The row id is appended to the statement's trailing "y_id=". The login clause
                ' limits the change to the caller's own members.
                dbc.Execute(ls_sql & rid & " and y_ssdl='" & gcls.EncodeSQL(ls_loginid) & "'")
                ' Counts checked boxes, not changed rows. A checked member that is already locked
                ' still adds 1.
                ret += 1
            End If
        Next
        dbc.Close()
        If ret > 0 Then
            gcls.LogSave(ls_loginid, "", ls_log & ":" & ret & "个")
            gcls.MsgTop(Page, ls_log & ":" & ret & "个.")
        Else
            gcls.MsgTop(Page, "至少选择一项.")
        End If

        gcls.Redirect(Page)

    End Sub

    Protected Sub Buttonzxqj_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Buttonzxqj.Click
        Dim czseltext As String = gcls.EncodeSQL(DropDownListqjcz.SelectedValue)
        Dim czrj As String = gcls.EncodeSQL(DropDownListrj.SelectedValue)
        ' Applies to every member of this login in the given status, narrowed to the selected
        ' software if one is chosen. Example: software "X" gives "where y_ssdl='id' and y_zt=1 and
        ' y_ssrj='X'". The search box and status filter are ignored.
        If czseltext = "2" Then
            Dim ls_where As String = ""
            If czrj <> "" Then
                If ls_where = "" Then
                    ls_where = "y_ssrj='" & czrj & "'"
                Else
                    ls_where = "y_ssrj='" & czrj & "' and " & ls_where
                End If
            End If
            If ls_where = "" Then
                ls_where = "y_ssdl='" & gcls.EncodeSQL(ls_loginid) & "' and y_zt=1 "
            Else
                ls_where = "y_ssdl='" & gcls.EncodeSQL(ls_loginid) & "' and y_zt=1 and " & ls_where
            End If
            If ls_where <> "" Then
                ls_where = " where " & ls_where
            End If
            Dim dbc As New GClass
            dbc.Clear()
            dbc.Open()
            dbc.Execute("update [yhb] Set y_zt=2 " & ls_where)
            dbc.Close()
            gcls.LogSave(ls_loginid, czrj, "会员列表,锁定所有会员")
            gcls.MsgTop(Page, "成功锁定所有会员.")
        ElseIf czseltext = "4" Then
            Dim ls_where As String = ""
            If czrj <> "" Then
                If ls_where = "" Then
                    ls_where = "y_ssrj='" & czrj & "'"
                Else
                    ls_where = "y_ssrj='" & czrj & "' and " & ls_where
                End If
            End If
            If ls_where = "" Then
                ls_where = "y_ssdl='" & gcls.EncodeSQL(ls_loginid) & "' and y_zt=2 "
            Else
                ls_where = "y_ssdl='" & gcls.EncodeSQL(ls_loginid) & "' and y_zt=2 and " & ls_where
            End If
            If ls_where <> "" Then
                ls_where = " where " & ls_where
            End If
            Dim dbc As New GClass
            dbc.Clear()
            dbc.Open()
            dbc.Execute("update [yhb] Set y_zt=1 " & ls_where)
            dbc.Close()
            gcls.LogSave(ls_loginid, czrj, "会员列表,解锁所有会员")
            gcls.MsgTop(Page, "成功解锁所有会员.")
        Else
            gcls.MsgTop(Page, "请选择操作方式.")
        End If
        ' Runs after every branch, including the one for an unknown option.
        gcls.Redirect(Page)
    End Sub

End Class
