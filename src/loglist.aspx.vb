Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Partial Public Class loglist
    Inherits System.Web.UI.Page
    Dim gc1 As New dbonet.CommonClass
    ''' <summary>
    ''' This is set on every request from the manager cookie; BindSoftwareList filters the software
    ''' list by it, and each delete action records it in the admin log.
    ''' </summary>
    Dim adminuser As String
    Dim AllRecords As Integer
    ''' <summary>
    ''' A new Page object serves each request, so this starts at 0 every time; handlers set it
    ''' before calling TosPage, and GetNowPage recovers the shown page from LabelNowAllPage.
    ''' </summary>
    Dim NowAllPage As Integer
    Dim PageSize As Integer = gc1.GetConfigString("PageSize")
    Dim AllPage As Integer
    Protected Sub loglist_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '账号
        adminuser = gc1.CheckManagerCookies(Page)
        ' The software list and the first page are built only on the initial request; on postbacks
        ' the event handlers rebind the list.
        If Not IsPostBack Then

            Call BindSoftwareList()


            Call TosPage(0)

        End If
    End Sub
    '页码信息加载
    Private Sub TosPage(ByVal flag As Integer)
        AllRecords = SelectRecords()

        LabelAllRs.Text = AllRecords
        LabelPageSize.Text = PageSize
        ' For 45 matching records and PageSize 20, the quotient 2.25 is passed to GetCeiling, and
        ' the result is the total shown after the slash.
        AllPage = gc1.GetCeiling(AllRecords / PageSize)
        ' Flag 1 is passed only by the last-page link; it sets the page to AllPage before the
        ' clamp below.
        If flag = 1 Then
            NowAllPage = AllPage
        End If
        '使总数只在1~AllPage之间
        If NowAllPage < 1 Then
            NowAllPage = 1
        ElseIf NowAllPage > AllPage Then
            NowAllPage = AllPage
        End If
        ' For example, with the label at "3/3", the next link asks for 4, the clamp gives 3, and
        ' the label stays "3/3"; GetNowPage later reads the part before the slash.
        LabelNowAllPage.Text = NowAllPage & "/" & AllPage

        Dim myda As System.Data.DataTable = GetData(NowAllPage, PageSize)


        rptList.DataSource = myda
        rptList.DataBind()
    End Sub
#Region "取得记录数"
    Private Function SelectRecords() As Integer
        Dim mys As String = ""
        Dim count As Integer = 0
        Dim gc As New dbonet.CommonClass
        gc.SetConfigConn()
        gc.InitConn()
        mys = seachstr()

        ' seachstr returns conditions without the keyword, so "where" is added here; an empty
        ' filter counts the whole table.
        If mys <> "" Then
            mys = "where " & mys
        End If

        Dim mydr As SqlDataReader = gc.GetReader("select count(l_id) as zongshu from [jdlog] " & mys)
        If IsNothing(mydr) Then
            gc.CloseConn()
            Return 0
        End If
        If mydr.Read Then
            count = mydr.Item("zongshu").ToString.Trim
        End If
        gc.CloseConn()

        mydr.Close()
        mydr.Dispose()
        Return count
    End Function
