Imports torvelin.dbonet
Imports System.Data.SqlClient

Partial Public Class Dl_Manager
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Page fields are rebuilt on every request, so NowPage starts at 0 on each postback. Handlers
    ''' recover the displayed page by reading LabelNowAllPage through GetPageNo.
    ''' </summary>
    Dim xclass As New CommonClass
    Dim dqdl As String
    Dim PageSize As Integer = xclass.GetMacConfig("PageSize") ' 每页大小
    Dim NowPage As Integer '当期页码
    Dim AllRs As Integer ' 总记录数
    Dim AllPage As Integer ' 总页数

    Protected Sub Dl_Manager_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' This runs on every request, postbacks included. Load fires before the button and text
        ' events, so dqdl is set before they call Appchoice.
        dqdl = xclass.Dlname(Me.Page)
        If IsPostBack = False Then
            If Request("action") = "Pwd" Then
                Me.Page.RegisterStartupScript("", "<script>showDiloger('Dl_Changed.aspx',150,285,'修改自身密码');</script>")
            End If
            Call ShowInit(0)
        End If

    End Sub

    ''' <summary>
    ''' Pdm = 1 jumps to the last page. Any other value keeps NowPage, clamped to 1..AllPage. With
    ''' no records, AllPage can be 0. The first branch then sets NowPage to 1, and the label reads
    ''' "1/0".
    ''' </summary>
    Private Sub ShowInit(ByVal Pdm As Integer)
        AllRs = AllRscount()
        LabelAllRs.Text = AllRs
        LabelPageSize.Text = PageSize
        ' This uses floating division. For example, 45 records at a PageSize of 20 passes 2.25 to
        ' NeiNumber.
        AllPage = xclass.NeiNumber(AllRs / PageSize)
        If Pdm = 1 Then
            NowPage = AllPage
        End If
        If NowPage < 1 Then
            NowPage = 1
        ElseIf NowPage > AllPage Then
            NowPage = AllPage
        End If
        ' GetPageNo parses this "current/total" text, so changing the format breaks the paging
        ' buttons.
        LabelNowAllPage.Text = NowPage & "/" & AllPage

        Dim ds As DataTable = GetRskz(NowPage, PageSize)
        rptList.DataSource = ds
        rptList.DataBind()
    End Sub
    '得到总数
    Private Function AllRscount() As Integer
        Dim sqlstr As String = ""
        Dim JieGuo As Integer = 0
        '计算记录总条数
        Dim rdr As SqlDataReader
        Dim dbdl As New CommonClass
        dbdl.GetCon()
        dbdl.ConnAcc1()
        ' Appchoice always returns the g_sjdl condition, so the count query always gets a where
        ' clause.
        sqlstr = Appchoice()

        If sqlstr <> "" Then
            sqlstr = "where " & sqlstr
        End If
        rdr = dbdl.GetRSdr("select count(g_id) as zongshu from [glb] " & sqlstr)
        ' If no reader comes back, the count is 0, and ShowInit then shows page 1.
        If IsNothing(rdr) Then
            dbdl.CloseConn1()
            rdr?.Close()
            rdr?.Dispose()
            Return 0
        End If

        If rdr.Read Then
            JieGuo = CInt(rdr("zongshu").ToString.Trim)
        End If
        dbdl.CloseConn1()
        rdr.Close()
        rdr.Dispose()
        Return JieGuo

    End Function

    ''' <summary>
    ''' Builds the where-clause body, without the word "where", shared by the count and page
    ''' queries. With search text "ab", it yields "g_sjdl='…' and  (g_zh like '%ab%' or g_bz … or
    ''' g_ssrj …)".
    ''' </summary>
    Public Function Appchoice() As String
        Dim str As String = ""
        If xclass.convt(Me.ttbSearch.Text) <> "" Then
            str = " (g_zh like '%" + xclass.convt(Me.ttbSearch.Text) + "%' or g_bz like '%" + xclass.convt(Me.ttbSearch.Text) + "%' or g_ssrj like '%" + xclass.convt(Me.ttbSearch.Text) + "%')"
        End If
        If str = "" Then
            str = "g_sjdl='" & dqdl & "'"
        Else
            str = "g_sjdl='" & dqdl & "' and " & str
        End If
        Return str
    End Function


    Private Function GetRskz(ByVal PageNo As Integer, ByVal PageSize As Integer) As DataTable


        Dim GetField As New CommonClass
        Dim strcurpage As String = ""
        ' GetSFSQL receives the table, the filter, the key column g_id, the page size and the page
        ' number.
        strcurpage = GetField.GetSFSQL("[glb]", Appchoice(), "g_id", PageSize, PageNo)
        GetField.GetCon()
        GetField.ConnAcc1()
        Dim ds As DataSet = GetField.GetSqlDs(strcurpage)
        GetField.CloseConn1()
        ' Only the first table of the DataSet is returned, as a copy.
        GetRskz = ds.Tables(0).Copy()


    End Function
    Protected Sub DropDownList1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' NowPage is still 0 here, so the list returns to page 1.
        Call ShowInit(0)
    End Sub

    Protected Sub rptList_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptList.ItemCommand

    End Sub

    Protected Sub ButtonttbSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonttbSearch.Click
        ' A new search also resets to page 1, because NowPage is 0 on postback.
        Call ShowInit(0)
    End Sub

    Protected Sub LinkButtonFirst_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButtonFirst.Click
        NowPage = 1
        Call ShowInit(0)
    End Sub

    Protected Sub LinkButtonUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButtonUp.Click
        ' On page 1 this gives 0, which ShowInit clamps back to 1. Past the end, it clamps to
        ' AllPage.
        NowPage = GetPageNo() - 1
        Call ShowInit(0)
    End Sub

    Protected Sub LinkButtonDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButtonDown.Click
        NowPage = GetPageNo() + 1
        Call ShowInit(0)
    End Sub

    Protected Sub LinkButtonTail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButtonTail.Click

        Call ShowInit(1)
    End Sub


    Protected Sub TextBoxGoTo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' A failed TryParse writes 0 into NowPage, so the current page is restored instead.
        If Not Integer.TryParse(TextBoxGoTo.Text, NowPage) Then NowPage = GetPageNo()
        Call ShowInit(0)
    End Sub
    '返回当前第几页
    Public Function GetPageNo() As Integer
        Dim mystr() As String

        mystr = Split(LabelNowAllPage.Text, "/")

        Return CInt(mystr(0))
    End Function

    ''' <summary>
    ''' False shows the plain label "正常". Any other value shows red "锁定".
    ''' </summary>
    Protected Function Getg_zt(ByVal value As Object) As String
        If value = False Then
            Return "正常"
        Else
            Return "<font color='#FF0000'>锁定</font>"
        End If

    End Function

    Protected Function Getg_tjzd(ByVal value As Object) As String
        ' Same pattern: False gives "禁止", and anything else gives red "允许".
        If value = False Then
            Return "禁止"
        Else
            Return "<font color='#FF0000'>允许</font>"
        End If
    End Function


End Class
