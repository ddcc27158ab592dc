' Lists, filters, pages and changes rows of table yhb for an administration page. On the first
' request, GetCreater fills the software dropdown and showtable renders the first page. showtable
' takes its row count from GetRs and its rows from GetList, and both call getSql for the same
' filter, built from the search box and the two dropdowns. Between postbacks the current page
' survives only as text in LabelNowAllPage, which GetMypage parses back. Buttonzhix runs one
' statement per checked repeater row, while Buttonzxqj runs one statement against every row that
' matches its own filter.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports torvelin.dbonet

Public Class Userclass
    Inherits System.Web.UI.Page

    Private m_dbo As New dbonet.DbHelper
    Private ac As String
    ''' <summary>
    ''' Field initializers run in declaration order, so m_dbo already exists when this reads the
    ''' PageSize setting.
    ''' </summary>
    Dim PageSize As Integer = CType(m_dbo.GetConfigure("PageSize"), Integer)
    ''' <summary>
    ''' Page fields are rebuilt on every request, so NowPage starts at 0 on each postback unless a
    ''' handler sets it; showtable clamps 0 to 1, which is why filter and search events land on page
    ''' 1.
    ''' </summary>
    Private NowPage As Integer
    Private AllPage As Integer
    Private AllRs As Integer

    ''' <summary>
    ''' Load runs before postback control events, so ac is already set when the click handlers use
    ''' it for GetCreater's filter and for logging.
    ''' </summary>
    Protected Sub Userclass_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ac = m_dbo.GetAdminZz(Page)
        If IsPostBack = False Then
            ' A query string of action=add opens the AddUser.aspx dialog through a startup script,
            ' but only on the first, non-postback request.
            If Request("action") = "add" Then
                Page.RegisterStartupScript("", "<script>showDiloger('AddUser.aspx',330,600,'会员账号添加');</script>")
            End If
            GetCreater()
            showtable(0)
        End If
    End Sub

    ''' <summary>
    ''' A parameter value of 1 jumps to the last page, and any other value keeps NowPage as the
    ''' caller set it. The page count is GetBack applied to the Double quotient, e.g. 45 rows with
    ''' PageSize 20 passes 2.25.
    ''' </summary>
    Private Sub showtable(ByVal [nothing] As Integer)
        AllRs = GetRs()
        LabelAllRs.Text = AllRs
        LabelPageSize.Text = PageSize
        AllPage = m_dbo.GetBack(AllRs / PageSize)
        If [nothing] = 1 Then
            NowPage = AllPage
        End If
        ' The lower bound is checked first, so if AllPage is below 1 the page stays at 1 and is
        ' not pulled down to AllPage.
        If NowPage < 1 Then
            NowPage = 1
        ElseIf NowPage > AllPage Then
            NowPage = AllPage
        End If
        ' This "page/pages" text is the only page position carried to the next postback; GetMypage
        ' reads the part before the slash.
        LabelNowAllPage.Text = NowPage & "/" & AllPage

        Dim dt As DataTable = GetList(NowPage, PageSize)
        rptList.DataSource = dt
        rptList.DataBind()
    End Sub

    ''' <summary>
    ''' Counts the rows matching getSql's filter, adding the "where" keyword that getSql leaves out.
    ''' It uses a local DbHelper that shadows the field, and returns 0 when QueryText yields
    ''' Nothing.
    ''' </summary>
    Private Function GetRs() As Integer
        Dim dbdw As String = ""
        Dim rs As Integer = 0
        Dim m_dbo As New dbonet.DbHelper
        m_dbo.UseDatabase()
        m_dbo.Open()
        dbdw = getSql()
        If dbdw <> "" Then
            dbdw = "where " & dbdw
        End If
        Dim dr As SqlDataReader = m_dbo.QueryText("select count(y_id) as zongshu from [yhb] " & dbdw)
        If IsNothing(dr) Then
            m_dbo.Close()
            Return 0
        End If
        If dr.Read Then
            ' The trimmed string is converted to Integer implicitly on assignment.
            rs = dr("zongshu").ToString.Trim
        End If
        m_dbo.Close()
        dr.Close()
        dr.Dispose()
        Return rs
    End Function

    ''' <summary>
    ''' Returns the condition without the "where" keyword, because GetRs prefixes it and GetList
    ''' hands it to GetSql. Clauses come out in the order software, search, then status. For an
    ''' admin choosing software X, search abc and status "2", the result is the y_ssrj clause, then
    ''' the bracketed three-column like clause, then y_zx=0, with each value passed through
    ''' GetTrueStr.
    ''' </summary>
    Public Function getSql() As String
        Dim strWhere As String = ""

        ''''搜索
        If ttbSearch.Text <> "" Then
            strWhere = " (y_zh like '%" & m_dbo.GetTrueStr(ttbSearch.Text) & "%' or y_bz like '%" & m_dbo.GetTrueStr(ttbSearch.Text) & "%' or y_ip like '%" & m_dbo.GetTrueStr(ttbSearch.Text) & "%')"
        End If
        ' Below level 1, the software clause always comes from AllowRjList, even with nothing
        ' selected. At level 1, an empty selection adds no software clause, so every software
        ' matches.
        If m_dbo.GetAdminDj <> 1 Then
            If strWhere = "" Then
                strWhere = m_dbo.AllowRjList("y_ssrj", m_dbo.GetTrueStr(Me.DropDownListrj.SelectedValue))
            Else
                strWhere = m_dbo.AllowRjList("y_ssrj", m_dbo.GetTrueStr(Me.DropDownListrj.SelectedValue)) & " and " & strWhere
            End If
        Else
            If Me.DropDownListrj.SelectedValue <> "" Then
                If strWhere = "" Then
                    strWhere = "y_ssrj='" & m_dbo.GetTrueStr(Me.DropDownListrj.SelectedValue) & "'"
                Else
                    strWhere = "y_ssrj='" & m_dbo.GetTrueStr(Me.DropDownListrj.SelectedValue) & "' and " & strWhere
                End If
            End If
        End If

        Dim dropValue As String = Me.DropDownList2.SelectedValue
        ' In each case the two Ifs are exclusive: the first appends when there is already a
        ' condition, and the second only fires when the string is still empty. Any value outside
        ' "1" to "8" adds nothing.
        Select Case dropValue
            Case "1"
                If strWhere <> "" Then
                    strWhere = strWhere & " and y_zx=1"
                End If
                If strWhere = "" Then
                    strWhere = "y_zx=1"
                End If
            Case "2"
                If strWhere <> "" Then
                    strWhere = strWhere & " and y_zx=0"
                End If
                If strWhere = "" Then
                    strWhere = "y_zx=0"
                End If
            Case "3"
                If strWhere <> "" Then
                    strWhere = strWhere & " and y_lx=0"
                End If
                If strWhere = "" Then
                    strWhere = "y_lx=0"
                End If
            Case "4"
                If strWhere <> "" Then
                    strWhere = strWhere & " and y_lx=1"
                End If
                If strWhere = "" Then
                    strWhere = "y_lx=1"
                End If
            Case "5"
                If strWhere <> "" Then
                    strWhere = strWhere & " and getdate()>y_dq"
                End If
                If strWhere = "" Then
                    strWhere = "getdate()>y_dq"
                End If
            Case "6"
                If strWhere <> "" Then
                    strWhere = strWhere & " and y_dq>getdate()"
                End If
                If strWhere = "" Then
                    strWhere = "y_dq>getdate()"
                End If
            Case "7"
                If strWhere <> "" Then
                    strWhere = strWhere & " and y_zt=1"
                End If
                If strWhere = "" Then
                    strWhere = "y_zt=1"
                End If
            Case "8"
                If strWhere <> "" Then
                    strWhere = strWhere & " and y_zt<>1"
                End If
                If strWhere = "" Then
                    strWhere = "y_zt<>1"
                End If
        End Select

        ''''自动下线
        If dropValue = "1" Then
            checkzx()
        End If

        getSql = strWhere
    End Function

    ''' <summary>
    ''' Picks the sort column from CheckBoxpl2 and lets GetSql build the paged query for the given
    ''' page and size. It returns a copy of the first result table so the DataSet is no longer
    ''' needed after binding.
    ''' </summary>
    Private Function GetList(ByVal nowpage As Integer, ByVal PageSize As Integer) As DataTable
        Dim m_dbo As New dbonet.DbHelper
        Dim strSql As String = ""
        If CheckBoxpl2.Checked Then
            strSql = m_dbo.GetSql("[yhb]", getSql, "y_id", PageSize, nowpage, "y_pl desc")
        Else
            strSql = m_dbo.GetSql("[yhb]", getSql, "y_id", PageSize, nowpage, "y_id desc")
        End If
        Dim ds As DataSet
        m_dbo.UseDatabase()
        m_dbo.Open()
        ds = m_dbo.QueryDs(strSql)
        m_dbo.Close()
        Return ds.Tables(0).Copy
    End Function

    Protected Sub DropDownList1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        showtable(0)
    End Sub

    ''' <summary>
    ''' Below admin level 1, the software list is limited to rjb rows whose r_sszz equals ac, with
    ''' single quotes doubled inside the literal. Admins see every row, newest r_id first.
    ''' </summary>
    Private Sub GetCreater()
        Dim m_dbo As New dbonet.DbHelper
        m_dbo.UseDatabase()
        m_dbo.Open()
        Dim sql As String = ""
        If Me.m_dbo.GetAdminDj <> 1 Then
            sql = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] where r_sszz='" & Replace(ac, "'", "''") & "' order by r_id desc"
        Else
            sql = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] order by r_id desc"
        End If
        Dim ds As DataSet = m_dbo.QueryDs(sql)
        Dim dr As DataRow = Nothing
        ' The extra row has an empty value and is appended after the query rows; selecting ""
        ' picks it, and getSql treats that empty value as "no software filter" for admins.
        dr = ds.Tables(0).NewRow
        dr("f") = "全部软件"
        dr("r_sbm") = ""
        ds.Tables(0).Rows.Add(dr)
        ds.Tables(0).AcceptChanges()
        Me.DropDownListrj.DataTextField = "f"
        Me.DropDownListrj.DataValueField = "r_sbm"
        ' A DataSet is bound with no DataMember, so the list binds to its first table.
        Me.DropDownListrj.DataSource = ds
        Me.DropDownListrj.DataBind()
        DropDownListrj.SelectedValue = ""
        m_dbo.Close()
        ds.Clear()
        ds.Dispose()
    End Sub

    ''' <summary>
    ''' Sets y_zx to 0 on every yhb row whose y_jubing is older than the glrate setting. DATEDIFF
    ''' uses the s unit, so that setting is compared with a count of seconds.
    ''' </summary>
    Public Sub checkzx()
        Dim m_dbo As New dbonet.DbHelper
        m_dbo.UseDatabase()
        m_dbo.Open()
        Dim mins As Integer = CType(m_dbo.GetConfigure("glrate"), Integer)
        m_dbo.Execute("update yhb set y_zx=0 where DATEDIFF(s,y_jubing,getdate())>" & mins)
        m_dbo.Close()
    End Sub

    Protected Sub rptList_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptList.ItemCommand

    End Sub

    Protected Sub ButtonttbSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonttbSearch.Click
        showtable(0)
    End Sub

    Protected Sub LinkButtonFirst_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButtonFirst.Click
        NowPage = 1
        showtable(0)
    End Sub

    ''' <summary>
    ''' Up and Down start from the label's page and leave range checks to showtable; from "1/5", Up
    ''' gives 0, which becomes 1.
    ''' </summary>
    Protected Sub LinkButtonUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButtonUp.Click
        NowPage = GetMypage() - 1
        showtable(0)
    End Sub

    Protected Sub LinkButtonDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButtonDown.Click
        NowPage = GetMypage() + 1
        showtable(0)
    End Sub

    ''' <summary>
    ''' Passing 1 makes showtable set NowPage to the freshly computed AllPage.
    ''' </summary>
    Protected Sub LinkButtonTail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButtonTail.Click
        showtable(1)
    End Sub

    Protected Sub TextBoxGoTo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' TryParse leaves 0 on failure, so text such as abc falls back to the current page. A
        ' number past the end, such as 99 with 5 pages, is clamped to 5 by showtable.
        If Not Integer.TryParse(TextBoxGoTo.Text, NowPage) Then NowPage = GetMypage()
        showtable(0)
    End Sub

    ''' <summary>
    ''' Relies on the label holding the "page/pages" text written by showtable; CType throws if the
    ''' part before the slash is not numeric.
    ''' </summary>
    Public Function GetMypage() As Integer
        Dim pages, pages1 As String
        pages = Me.LabelNowAllPage.Text
        pages1 = Split(pages, "/")(0)
        GetMypage = CType(pages1, Integer)
    End Function

    ''' <summary>
    ''' The argument is an untyped Object, so the comparison with True is resolved at run time; any
    ''' value not equal to True yields the second label.
    ''' </summary>
    Protected Function Gety_lx(ByVal i) As String
        If i = True Then
            Return "收费"
        End If
        Return "免费"
    End Function

    Protected Function Gety_zx(ByVal i) As String
        If i = True Then
            Return "<font color='#0000FF'>在线</font>"
        End If
        Return "离线"
    End Function


    ''' <summary>
    ''' Counts whole minutes from the value to now and picks a unit by range: at most 60 shows
    ''' minutes, up to 1440 hours, up to 43200 days, up to 525600 thirty-day months, then years.
    ''' Math.Round rounds halves to even, so 90 minutes shows 2 hours and 150 minutes also shows 2.
    ''' A future date gives a negative count and falls to the minutes branch.
    ''' </summary>
    Protected Function Gety_jubing(ByVal i) As String
        If IsDate(i) Then
            Dim mins As Long = DateDiff("n", i, Now())
            If mins > 60 And mins <= (60 * 24) Then
                Return "<font color='#FF0000'>" & Math.Round(mins / 60, 0) & " 小时</font>"
            End If
            If mins > (60 * 24) And mins <= (60 * 24 * 30) Then
                Return "<font color='#FF0000'>" & Math.Round(mins / (60 * 24), 0) & " 天</font>"
            End If
            If mins > (60 * 24 * 30) And mins <= (60 * 24 * 365) Then
                Return "<font color='#FF0000'>" & Math.Round(mins / (60 * 24 * 30), 0) & " 月</font>"
            End If
            If mins > (60 * 24 * 365) Then
                Return "<font color='#FF0000'>" & Math.Round(mins / (60 * 24 * 365), 0) & " 年</font>"
            End If
            Return "<font color='#0000FF'>" & mins & " 分钟</font>"
        End If
        Return "无记录"
    End Function

    ''' <summary>
    ''' Only "1" and "2" have their own labels; 3 or any other value falls to the last label. These
    ''' match the y_zt values 1, 2 and 3 written by the action handlers.
    ''' </summary>
    Protected Function Gety_zt(ByVal i) As String
        If i = "1" Then
            Return "正常"
        End If
        If i = "2" Then
            Return "<font color='#0000FF'>锁定</font>"
        End If
        Return "<font color='#FF0000'>深锁</font>"
    End Function

    ''' <summary>
    ''' Changing the sort order resets to page 1, since the old page position no longer matches the
    ''' new ordering.
    ''' </summary>
    Protected Sub CheckBoxpl2_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        NowPage = 1
        showtable(0)
    End Sub

    ''' <summary>
    ''' Applies one action to each checked row on the current page. Each statement ends in "y_id="
    ''' so the row id can be appended, and below level 1 an AllowRjList condition is added after the
    ''' id.
    ''' </summary>
    Protected Sub Buttonzhix_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Buttonzhix.Click
        Dim dropv As String = m_dbo.GetTrueStr(Me.DropDownListxzcz.SelectedValue)
        Dim sql As String = ""
        Dim loginfo As String = ""
        Select Case dropv
            Case "1"
                sql = "delete From [yhb] where y_id="
                loginfo = "会员列表,删除选中数据"
            Case "2"
                ' The day count must pass IsInteger; negative values are allowed, as the prompt
                ' says, and are added to y_dq the same way as positive ones.
                Dim kj As String = m_dbo.GetTrueStr(Me.TextBoxshuzhi.Text)
                If kj = "" Or Not m_dbo.IsInteger(Me.TextBoxshuzhi.Text) Then
                    m_dbo.LogoAlert(Me.Page, "请在输入框中输入需要追加的天数,追减请写负数.")
                    m_dbo.LogoBack(Me.Page)
                    Exit Sub
                End If
                sql = "update [yhb] Set y_dq=y_dq+" & m_dbo.GetTrueStr(Me.TextBoxshuzhi.Text) & " where y_id="
                loginfo = "会员列表,追加选中数据"
            Case "3"
                sql = "update [yhb] Set y_zt=2 where y_id="
                loginfo = "会员列表,锁定选中数据"
            Case "4"
                sql = "update [yhb] Set y_zt=3 where y_id="
                loginfo = "会员列表,深锁选中数据"
            Case "5"
                sql = "update [yhb] Set y_zt=1 where y_id="
                loginfo = "会员列表,解锁选中数据"
            Case "6"
                sql = "update [yhb] Set y_jqm='' where y_id="
                loginfo = "会员列表,解绑选中数据"
            Case "7"
                sql = "update [yhb] Set y_pl=0 where y_id="
                loginfo = "会员列表,频率清零选中数据"
            Case Else
                m_dbo.LogoAlert(Me.Page, "请选择操作方式.")
                m_dbo.LogoBack(Me.Page)
                Exit Sub
        End Select
        If sql = "" Then
            m_dbo.LogoAlert(Me.Page, "请选择操作方式.")
            m_dbo.LogoBack(Me.Page)
            Exit Sub
        End If
        Dim add As String = ""
        If m_dbo.GetAdminDj <> 1 Then
            add = " and " & m_dbo.AllowRjList("y_ssrj", "")
        End If
        Dim j As Integer = 0
        Dim i As Integer
        Dim m_dbo1 As New torvelin.dbonet.DbHelper
        j = 0
        m_dbo1.UseDatabase()
        m_dbo1.Open()
        ' Each repeater item must contain a HiddenField hidId and a CheckBox chkId. The id is
        ' converted to Integer before concatenation, so a non-numeric hidden value throws at that
        ' row, after earlier rows have been executed.
        For i = 0 To (rptList.Items.Count - 1)
            Dim hIdV As Integer = Convert.ToInt32(CType(rptList.Items(i).FindControl("hidId"), HiddenField).Value)
            Dim chk As CheckBox = CType(rptList.Items(i).FindControl("chkId"), CheckBox)
            If chk.Checked Then
                m_dbo1.Execute(sql & hIdV & add)
                j += 1
            End If
        Next
        m_dbo1.Close()
        ' j counts checked rows that had a statement sent, not rows the database reported as
        ' changed; with nothing checked, nothing runs and no log entry is written.
        If j > 0 Then
            m_dbo.Log(ac, "", loginfo & ":" & j & "个")
            m_dbo.LogoAlert(Me.Page, loginfo & ":" & j & "个.")
        Else
            m_dbo.LogoAlert(Me.Page, "至少选择一项.")
        End If
        m_dbo.LogoBack(Me.Page)
    End Sub

    ''' <summary>
    ''' Acts on every row matching a filter, not on the checked rows. The software dropdown and
    ''' DropDownList2 supply the filters, and TextBoxqjcz holds either a day count or a y_ssdl value
    ''' depending on the action. Every path, including Case Else, ends at LogoBack unless it exits
    ''' early.
    ''' </summary>
    Protected Sub Buttonzxqj_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Buttonzxqj.Click
        Dim dropv As String = m_dbo.GetTrueStr(Me.DropDownListqjcz.SelectedValue)
        Dim rj As String = m_dbo.GetTrueStr(Me.DropDownListrj.SelectedValue)
        Select Case dropv
            Case "1"
                If Not m_dbo.IsInteger(Me.TextBoxqjcz.Text) Then
                    m_dbo.LogoAlert(Me.Page, "请在输入框中输入需要追加的天数,追减请写负数.")
                    m_dbo.LogoBack(Me.Page)
                    Exit Sub
                End If
                ' Unlike getSql, this filter ignores the search box and passes an empty column
                ' name to AllowRjList.
                Dim strWhere As String = ""

                If m_dbo.GetAdminDj <> 1 Then
                    If strWhere = "" Then
                        strWhere = m_dbo.AllowRjList("", rj)
                    Else
                        strWhere = m_dbo.AllowRjList("", rj) & " and " & strWhere
                    End If
                Else
                    If rj <> "" Then
                        If strWhere = "" Then
                            strWhere = "y_ssrj='" & rj & "'"
                        Else
                            strWhere = "y_ssrj='" & rj & "' and " & strWhere
                        End If
                    End If
                End If

                Dim dropValue As String = m_dbo.GetTrueStr(Me.DropDownList2.SelectedValue)
                Select Case dropValue
                    Case "1"
                        If strWhere <> "" Then
                            strWhere = strWhere & " and y_zx=1"
                        End If
                        If strWhere = "" Then
                            strWhere = "y_zx=1"
                        End If
                    Case "2"
                        If strWhere <> "" Then
                            strWhere = strWhere & " and y_zx=0"
                        End If
                        If strWhere = "" Then
                            strWhere = "y_zx=0"
                        End If
                    Case "3"
                        If strWhere <> "" Then
                            strWhere = strWhere & " and y_lx=0"
                        End If
                        If strWhere = "" Then
                            strWhere = "y_lx=0"
                        End If
                    Case "4"
                        If strWhere <> "" Then
                            strWhere = strWhere & " and y_lx=1"
                        End If
                        If strWhere = "" Then
                            strWhere = "y_lx=1"
                        End If
                    Case "5"
                        If strWhere <> "" Then
                            strWhere = strWhere & " and getdate()>y_dq"
                        End If
                        If strWhere = "" Then
                            strWhere = "getdate()>y_dq"
                        End If
                    Case "6"
                        If strWhere <> "" Then
                            strWhere = strWhere & " and y_dq>getdate()"
                        End If
                        If strWhere = "" Then
                            strWhere = "y_dq>getdate()"
                        End If
                    Case "7"
                        If strWhere <> "" Then
                            strWhere = strWhere & " and y_zt=1"
                        End If
                        If strWhere = "" Then
                            strWhere = "y_zt=1"
                        End If
                    Case "8"
                        If strWhere <> "" Then
                            strWhere = strWhere & " and y_zt<>1"
                        End If
                        If strWhere = "" Then
                            strWhere = "y_zt<>1"
                        End If
                End Select

                ' When no condition was built (an admin with no software and no status filter),
                ' the update has no where clause and changes every row.
                If strWhere <> "" Then
                    strWhere = " where " & strWhere
                End If
                Dim m_dbo1 As New torvelin.dbonet.DbHelper
                m_dbo1.UseDatabase()
                m_dbo1.Open()
                m_dbo1.Execute("update [yhb] Set y_dq=y_dq+" & m_dbo.GetTrueStr(Me.TextBoxqjcz.Text) & strWhere)
                m_dbo1.Close()
                m_dbo.Log(ac, rj, "会员列表,用户类型:" & m_dbo.GetTrueStr(Me.DropDownList2.SelectedItem.Text) & ",追加[" & m_dbo.GetTrueStr(Me.TextBoxqjcz.Text) & "]天时间")
                m_dbo.LogoAlert(Me.Page, "所属软件:" & rj & ",用户类型:" & m_dbo.GetTrueStr(Me.DropDownList2.SelectedItem.Text) & ",成功追加[" & m_dbo.GetTrueStr(Me.TextBoxqjcz.Text) & "]天时间.")
            Case "2"
                ' Actions 2 to 4 differ only in the y_zt value written. For an admin with empty
                ' text and no software selected, l stays empty and the update reaches every row.
                Dim l As String = ""
                If m_dbo.GetTrueStr(Me.TextBoxqjcz.Text) <> "" Then
                    If l = "" Then
                        l = "y_ssdl='" & m_dbo.GetTrueStr(Me.TextBoxqjcz.Text) & "'"
                    Else
                        l = "y_ssdl='" & m_dbo.GetTrueStr(Me.TextBoxqjcz.Text) & "' and " & l
                    End If
                End If
                If m_dbo.GetAdminDj <> 1 Then
                    If l = "" Then
                        l = m_dbo.AllowRjList("", rj)
                    Else
                        l = m_dbo.AllowRjList("", rj) & " and " & l
                    End If
                Else
                    If rj <> "" Then
                        If l = "" Then
                            l = "y_ssrj='" & rj & "'"
                        Else
                            l = "y_ssrj='" & rj & "' and " & l
                        End If
                    End If
                End If
                If l <> "" Then
                    l = " where " & l
                End If
                Dim m_dbo1 As New torvelin.dbonet.DbHelper
                m_dbo1.UseDatabase()
                m_dbo1.Open()
                m_dbo1.Execute("update [yhb] Set y_zt=2 " & l)
                m_dbo1.Close()
                m_dbo.Log(ac, rj, "会员列表,锁定代理账号为[" & m_dbo.GetTrueStr(Me.TextBoxqjcz.Text) & "]的所有会员")
                m_dbo.LogoAlert(Me.Page, "成功锁定代理账号为[" & m_dbo.GetTrueStr(Me.TextBoxqjcz.Text) & "],所属软件为[" & rj & "]的所有会员.")
            Case "3"
                Dim l As String = ""
                If m_dbo.GetTrueStr(Me.TextBoxqjcz.Text) <> "" Then
                    If l = "" Then
                        l = "y_ssdl='" & m_dbo.GetTrueStr(Me.TextBoxqjcz.Text) & "'"
                    Else
                        l = "y_ssdl='" & m_dbo.GetTrueStr(Me.TextBoxqjcz.Text) & "' and " & l
                    End If
                End If
                If m_dbo.GetAdminDj <> 1 Then
                    If l = "" Then
                        l = m_dbo.AllowRjList("", rj)
                    Else
                        l = m_dbo.AllowRjList("", rj) & " and " & l
                    End If
                Else
                    If rj <> "" Then
                        If l = "" Then
                            l = "y_ssrj='" & rj & "'"
                        Else
                            l = "y_ssrj='" & rj & "' and " & l
                        End If
                    End If
                End If
                If l <> "" Then
                    l = " where " & l
                End If
                Dim m_dbo1 As New torvelin.dbonet.DbHelper
                m_dbo1.UseDatabase()
                m_dbo1.Open()
                m_dbo1.Execute("update [yhb] Set y_zt=3 " & l)
                m_dbo1.Close()
                m_dbo.Log(ac, rj, "会员列表,深锁代理账号为[" & m_dbo.GetTrueStr(Me.TextBoxqjcz.Text) & "]的所有会员")
                m_dbo.LogoAlert(Me.Page, "成功深锁代理账号为[" & m_dbo.GetTrueStr(Me.TextBoxqjcz.Text) & "],所属软件为[" & rj & "]的所有会员.")
            Case "4"
                Dim l As String = ""
                If m_dbo.GetTrueStr(Me.TextBoxqjcz.Text) <> "" Then
                    If l = "" Then
                        l = "y_ssdl='" & m_dbo.GetTrueStr(Me.TextBoxqjcz.Text) & "'"
                    Else
                        l = "y_ssdl='" & m_dbo.GetTrueStr(Me.TextBoxqjcz.Text) & "' and " & l
                    End If
                End If
                If m_dbo.GetAdminDj <> 1 Then
                    If l = "" Then
                        l = m_dbo.AllowRjList("", rj)
                    Else
                        l = m_dbo.AllowRjList("", rj) & " and " & l
                    End If
                Else
                    If rj <> "" Then
                        If l = "" Then
                            l = "y_ssrj='" & rj & "'"
                        Else
                            l = "y_ssrj='" & rj & "' and " & l
                        End If
                    End If
                End If
                If l <> "" Then
                    l = " where " & l
                End If
                Dim m_dbo1 As New torvelin.dbonet.DbHelper
                m_dbo1.UseDatabase()
                m_dbo1.Open()
                m_dbo1.Execute("update [yhb] Set y_zt=1 " & l)
                m_dbo1.Close()
                m_dbo.Log(ac, rj, "会员列表,解锁代理账号为[" & m_dbo.GetTrueStr(Me.TextBoxqjcz.Text) & "]的所有会员")
                m_dbo.LogoAlert(Me.Page, "成功解锁代理账号为[" & m_dbo.GetTrueStr(Me.TextBoxqjcz.Text) & "],所属软件为[" & rj & "]的所有会员.")
            Case "5"
                ' Action 5 requires a chosen software and an AllowRj check for every level. Its
                ' condition uses only y_ssrj, so below level 1 no AllowRjList clause is added.
                If rj = "" Then
                    m_dbo.LogoAlert(Me.Page, "请选择需要解绑的软件.")
                    m_dbo.LogoBack(Me.Page)
                    Exit Sub
                End If
                If Not m_dbo.AllowRj(rj) Then
                    m_dbo.LogoAlert(Me.Page, "无权限操作此软件.")
                    m_dbo.LogoBack(Me.Page)
                    Exit Sub
                End If
                Dim m_dbo1 As New dbonet.DbHelper
                m_dbo1.UseDatabase()
                m_dbo1.Open()
                m_dbo1.Execute("update [yhb] Set y_jqm='' where y_ssrj='" & rj & "'")
                m_dbo1.Close()
                m_dbo.Log(ac, rj, "会员列表,解绑此识别码的所有会员")
                m_dbo.LogoAlert(Me.Page, "成功解绑所属软件为[" & rj & "]的所有会员.")
            Case "6"
                ' Clearing y_pl uses only the software filter; an admin with nothing selected
                ' clears it on all rows.
                Dim l As String = ""
                If m_dbo.GetAdminDj <> 1 Then
                    If l = "" Then
                        l = m_dbo.AllowRjList("", rj)
                    Else
                        l = m_dbo.AllowRjList("", rj) & " and " & l
                    End If
                Else
                    If rj <> "" Then
                        If l = "" Then
                            l = "y_ssrj='" & rj & "'"
                        Else
                            l = "y_ssrj='" & rj & "' and " & l
                        End If
                    End If
                End If
                If l <> "" Then
                    l = " where " & l
                End If
                Dim m_dbo1 As New dbonet.DbHelper
                m_dbo1.UseDatabase()
                m_dbo1.Open()
                m_dbo1.Execute("update [yhb] Set y_pl=0" & l)
                m_dbo1.Close()
                m_dbo.Log(ac, rj, "会员列表,频率清零")
                m_dbo.LogoAlert(Me.Page, "成功清零所属软件为[" & rj & "]的所有会员的频率.")
            ' The delete combines agent text, software and the DropDownList2 filter; an admin with
            ' all three empty produces no where clause and deletes every row.
            Case "7"
                Dim selLogin As String = m_dbo.GetTrueStr(Me.TextBoxqjcz.Text)
                Dim l As String = ""
                If selLogin <> "" Then
                    If l = "" Then
                        l = "y_ssdl='" & selLogin & "'"
                    Else
                        l = "y_ssdl='" & selLogin & "' and " & l
                    End If
                End If
                If m_dbo.GetAdminDj <> 1 Then
                    If l = "" Then
                        l = m_dbo.AllowRjList("", rj)
                    Else
                        l = m_dbo.AllowRjList("", rj) & " and " & l
                    End If
                Else
                    If rj <> "" Then
                        If l = "" Then
                            l = "y_ssrj='" & rj & "'"
                        Else
                            l = "y_ssrj='" & rj & "' and " & l
                        End If
                    End If
                End If
                Dim dropValue As String = Me.DropDownList2.SelectedValue
                Select Case dropValue
                    Case "1"
                        If l <> "" Then
                            l = l & " and y_zx=1"
                        End If
                        If l = "" Then
                            l = "y_zx=1"
                        End If
                    Case "2"
                        If l <> "" Then
                            l = l & " and y_zx=0"
                        End If
                        If l = "" Then
                            l = "y_zx=0"
                        End If
                    Case "3"
                        If l <> "" Then
                            l = l & " and y_lx=0"
                        End If
                        If l = "" Then
                            l = "y_lx=0"
                        End If
                    Case "4"
                        If l <> "" Then
                            l = l & " and y_lx=1"
                        End If
                        If l = "" Then
                            l = "y_lx=1"
                        End If
                    Case "5"
                        If l <> "" Then
                            l = l & " and getdate()>y_dq"
                        End If
                        If l = "" Then
                            l = "getdate()>y_dq"
                        End If
                    Case "6"
                        If l <> "" Then
                            l = l & " and y_dq>getdate()"
                        End If
                        If l = "" Then
                            l = "y_dq>getdate()"
                        End If
                    Case "7"
                        If l <> "" Then
                            l = l & " and y_zt=1"
                        End If
                        If l = "" Then
                            l = "y_zt=1"
                        End If
                    Case "8"
                        If l <> "" Then
                            l = l & " and y_zt<>1"
                        End If
                        If l = "" Then
                            l = "y_zt<>1"
                        End If
                End Select

                If l <> "" Then
                    l = " where " & l
                End If
                Dim m_dbo1 As New dbonet.DbHelper
                m_dbo1.UseDatabase()
                m_dbo1.Open()
                m_dbo1.Execute("delete From [yhb] " & l)
                m_dbo1.Close()
                m_dbo.Log(ac, rj, "会员列表,删除类型为[" & Me.DropDownList2.SelectedItem.Text & "],所属代理为[" & selLogin & "]的会员")
                m_dbo.LogoAlert(Me.Page, "成功删除所属软件为[" & rj & "],类型为[" & Me.DropDownList2.SelectedItem.Text & "],所属代理为[" & selLogin & "]的会员.")
            ' The unfiltered full delete is refused for any level other than 1.
            Case "8"
                If m_dbo.GetAdminDj <> 1 Then
                    m_dbo.LogoAlert(Me.Page, "无权限执行此操作.")
                    m_dbo.LogoBack(Me.Page)
                    Exit Sub
                Else
                    Dim m_dbo1 As New dbonet.DbHelper
                    m_dbo1.UseDatabase()
                    m_dbo1.Open()
                    m_dbo1.Execute("delete From [yhb]")
                    m_dbo1.Close()
                    m_dbo.Log(ac, "", "会员列表,清空所有软件的全部会员")
                    m_dbo.LogoAlert(Me.Page, "成功清空所有软件的全部会员.")
                End If
            Case Else
                m_dbo.LogoAlert(Me.Page, "请选择操作方式.")
        End Select
        m_dbo.LogoBack(Me.Page)
    End Sub
End Class
