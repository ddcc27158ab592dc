Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports torvelin.dbonet
Partial Public Class Dl_Cardclass
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared helper used for login, config lookup, SQL filtering, logging and messages; each query
    ''' method also creates its own DbHelper for its connection.
    ''' </summary>
    Private helper As New dbonet.DbHelper
    Dim Admin As String
    ''' <summary>
    ''' Read once per request from the PageSize config entry; it is both the repeater page size and
    ''' the divisor for the page count.
    ''' </summary>
    Dim PageSize As Integer = helper.GetConfig("PageSize")
    Dim AllRs As Integer
    Dim AllPagesize As Integer
    ''' <summary>
    ''' Current page number; it starts at 0 on every request, and only the text of LabelNowAllPage
    ''' carries it between postbacks, via GetnowPage.
    ''' </summary>
    Dim nowallPage As Integer

    Protected Sub Dl_Cardclass_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Admin = helper.GetLogin(Me.Page)
        If Page.IsPostBack = False Then
            If Request("action") = "add" Then
                Page.RegisterStartupScript("", "<script>showDiloger('Dl_AddCard.aspx',470,345,'添加充值卡');</script>")
            End If
            ' The software list is bound before the first listing, so searchsql sees the "all
            ' software" item selected and adds no k_ssrj filter.
            Call ListUserDetail()
            Call Listclass(0)
        End If
    End Sub


    ''' <summary>
    ''' A GoTopage of 1 jumps to the last page; any other value shows whatever page the caller put
    ''' in nowallPage, after clamping it into range.
    ''' </summary>
    Private Sub Listclass(ByVal GoTopage As Integer)
        AllRs = GetRecordCount()
        LabelAllRs.Text = AllRs
        LabelPageSize.Text = PageSize
        ' The "/" operator divides as floating point, so 45 records at 20 per page pass 2.25 to
        ' PageCeiling.
        AllPagesize = helper.PageCeiling(AllRs / PageSize)
        If GoTopage = 1 Then
            nowallPage = AllPagesize
        End If
        ' A fresh nowallPage of 0, or 0 from stepping back off page 1, becomes page 1; stepping
        ' past the end is pulled back to the last page.
        If nowallPage < 1 Then
            nowallPage = 1
        ElseIf nowallPage > AllPagesize Then
            nowallPage = AllPagesize
        End If
        ' This "current/total" text is the state that GetnowPage parses on the next postback.
        LabelNowAllPage.Text = nowallPage & "/" & AllPagesize
        Dim ap As DataTable = GetRecordFromPage(nowallPage, PageSize)
        rptList.DataSource = ap
        rptList.DataBind()
    End Sub
    Private Function GetRecordCount() As Integer
        Dim sTempSql As String = ""
        Dim total As Integer = 0
        Dim db As New dbonet.DbHelper
        db.InitConnection()
        db.OpenDB()
        sTempSql = searchsql()
        ' searchsql always returns at least the k_zkr clause, so the where prefix is always added.
        If sTempSql <> "" Then
            sTempSql = "where " & sTempSql
        End If
        Dim mdr As SqlClient.SqlDataReader
        mdr = db.SqlQueryReader("select count(k_id) as zongshu from [kb] " & sTempSql)
        ' A null reader counts as zero records, and the connection is still closed.
        If IsNothing(mdr) = True Then
            db.CloseDB()
            mdr?.Close()
            mdr?.Dispose()
            Return 0
        End If
        If mdr.Read Then
            ' The trimmed string is converted implicitly to Integer on assignment.
            total = mdr("zongshu").ToString.Trim
        End If
        db.CloseDB()
        mdr.Close()
        mdr.Dispose()
        Return total
    End Function

    ''' <summary>
    ''' Builds the shared WHERE condition, without the keyword, for both the count and the page
    ''' query, so the total and the rows always use the same filter.
    ''' </summary>
    Function searchsql() As String
        Dim sTempStr As String = ""
        ' Search text is matched as a substring of either k_km or k_bz.
        If ttbSearch.Text <> "" Then
            sTempStr = " (k_km like '%" & helper.SqlFilter(ttbSearch.Text) & "%' or k_bz like '%" & helper.SqlFilter(ttbSearch.Text) & "%')"
        End If

        If DropDownListrj.SelectedValue <> "" Then
            If sTempStr = "" Then
                sTempStr = "k_ssrj='" & helper.SqlFilter(DropDownListrj.SelectedValue) & "'"
            Else
                sTempStr = "k_ssrj='" & helper.SqlFilter(DropDownListrj.SelectedValue) & "' and " & sTempStr
            End If
        End If


        ' The k_zkr clause is always present and always comes first; for example, search "abc",
        ' software "X" and login "a" give "k_zkr='a' and k_ssrj='X' and  (k_km like '%abc%' or
        ' k_bz like '%abc%')".
        If sTempStr = "" Then
            sTempStr = "k_zkr='" & Admin + "'"
        Else
            sTempStr = "k_zkr='" & Admin & "' and " & sTempStr
        End If
        Return sTempStr
    End Function

    Private Function GetRecordFromPage(ByVal PageCurrent As Integer, ByVal PageSize As Integer) As DataTable
        Dim db As New dbonet.DbHelper
        Dim sTempSql As String = ""
        ' The paged SQL is built by DbHelper from the table, the condition, k_id as key, the page
        ' size and the page number, before any connection is opened.
        sTempSql = db.GetRecordFromPage("[kb]", searchsql, "k_id", PageSize, PageCurrent)
        db.InitConnection()
        db.OpenDB()
        Dim ds As DataSet = db.SqlQueryDataSet(sTempSql)
        db.CloseDB()
        ' Returns a copy of the first table, so the result does not depend on the local DataSet.
        Return ds.Tables(0).Copy
    End Function

    Protected Sub DropDownList1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' nowallPage is 0 on this request, so changing the software filter always returns to page
        ' 1.
        Call Listclass(0)
    End Sub

    ''' <summary>
    ''' Fills the software drop-down with the rows from rjb, newest first, whose r_sbm appears in
    ''' the ", "-separated list from helper.GetDLRJ.
    ''' </summary>
    Private Sub ListUserDetail()
        Dim dttmp1 As New DataTable
        Dim dccf As New DataColumn("f", GetType(String))
        Dim dsbm As New DataColumn("r_sbm", GetType(String))
        dttmp1.Columns.Add(dccf)
        dttmp1.Columns.Add(dsbm)
        Dim db As New dbonet.DbHelper
        Dim ardr As SqlClient.SqlDataReader
        Dim add1 As String = ""
        db.InitConnection()
        db.OpenDB()
        ardr = db.SqlQueryReader("select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] order by r_id desc")
        ' A null reader sends the user to the login page instead of building the list.
        If IsNothing(ardr) Then '想检查记录集是否为空
            db.CloseDB()
            ardr?.Close()
            ardr?.Dispose()
            Response.Redirect("../Login.aspx")
            Response.End()
        End If
        Dim u As Integer
        While ardr.Read
            add1 = ardr("r_sbm").ToString.Trim
            ' The list is split again for every row; if a code appears twice in it, that software
            ' is added twice.
            Dim sbms() As String = Split(helper.GetDLRJ, ", ")
            For u = 0 To UBound(sbms)
                If sbms(u) = add1 Then

                    Dim dtrtmp1 As DataRow = dttmp1.NewRow
                    dtrtmp1(0) = ardr("f").ToString.Trim
                    dtrtmp1(1) = add1
                    dttmp1.Rows.Add(dtrtmp1)
                End If
            Next
        End While
        ' The "all software" item goes last with an empty value, and the empty value means no
        ' k_ssrj clause in searchsql.
        Dim dtrrc As DataRow = dttmp1.NewRow
        dtrrc(0) = "全部软件"
        dtrrc(1) = ""
        dttmp1.Rows.Add(dtrrc)
        db.CloseDB()
        ardr.Close()
        ardr.Dispose()

        DropDownListrj.DataTextField = "f"
        DropDownListrj.DataValueField = "r_sbm"
        DropDownListrj.DataSource = dttmp1
        DropDownListrj.DataBind()
        DropDownListrj.SelectedValue = ""
        dttmp1.Clear()
        dttmp1.Dispose()
    End Sub

    Protected Sub rptList_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptList.ItemCommand
    End Sub
    Protected Sub ButtonttbSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonttbSearch.Click
        ' As with the filter, a new search always starts from page 1.
        Call Listclass(0)
    End Sub

    Protected Sub LinkButtonFirst_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonFirst.Click
        nowallPage = 1
        Call Listclass(0)
    End Sub

    Protected Sub LinkButtonUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonUp.Click
        ' Up from page 1 gives 0, and Listclass clamps it back to 1.
        nowallPage = GetnowPage - 1
        Call Listclass(0)
    End Sub
    Protected Sub LinkButtonDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonDown.Click
        nowallPage = GetnowPage + 1
        Call Listclass(0)
    End Sub
    Protected Sub LinkButtonTail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonTail.Click
        ' Passing 1 makes Listclass use the last page, however far away it is.
        Call Listclass(1)
    End Sub
    Protected Sub TextBoxGoTo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Text that is not a number keeps the current page; numbers out of range are clamped by
        ' Listclass.
        If Not Integer.TryParse(TextBoxGoTo.Text, nowallPage) Then nowallPage = GetnowPage()
        Call Listclass(0)
    End Sub
    ''' <summary>
    ''' Parses "3/7" into 3; the string part converts implicitly to Integer on return.
    ''' </summary>
    Function GetnowPage() As Integer
        Dim Page() As String = Split(LabelNowAllPage.Text, "/")
        Return Page(0)
    End Function

    Protected Function Getk_fk(ByVal ff As Object) As String
        ' Status 1 shows plain text, 2 shows a blue label, and any other value shows a red label.
        If ff = "1" Then
            Return "正常"
        Else
            If ff = "2" Then
                Return "<font color='#0000FF'>封停</font>"
            Else
                Return "<font color='#FF0000'>深封</font>"
            End If
        End If
    End Function



    ''' <summary>
    ''' Option "2" moves checked cards from k_fk 1 to 2 and option "4" moves them from 2 back to 1;
    ''' both act only on cards whose k_zkr matches the login.
    ''' </summary>
    Protected Sub Buttonzhix_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Buttonzhix.Click
        Dim action As String = helper.SqlFilter(DropDownListxzcz.SelectedValue)
        Dim count As Integer = 0
        If action = "2" Then
            Dim db As New dbonet.DbHelper
            db.InitConnection()
            db.OpenDB()
            Dim i, cardId As Integer
            For i = 0 To rptList.Items.Count - 1
                ' The card id comes from each repeater item's hidden field, so the action covers
                ' only the rows on the page currently shown.
                cardId = Convert.ToInt32(CType(rptList.Items.Item(i).FindControl("hidId"), HiddenField).Value)
                Dim chkId As CheckBox = DirectCast(rptList.Items(i).FindControl("chkId"), CheckBox)
                If chkId.Checked = True Then
                    db.SqlExecute("update [kb] Set k_fk=2 where k_id=" & cardId & " and k_fk=1 and k_zkr='" & Admin & "'")
                    ' count is the number of checked rows, not rows changed; a checked card
                    ' already in the target state is still counted.
                    count += 1
                End If
            Next
            db.CloseDB()
            If count > 0 Then
                helper.WriteUserLogs(Admin, "", "充值卡,成功封停选中充值卡:" & count & "个")
                helper.ShowMessage(Page, "成功封停选中充值卡:" & count & "个")
            Else
                 helper.ShowMessage(Page, "至少选择一项.")
            End If
        ElseIf action = "4" Then
            Dim db As New dbonet.DbHelper
            db.InitConnection()
            db.OpenDB()
            Dim i, cardId As Integer
            For i = 0 To rptList.Items.Count - 1
                cardId = Convert.ToInt32(CType(rptList.Items.Item(i).FindControl("hidId"), HiddenField).Value)
                Dim chkId As CheckBox = DirectCast(rptList.Items(i).FindControl("chkId"), CheckBox)
                If chkId.Checked = True Then
                    db.SqlExecute("update [kb] Set k_fk=1 where k_id=" & cardId & " and k_fk=2 and k_zkr='" & Admin & "'")
                    count += 1
                End If
            Next
            db.CloseDB()
            If count > 0 Then
                helper.WriteUserLogs(Admin, "", "充值卡,成功解封选中充值卡:" & count & "个")
                helper.ShowMessage(Page, "成功解封选中充值卡:" & count & "个")
            Else
                 helper.ShowMessage(Page, "至少选择一项.")
            End If
        Else
             helper.ShowMessage(Page, "请选择操作方式.")
             
        End If
        ' Runs on every path, including an empty selection and an unknown option.
        helper.SetPageHref(Page)
    End Sub

    ''' <summary>
    ''' Applies to every card of one software code, not just the checked rows; option "4" suspends
    ''' and "5" restores, numbered differently from the per-row drop-down.
    ''' </summary>
    Protected Sub Buttonzxqj_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Buttonzxqj.Click
        Dim action As String = helper.SqlFilter(DropDownListqjcz.SelectedValue)
        Dim softCode As String = helper.SqlFilter(TextBoxqj.Text)
        If action = "4" Then
            ' An empty code ends the handler early, after calling SetPageHref itself because the
            ' final call is then skipped.
            If softCode = "" Then
                 helper.ShowMessage(Page, "请在输入框中输入软件识别码.")
                 helper.SetPageHref(Page)
                Exit Sub
            End If
            Dim db As New dbonet.DbHelper
            db.InitConnection()
            db.OpenDB()
            db.SqlExecute("update [kb] Set k_fk=2 where k_ssrj='" & softCode & "' and k_fk=1 and k_zkr='" & Admin & "'")
            db.CloseDB()
            ' The log entry and success message are written whether or not any row matched.
            helper.WriteUserLogs(Admin, softCode, "充值卡,封停软件识别码为[" & softCode & "]的所有充值卡")
            helper.ShowMessage(Page, "成功封停软件识别码为[" & softCode & "]的所有充值卡.")
        ElseIf action = "5" Then
            If softCode = "" Then
                 helper.ShowMessage(Page, "请在输入框中输入软件识别码.")
                 helper.SetPageHref(Page)
                Exit Sub
            End If
            Dim db As New dbonet.DbHelper
            db.InitConnection()
            db.OpenDB()
            db.SqlExecute("update [kb] Set k_fk=1 where k_ssrj='" & softCode & "' and k_fk=2 and k_zkr='" & Admin & "'")
            db.CloseDB()
            helper.WriteUserLogs(Admin, softCode, "充值卡,解封软件识别码为[" & softCode & "]的所有充值卡")
            helper.ShowMessage(Page, "成功解封软件识别码为[" & softCode & "]的所有充值卡.")
        Else
             helper.ShowMessage(Page, "请选择操作方式.")
             
        End If
        helper.SetPageHref(Page)
    End Sub

End Class
