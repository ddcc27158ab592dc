Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Partial Public Class Tryclass
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' objcmclass serves settings, the login, quoting, rights, messages and the log. Every query
    ''' below builds its own CommonClass, opens it with connect then openall, and closes it when
    ''' done.
    ''' </summary>
    Dim objcmclass As New dbonet.CommonClass
    Dim manager_id As String
    ''' <summary>
    ''' The page size is read from the PageSize setting each time the page object is built, which is
    ''' once per request. CInt throws if the setting is not a number.
    ''' </summary>
    Dim page_Size As Integer = CInt(objcmclass.GetConfigString("PageSize"))
    Dim rs_count As Integer
    ''' <summary>
    ''' nowpage starts at 0 on each request. Each handler sets it before calling PageLoaddata, which
    ''' then moves it into range.
    ''' </summary>
    Dim nowpage As Integer
    Dim allpage As Integer

    Protected Sub Tryclass_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' manager_id is read again on every request, because DropDownListLoad and the delete log
        ' both use it.
        manager_id = objcmclass.CheckManagerCookies(Page)

        If Not IsPostBack Then
            ' The list must be bound before PageLoaddata runs, because sqlcxData reads
            ' DropDownListrj.SelectedValue.
            DropDownListLoad()
            PageLoaddata(0)
        End If
    End Sub

    ''' <summary>
    ''' A GoTopage of 1 jumps to the last page; any other value keeps the nowpage the caller set.
    ''' allpage is CheckPage of a Double, for example 45 rows / 20 = 2.25.
    ''' </summary>
    Private Sub PageLoaddata(ByVal GoTopage As Integer)
        rs_count = sqlGetCount()
        LabelAllRs.Text = rs_count
        LabelPageSize.Text = page_Size
        allpage = objcmclass.CheckPage(rs_count / page_Size)

        Select Case GoTopage
            Case 1
                nowpage = allpage
        End Select

        ' The value is clamped into range: a nowpage of 0 becomes 1, and 5 with allpage 3 becomes
        ' 3. A value raised to 1 is not checked against allpage, so an allpage of 0 still yields
        ' page 1.
        If nowpage < 1 Then
            nowpage = 1
        Else
            If nowpage > allpage Then
                nowpage = allpage
            End If
        End If

        ' This label is the only place the current page survives to the next postback; GetNowPage
        ' reads it back.
        LabelNowAllPage.Text = nowpage & "/" & allpage
        '获取数值
        Dim TempTable As DataTable = ButtonLoaddata(nowpage, page_Size)
        rptList.DataSource = TempTable
        rptList.DataBind()

    End Sub

    ''' <summary>
    ''' sqlGetCount counts s_id in sylb under the same sqlcxData filter as ButtonLoaddata, so the
    ''' total and the listed page agree. It returns 0 when the reader is Nothing.
    ''' </summary>
    Private Function sqlGetCount() As Integer
        Dim rtn As Integer = 0
        Dim sql As String = ""

        Dim objcmclass1 As New dbonet.CommonClass
        objcmclass1.connect()
        objcmclass1.openall()

        sql = sqlcxData()

        ' sqlcxData returns a condition without the WHERE keyword, and it can be empty. That
        ' happens at level 1 when no software, no search text and no date limit are chosen.
        If sql <> "" Then
            sql = "where " & sql

        End If

        Dim RsCount As SqlDataReader = objcmclass1.getrs("select count(s_id) as zongshu from [sylb] " & sql)
        If IsNothing(RsCount) Then
            objcmclass1.close()
            Return 0
        Else
            If RsCount.Read Then
                ' The trimmed text is assigned to an Integer, so VB converts it implicitly.
                rtn = RsCount("zongshu").ToString().Trim()
            End If
        End If

        objcmclass1.close()
        RsCount.Close()
        RsCount.Dispose()
        Return rtn
    End Function

    ''' <summary>
    ''' dangqian is the page number and jilu the page size. GetCommSql takes the size before the
    ''' page number, with s_id as the key. A copy of the table is returned so that ds1 can be
    ''' dropped.
    ''' </summary>
    Private Function ButtonLoaddata(ByVal dangqian As Integer, ByVal jilu As Integer) As DataTable
        Dim objcmclass1 As New dbonet.CommonClass
        Dim sql As String = ""

        sql = objcmclass1.GetCommSql("[sylb]", sqlcxData, "s_id", jilu, dangqian)
        '获取数据
        objcmclass1.connect()
        objcmclass1.openall()
        Dim ds1 As DataSet = objcmclass1.getds(sql)
        objcmclass1.close()

        Return ds1.Tables(0).Copy
    End Function

    ''' <summary>
    ''' The filter is built in three parts. First the search text is matched in four columns, then
    ''' the software condition is added in front, then a date limit is added at the end. For
    ''' example, at level 1 with software ABC, no search text and an empty date choice, the result
    ''' is s_ssrj='ABC' and DATEDIFF(DD,s_zhsysj,getdate())=0.
    ''' </summary>
    Public Function sqlcxData() As String
        Dim sql As String = ""
        If ttbSearch.Text <> "" Then
            ' The four LIKE tests are kept in one parenthesised OR group, so the AND conditions
            ' joined later apply to the whole group.
            sql &= " (s_jqm like '%" & objcmclass.CheckSql(ttbSearch.Text) & "%' or "
            sql &= "s_ip like '%" & objcmclass.CheckSql(ttbSearch.Text) & "%' or "
            sql &= "s_jsjm like '%" & objcmclass.CheckSql(ttbSearch.Text) & "%' or "
            sql &= "s_mac like '%" & objcmclass.CheckSql(ttbSearch.Text) & "%')"
        End If

        ' Below level 1, WhereSql builds the software condition even when the selection is the
        ' empty "all" entry. Level 1 adds a condition only when a code is chosen.
        If objcmclass.GetLevel <> 1 Then
            If sql = "" Then
                sql &= objcmclass.WhereSql("s_ssrj", objcmclass.CheckSql(DropDownListrj.SelectedValue))
            Else
                sql = objcmclass.WhereSql("s_ssrj", objcmclass.CheckSql(DropDownListrj.SelectedValue)) & " and " & sql
            End If
        Else
            If DropDownListrj.SelectedValue <> "" Then
                If sql = "" Then
                    sql &= "s_ssrj='" & objcmclass.CheckSql(DropDownListrj.SelectedValue) & "'"
                Else
                    sql = "s_ssrj='" & objcmclass.CheckSql(DropDownListrj.SelectedValue) & "' and " & sql
                End If
            End If
        End If

        ' An empty choice means today (difference 0) and "1" means the previous day; any other
        ' value adds no date limit. The paired Ifs act as if/else: once the first one appends, sql
        ' is no longer empty, so the second is skipped.
        If DropDownListsj.SelectedValue = "" Then
            If sql <> "" Then
                sql &= " and DATEDIFF(DD,s_zhsysj,getdate())=0"
            End If
            If sql = "" Then
                sql &= "DATEDIFF(DD,s_zhsysj,getdate())=0"
            End If
        Else
            If DropDownListsj.SelectedValue = "1" Then
                If sql <> "" Then
                    sql &= " and DATEDIFF(DD,s_zhsysj,getdate())=1"
                End If
                If sql = "" Then
                    sql &= "DATEDIFF(DD,s_zhsysj,getdate())=1"
                End If
            End If

        End If
        Return sql
    End Function

    Protected Sub DropDownList1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' A new selection sends nowpage 0, which PageLoaddata raises to page 1.
        PageLoaddata(0)
    End Sub

    Private Sub DropDownListLoad()
        Dim objcmclass1 As New dbonet.CommonClass
        objcmclass1.connect()
        objcmclass1.openall()
        Dim sql As String = ""

        If objcmclass.GetLevel <> 1 Then
            ' Single quotes in manager_id are doubled before it is placed inside the literal.
            sql = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] where r_sszz='" & Replace(manager_id, "'", "''") & "' order by r_id desc"
        Else
            sql = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] order by r_id desc"
        End If

        Dim ds As DataSet = objcmclass1.getds(sql)
        Dim dr As DataRow = Nothing

        ' The extra row with an empty r_sbm is appended after the software rows. It is then
        ' selected, so the first view shows every software the account may see.
        dr = ds.Tables(0).NewRow()
        dr("f") = "全部软件"
        dr("r_sbm") = ""
        ds.Tables(0).Rows.Add(dr)
        ' AcceptChanges marks the added row as unchanged; binding lists it either way.
        ds.Tables(0).AcceptChanges()

        DropDownListrj.DataTextField = "f"
        DropDownListrj.DataValueField = "r_sbm"
        DropDownListrj.DataSource = ds
        DropDownListrj.DataBind()
        DropDownListrj.SelectedValue = ""

        objcmclass1.close()
        ds.Clear()
        ds.Dispose()
    End Sub

    Protected Sub rptList_ItemCommand(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptList.ItemCommand

    End Sub

    Protected Sub ButtonttbSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonttbSearch.Click
        PageLoaddata(0)
    End Sub

    Protected Sub LinkButtonFirst_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonFirst.Click
        ' The First, Up and Down handlers only set nowpage and leave the range check to
        ' PageLoaddata. Up from page 1 gives 0, which becomes 1, and Down past the end becomes
        ' allpage.
        nowpage = 1
        PageLoaddata(0)
    End Sub
    Protected Sub LinkButtonUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonUp.Click
        nowpage = GetNowPage() - 1
        PageLoaddata(0)
    End Sub
    Protected Sub LinkButtonDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonDown.Click
        nowpage = GetNowPage() + 1
        PageLoaddata(0)
    End Sub
    Protected Sub LinkButtonTail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonTail.Click
        ' Passing 1 makes PageLoaddata set nowpage to allpage itself.
        PageLoaddata(1)
    End Sub
    Protected Sub TextBoxGoTo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Text that does not parse as an integer keeps the current page.
        If Not Integer.TryParse(TextBoxGoTo.Text, nowpage) Then nowpage = GetNowPage()
        PageLoaddata(0)
    End Sub
    Public Function GetNowPage() As Integer
        Dim NowPageArray As String() = Split(LabelNowAllPage.Text, "/")
        ' The text before "/" is the page number. CInt throws if the label does not start with a
        ' number.
        Return CInt(NowPageArray(0))
    End Function
    Protected Sub Buttonzhix_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Buttonzhix.Click
        ' The selected action decides what happens. "1" deletes the checked rows, "2" deletes
        ' every row of the code typed in TextBoxshuzhi after a rights check, and "3" empties sylb
        ' but is allowed only at level 1. Any other value just shows a message.
        Dim czfs As String = objcmclass.CheckSql(DropDownListcz.SelectedValue)
        If czfs = "1" Then

            Dim sql As String = ""
            ' Below level 1, each delete gets " and " plus WhereSql("s_ssrj", "") appended, which
            ' adds the account's software condition to every row id.
            If objcmclass.GetLevel <> 1 Then
                sql = " and " & objcmclass.WhereSql("s_ssrj", "")
            End If

            Dim objcmclass1 As New dbonet.CommonClass

            '循环删除
            Dim Delcount As Integer = 0

            objcmclass1.connect()
            objcmclass1.openall()

            Dim ke As Integer
            For ke = 0 To rptList.Items.Count - 1
                ' Each repeater item carries its s_id in hidId and its tick box in chkId.
                ' Convert.ToInt32 throws if the hidden value is not a number.
                Dim drid As Integer = Convert.ToInt32(CType(rptList.Items(ke).FindControl("hidId"), HiddenField).Value)
                Dim chkid As CheckBox = CType(rptList.Items(ke).FindControl("chkId"), CheckBox)
                If chkid.Checked Then
                    objcmclass1.delete("delete From [sylb] where s_id=" & drid & sql)
                    ' Delcount counts ticked rows; the number that delete returns is not used.
                    Delcount = Delcount + 1
                End If
            Next
            objcmclass1.close()

            If Delcount > 0 Then
                objcmclass.AdminsLog(manager_id, "", "试用列表,删除选中数据:" & Delcount & "个")
                objcmclass.showmsg(Page, "成功删除选中数据:" & Delcount & "个")
            Else
                objcmclass.showmsg(Page, "至少选择一项.")
            End If
        ElseIf czfs = "2" Then

            ' The code is quoted with CheckSql before the empty test. An empty code shows a
            ' message, reloads the page and stops.
            If objcmclass.CheckSql(TextBoxshuzhi.Text) = "" Then
                objcmclass.showmsg(Page, "请在输入框中输入软件识别码.")
                objcmclass.goback(Page)
                Exit Sub
            End If

            If objcmclass.RjQuanxian(objcmclass.CheckSql(TextBoxshuzhi.Text)) = False Then
                objcmclass.showmsg(Page, "无权限操作此软件.")
                objcmclass.goback(Page)
                Exit Sub
            End If

            Dim objcmclass1 As New dbonet.CommonClass
            objcmclass1.connect()
            objcmclass1.openall()
            objcmclass1.delete("delete From [sylb] where s_ssrj='" & objcmclass.CheckSql(TextBoxshuzhi.Text) & "'")
            objcmclass1.close()
            objcmclass.AdminsLog(manager_id, objcmclass.CheckSql(TextBoxshuzhi.Text), "试用列表,删除此识别码所有记录")
            objcmclass.showmsg(Page, "成功删除软件识别码为[" & objcmclass.CheckSql(TextBoxshuzhi.Text) & "]的所有试用记录.")
        ElseIf czfs = "3" Then
            If objcmclass.GetLevel <> 1 Then
                objcmclass.showmsg(Page, "无权限执行此操作.")
                objcmclass.goback(Page)
                Exit Sub
            End If
            Dim objcmclass1 As New dbonet.CommonClass
            objcmclass1.connect()
            objcmclass1.openall()
            objcmclass1.delete("delete From [sylb]")
            objcmclass1.close()
            objcmclass.AdminsLog(manager_id, "", "试用列表,清空所有软件的全部试用记录")
            objcmclass.showmsg(Page, "成功清空所有软件的全部试用记录.")
        Else
            objcmclass.showmsg(Page, "请选择操作方式.")
        End If
        ' Every branch that reaches this line ends with a reload; the early exits above call
        ' goback themselves before leaving.
        objcmclass.goback(Page)
    End Sub

End Class
