Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports torvelin.dbonet.DbAccess

Partial Public Class Aloglist
    Inherits System.Web.UI.Page
    Dim db As New torvelin.dbonet.DbAccess()
    Dim MangeName As String
    Dim pageSize As Integer = db.get_xtbz("PageSize")
    ''' <summary>
    ''' Page fields are rebuilt on every request, so NowPage starts at 0 and is recovered from the
    ''' "current/total" text in LabelNowAllPage through NowPageadd before each paging move.
    ''' </summary>
    Dim NowPage As Integer
    Dim AllRs As Integer
    Dim AllPage As Integer

    Protected Sub Aloglist_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Load runs before postback event handlers, so MangeName is always set before WhereSQLit,
        ' ShowDropDownListrj or Buttonzhix read it.
        MangeName = db.GetPageName(Page)

        ' The software list is filled only on the first request and then kept by the control
        ' across postbacks, which preserves the user's selection.
        If Not IsPostBack Then
            ShowDropDownListrj()

            ShowOplog(0)
        End If
    End Sub

    ''' <summary>
    ''' Counts matching rows, derives the page count, clamps NowPage into range, and binds one page
    ''' to rptList. A flag of 1 jumps to the last page. Because NowPage is 0 on a fresh request, a
    ''' call that does not set it first lands on page 1.
    ''' </summary>
    Private Sub ShowOplog(ByVal flag As Integer) '0停留 1跳转到末页

        AllRs = CountReCallnum()

        LabelAllRs.Text = AllRs
        LabelPageSize.Text = pageSize

        '计算总页数
        AllPage = db.Ints(AllRs / pageSize)
        If flag = 1 Then
            NowPage = AllPage
        End If

        ' Worked example: a request for page 9 when AllPage is 5 is clamped to 5, and a request
        ' for page 0 or below becomes 1.
        If NowPage < 1 Then
            NowPage = 1
        ElseIf NowPage > AllPage Then
            NowPage = AllPage
        End If

        ' This label is the only place the current page survives between requests; NowPageadd
        ' parses its part before the slash.
        LabelNowAllPage.Text = NowPage & "/" & AllPage

        Dim dt As DataTable = Getoplog(NowPage, pageSize)

        rptList.DataSource = dt
        rptList.DataBind()
    End Sub

    ''' <summary>
    ''' Returns the number of [adlog] rows that match the same filter used for paging. It returns 0
    ''' when no reader comes back or the reader yields no row.
    ''' </summary>
    Private Function CountReCallnum() As Integer
        Dim WhereSQL As String = ""
        Dim AllRs As Integer = 0
        Dim GetDataReader As SqlClient.SqlDataReader

        Dim mydata As New torvelin.dbonet.DbAccess()

        mydata.Open()
        mydata.StartTransaction()

        WhereSQL = WhereSQLit()
        If WhereSQL <> "" Then
            WhereSQL = "where " & WhereSQL
        End If

        GetDataReader = mydata.get_Reader("select count(d_id) as zongshu from [adlog] " & WhereSQL)

        If IsNothing(GetDataReader) Then
            mydata.Close()
            GetDataReader?.Close()
            GetDataReader?.Dispose()

            Return 0
        End If

        If GetDataReader.Read Then
            ' The count is read as trimmed text and converted to Integer implicitly on assignment.
            AllRs = GetDataReader.Item("zongshu").ToString.Trim
        End If
        mydata.Close()

        GetDataReader.Close()
        GetDataReader.Dispose()

        Return AllRs
    End Function

    ''' <summary>
    ''' Builds the paged query from the shared filter with d_id as the paging key, and returns a
    ''' copy of the first table so the result does not depend on the DataSet it came from.
    ''' </summary>
    Private Function Getoplog(ByVal PageNo As Integer, ByVal PageSize As Integer) As DataTable
        Dim mydata As New torvelin.dbonet.DbAccess()
        Dim strSQL As String = ""
        Dim eds As DataSet

        strSQL = mydata.SqlPaging("[adlog]", WhereSQLit(), "d_id", PageSize, PageNo)

        mydata.Open()
        mydata.StartTransaction()
        eds = mydata.Gds(strSQL)
        mydata.Close()

        Return eds.Tables(0).Copy()
    End Function

    ''' <summary>
    ''' Builds the WHERE body without the word "where", joining parts with "and". For example, with
    ''' search text "abc", a user whose pdzt is not 1, and no time choice, the result is
    ''' "(&lt;idRole clause&gt; or d_user='&lt;MangeName&gt;') and (d_ip like '%abc%' or ...) and
    ''' DATEDIFF(DD,d_time,getdate())=0".
    ''' </summary>
    Function WhereSQLit() As String
        Dim WhereSQL As String = ""

        ' One search term is matched as a substring against IP, user and remark at once.
        If ttbSearch.Text <> "" Then
            WhereSQL = " (d_ip like '%" & db.sqlit(ttbSearch.Text) & "%' or d_user like '%" & db.sqlit(ttbSearch.Text) & "%' or d_mark like '%" & db.sqlit(ttbSearch.Text) & "%')"
        End If

        ' When pdzt is not 1, the rows are always limited to the idRole clause for the selected
        ' software, or to rows logged by this account, whatever software is chosen.
        If Not (db.pdzt = 1) Then                                               '不是系统用户
            If WhereSQL = "" Then
                WhereSQL = "(" & db.idRole("d_ssrj", db.sqlit(DropDownListrj.SelectedValue)) & " or d_user='" & db.sqlit(MangeName) & "')"
            Else
                WhereSQL = "(" & db.idRole("d_ssrj", db.sqlit(DropDownListrj.SelectedValue)) & " or d_user='" & db.sqlit(MangeName) & "') and " & WhereSQL
            End If
        Else
            ' When pdzt is 1, an empty selection ("全部软件") applies no software filter, and any
            ' other value matches d_ssrj exactly.
            If Not (DropDownListrj.SelectedValue = "") Then
                If WhereSQL = "" Then
                    WhereSQL = "d_ssrj='" & db.sqlit(DropDownListrj.SelectedValue) & "'"
                Else
                    WhereSQL = "d_ssrj='" & db.sqlit(DropDownListrj.SelectedValue) & "' and " & WhereSQL
                End If
            End If
        End If


        ' An empty time choice limits rows to today (0 day boundaries back) and "1" limits them to
        ' yesterday. Any other value adds no date condition.
        If DropDownListsj.SelectedValue = "" Then
            If Not (WhereSQL = "") Then
                WhereSQL = WhereSQL & " and DATEDIFF(DD,d_time,getdate())=0"
            End If

            If WhereSQL = "" Then
                WhereSQL = "DATEDIFF(DD,d_time,getdate())=0"
            End If
        ElseIf DropDownListsj.SelectedValue = "1" Then
            If Not (WhereSQL = "") Then
                WhereSQL = WhereSQL & " and DATEDIFF(DD,d_time,getdate())=1"
            End If

            If WhereSQL = "" Then
                WhereSQL = "DATEDIFF(DD,d_time,getdate())=1"
            End If
        End If

        Return WhereSQL
    End Function

    ''' <summary>
    ''' Any filter change resets the view to page 1, because NowPage is still 0 on this request.
    ''' </summary>
    Protected Sub DropDownList1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ShowOplog(0)
    End Sub

    ''' <summary>
    ''' Fills the software drop-down from [rjb], newest r_id first. When pdzt is not 1, only rows
    ''' whose r_sszz equals this account are listed.
    ''' </summary>
    Private Sub ShowDropDownListrj()

        Dim mydata As New torvelin.dbonet.DbAccess()

        mydata.Open()
        mydata.StartTransaction()

        Dim strSQL As String = ""
        If Not (db.pdzt = 1) Then
            strSQL = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] where r_sszz='" & db.sqlit(MangeName) & "' order by r_id desc"
        Else
            strSQL = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] order by r_id desc"
        End If
        Dim GetDataSet As DataSet = mydata.Gds(strSQL)

        ' Two fixed entries are appended after the queried rows: "全局" for global operations and an
        ' empty value meaning all software.
        Dim myDataRow As DataRow = Nothing
        myDataRow = GetDataSet.Tables(0).NewRow
        myDataRow("f") = "全局操作"
        myDataRow("r_sbm") = "全局"
        GetDataSet.Tables(0).Rows.Add(myDataRow)

        myDataRow = GetDataSet.Tables(0).NewRow
        myDataRow("f") = "全部软件"
        myDataRow("r_sbm") = ""
        GetDataSet.Tables(0).Rows.Add(myDataRow)

        GetDataSet.Tables(0).AcceptChanges()

        DropDownListrj.DataTextField = "f"
        DropDownListrj.DataValueField = "r_sbm"

        DropDownListrj.DataSource = GetDataSet
        DropDownListrj.DataBind()

        ' Selecting "" picks the appended "全部软件" entry, so the first view applies no
        ' software-specific filter.
        DropDownListrj.SelectedValue = ""

        mydata.Close()

        GetDataSet.Clear()
        GetDataSet.Dispose()
    End Sub

    Protected Sub rptList_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptList.ItemCommand

    End Sub

    ''' <summary>
    ''' A new search starts again at page 1.
    ''' </summary>
    Protected Sub ButtonttbSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonttbSearch.Click
        ShowOplog(0)
    End Sub

    Protected Sub LinkButtonFirst_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonFirst.Click
        NowPage = 1
        ShowOplog(0)
    End Sub

    ''' <summary>
    ''' For example, "3/5" gives page 2; from page 1 the result is 0, which ShowOplog raises back to
    ''' 1.
    ''' </summary>
    Protected Sub LinkButtonUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonUp.Click
        NowPage = NowPageadd() - 1
        ShowOplog(0)
    End Sub

    ''' <summary>
    ''' On the last page, for example "5/5", the result is 6, which ShowOplog clamps back to 5.
    ''' </summary>
    Protected Sub LinkButtonDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonDown.Click
        NowPage = NowPageadd() + 1
        ShowOplog(0)
    End Sub

    Protected Sub LinkButtonTail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonTail.Click
        ShowOplog(1)
    End Sub

    Protected Sub TextBoxGoTo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' A non-numeric entry keeps the current page. A number out of range is clamped by
        ' ShowOplog.
        If Not Integer.TryParse(TextBoxGoTo.Text, NowPage) Then NowPage = NowPageadd()
        ShowOplog(0)
    End Sub

    ''' <summary>
    ''' Returns the text before "/" in the page label, converted implicitly to Integer.
    ''' </summary>
    Function NowPageadd() As Integer
        Dim Split1() As String
        Split1 = Split(LabelNowAllPage.Text, "/")
        Return Split1(0)
    End Function

    ''' <summary>
    ''' Runs the bulk action chosen in DropDownListcz: 1 deletes the checked rows on this page, 2
    ''' deletes by typed software code, 3 deletes by typed account within the selected software, 4
    ''' deletes old rows of the selected software, 5 empties the table, and 6 recreates it. Every
    ''' path ends with db.Reload.
    ''' </summary>
    Protected Sub Buttonzhix_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Buttonzhix.Click

        Dim czzt As String = db.sqlit(DropDownListcz.SelectedValue)
        If czzt = "1" Then
            Dim SQL As String = ""
            ' For accounts whose pdzt is not 1, each delete gets an extra idRole condition. Here
            ' it is called with an empty software value.
            If Not (db.pdzt = 1) Then
                SQL = " and " & db.idRole("d_ssrj", "")
            End If

            Dim mydata As New torvelin.dbonet.DbAccess()
            Dim deleted As Integer = 0
            mydata.Open()
            mydata.StartTransaction()

            ' Only rows on the currently bound page can be checked, and each item's d_id is read
            ' from its hidden field.
            For i As Integer = 0 To rptList.Items.Count - 1
                Dim hidid As Integer = Convert.ToInt32(CType(rptList.Items(i).FindControl("hidId"), HiddenField).Value)
                Dim Dbutton As CheckBox = CType(rptList.Items(i).FindControl("chkId"), CheckBox)

                If (Dbutton.Checked = True) Then
                    mydata.Exec_SqlOrOledbCommand("delete From [adlog] where d_id=" & hidid & SQL)

                    ' This counts checked boxes, not rows the delete actually affected.
                    deleted = deleted + 1
                End If
            Next

            mydata.Close()

            If deleted > 0 Then
                db.AdminOPlog(MangeName, "", "管理日志,删除选中日志:" & deleted & "个")
                db.Alert(Page, "成功删除选中日志:" & deleted & "个")
            Else
                db.Alert(Page, "至少选择一项.")
            End If
        ElseIf czzt = "2" Then
            If db.sqlit(TextBoxshuzhi.Text) = "" Then
                db.Alert(Page, "请在输入框中输入软件识别码.")

                db.Reload(Page)
                Exit Sub
            End If

            ' The typed software code must pass pdRjqx before anything is deleted.
            If db.pdRjqx(db.sqlit(TextBoxshuzhi.Text)) = False Then
                db.Alert(Page, "无权限操作此软件.")

                db.Reload(Page)
                Exit Sub
            End If

            Dim mydata As New torvelin.dbonet.DbAccess()
            mydata.Open()
            mydata.StartTransaction()
            mydata.Exec_SqlOrOledbCommand("delete From [adlog] where d_ssrj='" & db.sqlit(TextBoxshuzhi.Text) & "'")
            mydata.Close()

            db.AdminOPlog(MangeName, db.sqlit(TextBoxshuzhi.Text), "管理日志,删除此软件的所有日志")
            db.Alert(Page, "成功删除软件识别码为[" & db.sqlit(TextBoxshuzhi.Text) & "]的所有日志.")
        ElseIf czzt = "3" Then
            If db.sqlit(TextBoxshuzhi.Text) = "" Then
                db.Alert(Page, "请在输入框中输入操作账号.")

                db.Reload(Page)
                Exit Sub
            End If

            ' Mode 3 checks permission on the drop-down's software, not on the typed text, because
            ' the delete is scoped to that software.
            If db.pdRjqx(db.sqlit(DropDownListrj.SelectedValue)) = False Then
                db.Alert(Page, "无权限操作此软件.")

                db.Reload(Page)
                Exit Sub
            End If

            Dim mydata As New torvelin.dbonet.DbAccess()
            mydata.Open()
            mydata.StartTransaction()
            mydata.Exec_SqlOrOledbCommand("delete From [adlog] where d_user='" & db.sqlit(TextBoxshuzhi.Text) & "' and d_ssrj='" & db.sqlit(DropDownListrj.SelectedValue) & "'")
            mydata.Close()

            db.AdminOPlog(MangeName, db.sqlit(DropDownListrj.SelectedValue), "管理日志,删除操作账号为[" & db.sqlit(TextBoxshuzhi.Text) & "]的所有日志")
            db.Alert(Page, "成功删除操作账号为[" & db.sqlit(TextBoxshuzhi.Text) & "],所属软件为[" & db.sqlit(DropDownListrj.SelectedValue) & "]的所有日志.")
        ElseIf czzt = "4" Then
            If db.pdRjqx(db.sqlit(DropDownListrj.SelectedValue)) = False Then
                db.Alert(Page, "无权限操作此软件.")

                db.Reload(Page)
                Exit Sub
            End If

            Dim mydata As New torvelin.dbonet.DbAccess()
            mydata.Open()
            mydata.StartTransaction()
            ' DATEDIFF greater than 1 keeps today's and yesterday's rows, so a row dated two
            ' calendar days ago is the newest one removed.
            mydata.Exec_SqlOrOledbCommand("delete From [adlog] where DATEDIFF(DD,d_time,getdate())>1 and d_ssrj='" & db.sqlit(DropDownListrj.SelectedValue) & "'")
            mydata.Close()

            db.AdminOPlog(MangeName, db.sqlit(DropDownListrj.SelectedValue), "管理日志,删除过期日志")
            db.Alert(Page, "成功删除过期日志,所属软件为[" & db.sqlit(DropDownListrj.SelectedValue) & "]的所有日志.")
        ElseIf czzt = "5" Then
            ' Modes 5 and 6 are open only when pdzt is 1.
            If Not (db.pdzt = 1) Then
                db.Alert(Page, "无权限执行此操作.")

                db.Reload(Page)
                Exit Sub
            End If

            Dim mydata As New torvelin.dbonet.DbAccess()
            mydata.Open()
            mydata.StartTransaction()
            mydata.Exec_SqlOrOledbCommand("delete From [adlog]")
            mydata.Close()

            db.AdminOPlog(MangeName, "", "管理日志,清空所有软件的全部日志")
            db.Alert(Page, "成功清空所有软件的全部日志.")
        ElseIf czzt = "6" Then
            If Not (db.pdzt = 1) Then
                db.Alert(Page, "无权限执行此操作.")

                db.Reload(Page)
                Exit Sub
            End If

            Dim mydata As New torvelin.dbonet.DbAccess()
            mydata.Open()
            mydata.StartTransaction()
            ' Dropping and recreating the table removes every row and restarts d_id numbering at 1
            ' through the IDENTITY(1,1) column.
            mydata.Exec_SqlOrOledbCommand("drop table [adlog]")
            mydata.Exec_SqlOrOledbCommand("CREATE TABLE [adlog] ([d_id] integer IDENTITY (1,1) not null,[d_time] datetime null ,[d_ssrj] nvarchar(50) null ,[d_ip] nvarchar(50) null ,[d_user] nvarchar(50) null ,[d_mark] nvarchar(255) null ) ON [Primary]")
            mydata.Exec_SqlOrOledbCommand("ALTER TABLE [adlog] WITH NOCHECK ADD CONSTRAINT [PK_adlog] PRIMARY KEY  CLUSTERED ([d_id]) ON [PRIMARY]")
            mydata.Close()

            db.AdminOPlog(MangeName, "", "管理日志,重建日志列表")
            db.Alert(Page, "成功重建日志列表.")
        Else
            db.Alert(Page, "请选择操作方式.")
        End If

        ' Reached after every branch that did not exit early; those branches reload on their own
        ' before Exit Sub.
        db.Reload(Page)
    End Sub


End Class