#End Region
#Region "取得模糊查询的对话表"
    Private Function GetData(ByVal page As Integer, ByVal count As Integer) As System.Data.DataTable
        Dim gc As New dbonet.CommonClass
        Dim selectstr As String = ""
        ' GetPageSql gets the filter without "where", the key column, the page size and then the
        ' page number; using the same seachstr filter keeps the rows consistent with the count.
        selectstr = gc.GetPageSql("[jdlog]", seachstr, "l_id", count, page)
        gc.SetConfigConn()
        gc.InitConn()
        Dim mydata As DataSet = gc.GetDataSet(selectstr)

        gc.CloseConn()

        ' Copy returns a detached table with the same rows, so the caller does not depend on the
        ' DataSet.
        Return mydata.Tables(0).Copy
    End Function
    ''' <summary>
    ''' This builds the shared WHERE body for counting and paging. For example, a level-1 user with
    ''' keyword abc, software X and the empty time choice gets l_ssrj='X' and (l_ip like '%abc%' or
    ''' ...) and DATEDIFF(DD,l_time,getdate())=0.
    ''' </summary>
    Public Function seachstr() As String
        Dim mys As String = ""
        If ttbSearch.Text <> "" Then
            mys = " (l_ip like '%" & gc1.CheckStr(ttbSearch.Text) & "%' or l_user like '%" & gc1.CheckStr(ttbSearch.Text) & "%' or l_mark like '%" & gc1.CheckStr(ttbSearch.Text) & "%')"
        End If
        ' Users whose GetLevel is not 1 always get the SSRjWhere clause, even when the dropdown
        ' value is empty; level 1 gets a software condition only when a software is chosen.
        If gc1.GetLevel() <> 1 Then
            If mys = "" Then
                mys = gc1.SSRjWhere("l_ssrj", gc1.CheckStr(DropDownListrj.SelectedValue))
            Else
                mys = gc1.SSRjWhere("l_ssrj", gc1.CheckStr(DropDownListrj.SelectedValue)) & " and " & mys
            End If
        Else

            If DropDownListrj.SelectedValue <> "" Then
                If mys = "" Then
                    mys = "l_ssrj='" & gc1.CheckStr(DropDownListrj.SelectedValue) & "'"
                Else
                    mys = "l_ssrj='" & gc1.CheckStr(DropDownListrj.SelectedValue) & "' and " & mys
                End If
            End If


        End If
        ' The empty time choice keeps only today's rows (day difference 0), "1" keeps only
        ' yesterday's, and any other value adds no date condition; once the first If appends, mys
        ' is no longer empty, so the second If is skipped.
        If DropDownListsj.SelectedValue = "" Then
            If mys <> "" Then
                mys = mys & " and DATEDIFF(DD,l_time,getdate())=0"
            End If
            If mys = "" Then
                mys = "DATEDIFF(DD,l_time,getdate())=0"
            End If
        ElseIf DropDownListsj.SelectedValue = "1" Then
            If mys <> "" Then
                mys = mys & " and DATEDIFF(DD,l_time,getdate())=1"
            End If
            If mys = "" Then
                mys = "DATEDIFF(DD,l_time,getdate())=1"
            End If
        End If
        Return mys
    End Function
#End Region
    Protected Sub DropDownList1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' A fresh request leaves NowAllPage at 0, so this handler always returns the list to page
        ' 1.
        Call TosPage(0)
    End Sub
    Private Sub BindSoftwareList()
        Dim gc As New dbonet.CommonClass

        gc.SetConfigConn()

        gc.InitConn()
        Dim sql As String = ""

        ' Users other than level 1 see only software rows whose r_sszz equals their account name.
        If gc1.GetLevel() <> 1 Then
            sql = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] where r_sszz='" & adminuser & "' order by r_id desc"
        Else
            sql = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] order by r_id desc"
        End If

        Dim ds As DataSet = gc.GetDataSet(sql)
        Dim dr As DataRow = Nothing
        ' An extra row with an empty code is added at the end of the table; selecting the empty
        ' value afterwards makes it the default, which seachstr reads as no software filter for
        ' level 1.
        dr = ds.Tables(0).NewRow()
        dr("f") = "全部软件"
        dr("r_sbm") = ""
        ds.Tables(0).Rows.Add(dr)
        ds.Tables(0).AcceptChanges()
        DropDownListrj.DataTextField = "f"
        '指定查询到的数据的字段
        DropDownListrj.DataValueField = "r_sbm"
        '绑定数据源到DropDownList控件
        DropDownListrj.DataSource = ds
        DropDownListrj.DataBind()
        DropDownListrj.SelectedValue = ""
        '关闭连接
        gc.CloseConn()
        '清除DataSet
        ds.Clear()
        ds.Dispose()



    End Sub
    Protected Sub rptList_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptList.ItemCommand
    End Sub
    Protected Sub ButtonttbSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonttbSearch.Click
        Call TosPage(0)

    End Sub
    Protected Sub LinkButtonFirst_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonFirst.Click
        NowAllPage = 1

        Call TosPage(0)

    End Sub

    Protected Sub LinkButtonUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonUp.Click
        ' This takes the page in the label minus one; on page 1 it asks for 0, which TosPage
        ' raises back to 1.
        NowAllPage = GetNowPage() - 1

        Call TosPage(0)


    End Sub

    Protected Sub LinkButtonDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonDown.Click


        NowAllPage = GetNowPage() + 1
        Call TosPage(0)

    End Sub

    Protected Sub LinkButtonTail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButtonTail.Click


        Call TosPage(1)

    End Sub

    Protected Sub TextBoxGoTo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Text that is not an integer keeps the current page; out-of-range numbers such as 0 or -5
        ' are clamped by TosPage, here to page 1.
        If Not Integer.TryParse(TextBoxGoTo.Text, NowAllPage) Then NowAllPage = GetNowPage()
        Call TosPage(0)

    End Sub

    Public Function GetNowPage() As Integer
        ' The label text has the form current/total, for example "2/5"; the part before the slash
        ' is returned and converted implicitly to Integer.
        Dim strs() As String = Split(LabelNowAllPage.Text, "/")
        Return strs(0)
    End Function
    Protected Sub Buttonzhix_Click(sender As Object, e As EventArgs) Handles Buttonzhix.Click
        ' The action value picks the operation: 1 deletes checked rows, 2 a typed software's logs,
        ' 3 a typed account's logs in the selected software, 4 the selected software's old logs, 5
        ' every log, and 6 rebuilds the table.
        Dim selecti As String = gc1.CheckStr(DropDownListcz.SelectedValue)
        If selecti = "1" Then
            Dim mysfd As String = ""
            If gc1.GetLevel() <> 1 Then
                ' For users other than level 1, each delete is also limited by SSRjWhere, called
                ' here with an empty software value.
                mysfd = " and " & gc1.SSRjWhere("l_ssrj", "")
            End If

            Dim gcz As New dbonet.CommonClass
            Dim count As Integer = 0
            gcz.SetConfigConn()
            gcz.InitConn()
            ' Only the rows of the repeater page now shown are examined; each id comes from the
            ' hidden field, and each checked box issues its own DELETE.
            For cc As Integer = 0 To rptList.Items.Count - 1
                Dim lid As Integer = Convert.ToInt32(CType(rptList.Items(cc).FindControl("hidId"), HiddenField).Value)
                Dim myCheckBox As CheckBox = CType(rptList.Items(cc).FindControl("chkId"), CheckBox)
                If myCheckBox.Checked = True Then


                    gcz.Execute("delete From [jdlog] where l_id=" & lid & mysfd)

                    count = count + 1
                End If
            Next
            gcz.CloseConn()
            If count > 0 Then
                gc1.AdminsLog(adminuser, "", "客户日志,删除选中日志:" & count & "个")
                gc1.showmsg(Page, "成功删除选中日志:" & count & "个")
            Else
                gc1.showmsg(Page, "至少选择一项.")
            End If
        ElseIf selecti = "2" Then
            If gc1.CheckStr(TextBoxshuzhi.Text) = "" Then
                gc1.showmsg(Page, "请在输入框中输入软件识别码.")
                gc1.goback(Page)
                Exit Sub
            End If
            ' Permission is checked against the code typed in the text box, the same value the
            ' DELETE uses.
            If gc1.RjQuanxian(gc1.CheckStr(TextBoxshuzhi.Text)) = False Then
                gc1.showmsg(Page, "无权限操作此软件.")
                gc1.goback(Page)
                Exit Sub
            End If
            Dim gcz As New dbonet.CommonClass
            gcz.SetConfigConn()
            gcz.InitConn()
            gcz.Execute("delete From [jdlog] where l_ssrj='" & gc1.CheckStr(TextBoxshuzhi.Text) & "'")

            gcz.CloseConn()
            gc1.AdminsLog(adminuser, gc1.CheckStr(TextBoxshuzhi.Text), "客户日志,删除此软件的所有日志")
            gc1.showmsg(Page, "成功删除软件识别码为[" & gc1.CheckStr(TextBoxshuzhi.Text) & "]的所有日志.")
        ElseIf selecti = "3" Then
            If gc1.CheckStr(TextBoxshuzhi.Text) = "" Then
                gc1.showmsg(Page, "请在输入框中输入操作账号.")
                gc1.goback(Page)
                Exit Sub
            End If
            ' Here the text box holds an account name, while the permission check and the DELETE
            ' use the software chosen in the dropdown.
            If gc1.RjQuanxian(gc1.CheckStr(DropDownListrj.SelectedValue)) = False Then
                gc1.showmsg(Page, "无权限操作此软件.")
                gc1.goback(Page)
                Exit Sub
            End If
            Dim gcz As New dbonet.CommonClass
            gcz.SetConfigConn()
            gcz.InitConn()
            gcz.Execute("delete From [jdlog] where l_user='" & gc1.CheckStr(TextBoxshuzhi.Text) & "' and l_ssrj='" & gc1.CheckStr(DropDownListrj.SelectedValue) & "'")
            gcz.CloseConn()
            gc1.AdminsLog(adminuser, gc1.CheckStr(DropDownListrj.SelectedValue), "客户日志,删除操作账号为[" & gc1.CheckStr(TextBoxshuzhi.Text) & "]的所有日志")
            gc1.showmsg(Page, "成功删除操作账号为[" & gc1.CheckStr(TextBoxshuzhi.Text) & "],所属软件为[" & gc1.CheckStr(DropDownListrj.SelectedValue) & "]的所有日志.")
        ElseIf selecti = "4" Then
            If gc1.RjQuanxian(gc1.CheckStr(DropDownListrj.SelectedValue)) = False Then
                gc1.showmsg(Page, "无权限操作此软件.")
                gc1.goback(Page)
                Exit Sub
            End If
            Dim gcz As New dbonet.CommonClass

            gcz.SetConfigConn()
            gcz.InitConn()
            ' A DATEDIFF greater than 1 keeps today's and yesterday's entries; an entry two days
            ' old gives 2 and is deleted.
            gcz.Execute("delete From [jdlog] where DATEDIFF(DD,l_time,getdate())>1 and l_ssrj='" & gc1.CheckStr(DropDownListrj.SelectedValue) & "'")
            gcz.CloseConn()
            gc1.AdminsLog(adminuser, gc1.CheckStr(DropDownListrj.SelectedValue), "客户日志,删除过期日志")
            gc1.showmsg(Page, "成功删除过期日志,所属软件为[" & gc1.CheckStr(DropDownListrj.SelectedValue) & "]的所有日志.")
        ElseIf selecti = "5" Then
            ' Clearing every log, like rebuilding the table below, is allowed only when GetLevel
            ' returns 1.
            If gc1.GetLevel() <> 1 Then
                gc1.showmsg(Page, "无权限执行此操作.")
                gc1.goback(Page)
                Exit Sub
            End If
            Dim gcz As New dbonet.CommonClass

            gcz.SetConfigConn()
            gcz.InitConn()
            gcz.Execute("delete From [jdlog]")


            gcz.CloseConn()
            gc1.AdminsLog(adminuser, "", "客户日志,清空所有软件的全部日志")
            gc1.showmsg(Page, "成功清空所有软件的全部日志.")
        ElseIf selecti = "6" Then
            If gc1.GetLevel() <> 1 Then
                gc1.showmsg(Page, "无权限执行此操作.")
                gc1.goback(Page)
                Exit Sub
            End If
            Dim gcz As New dbonet.CommonClass

            gcz.SetConfigConn()
            gcz.InitConn()
            ' Dropping and recreating the table removes every row and restarts l_id at 1; the
            ' primary key statement comes after CREATE TABLE because it needs the table to exist.
            gcz.Execute("drop table [jdlog]")
            gcz.Execute("CREATE TABLE [jdlog] ([l_id] integer IDENTITY (1,1) not null,[l_time] datetime null ,[l_ssrj] nvarchar(50) null ,[l_ip] nvarchar(50) null ,[l_user] nvarchar(50) null ,[l_mark] nvarchar(255) null ) ON [Primary]")
            gcz.Execute("ALTER TABLE [jdlog] WITH NOCHECK ADD CONSTRAINT [PK_jdlog] PRIMARY KEY  CLUSTERED ([l_id]) ON [PRIMARY]")


            gcz.CloseConn()
            gc1.AdminsLog(adminuser, "", "客户日志,重建日志列表")
            gc1.showmsg(Page, "成功重建日志列表.")
        Else
            gc1.showmsg(Page, "请选择操作方式.")
        End If
        ' Every branch that does not exit early ends here, including the unknown-choice message;
        ' the early exits call goback themselves first.
        gc1.goback(Page)
    End Sub
End Class
