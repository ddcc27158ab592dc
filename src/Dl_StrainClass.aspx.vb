Imports System.Data.SqlClient
Public Class Dl_StrainClass
    Inherits System.Web.UI.Page
    Private g As New torvelin.dbonet.DbAccess
    Private getalr As String '当前登陆的alr用户
    ''' <summary>
    ''' Read from configuration once per page instance, so every request uses the current setting;
    ''' bandRepeater divides the row count by it to get the page count.
    ''' </summary>
    Dim pageSize As Integer = CInt(g.GetConfig("PageSize"))  '每页显示条数（建议为偶数）

    Dim abpage As Integer '当前显示的第几页数据
    Dim allRs As Integer ' 符合条件的全部数据数量
    Dim allPageCount As Integer '符合条件的数据页数
    ''' <summary>
    ''' The page object is rebuilt on each request, so these fields start at zero. The current page
    ''' survives postbacks only as the text of LabelNowAllPage, which proc_getLabelNowPage reads
    ''' back.
    ''' </summary>
    Dim nowAllPage As Integer 'nowpage 当前第几页 / allPageCount页

    Protected Sub Dl_StrainClass_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Load runs before the button and text handlers, so getalr is set before GetPageWhere uses
        ' it in its status condition.
        getalr = g.GetAgent(Me.Page)

        If IsPostBack = False Then
            Call bandRepeater(0)
        End If

    End Sub
    ''' <summary>
    ''' int_pan = 1 jumps to the last page; any other value uses the nowAllPage the caller set. The
    ''' page is clamped into 1..allPageCount, for example 7 with 3 pages becomes 3. The lower bound
    ''' is tested first, so with zero pages a starting 0 becomes 1 and the label reads "1/0".
    ''' </summary>
    Private Sub bandRepeater(ByVal int_pan As Integer)
        Dim ProcSm = 2
        allRs = GettRCount()
        LabelAllRs.Text = allRs
        LabelPageSize.Text = pageSize
        ' VB "/" divides as Double, so the fraction left by a partial last page reaches CeilToInt.
        allPageCount = g.CeilToInt(allRs / pageSize)
        If int_pan = 1 Then nowAllPage = allPageCount
        If nowAllPage < 1 Then
            nowAllPage = 1
        ElseIf nowAllPage > allPageCount Then
            nowAllPage = allPageCount
        End If
        LabelNowAllPage.Text = nowAllPage & "/" & allPageCount
        Dim dt As DataTable = GetData(nowAllPage, pageSize)
        rptList.DataSource = dt
        rptList.DataBind()
    End Sub
    ''' <summary>
    ''' Uses its own DbAccess instance and the same filter as GetData, so the row total agrees with
    ''' the pages shown. It returns 0 when no reader comes back.
    ''' </summary>
    Private Function GettRCount() As Integer
        Dim ProcSm = 7
        Dim pageWhere As String = ""
        Dim cx As Integer = 0
        Dim g As New torvelin.dbonet.DbAccess
        g.Open()
        g.ConnectionSX()
        pageWhere = GetPageWhere()
        If pageWhere <> "" Then
            pageWhere = "where " & pageWhere
        End If
        Dim dr As SqlDataReader = g.ExecuteReader("select count(a_id) as zongshu from [ajg] " & pageWhere)
        If IsNothing(dr) Then
            g.Close()
            dr?.Close()
            dr?.Dispose()
            Return 0
        Else
            If dr.Read Then
                cx = dr.Item("zongshu").ToString().Trim
            End If
        End If
        g.Close()
        dr.Close()
        dr.Dispose()
        Return cx
    End Function
    ''' <summary>
    ''' Builds the WHERE text without the word "where". For each rjb row, r_sbm is kept only if it
    ''' equals an entry of g.strTrat() split on ", ". For example, the list "A, B" with rows A and C
    ''' gives "a_klssrj='A'". A repeated row adds a repeated OR term. This runs twice per bind, once
    ''' for the count and once for the data.
    ''' </summary>
    Function GetPageWhere() As String
        Dim ProcSm = 15
        Dim pageWhere As String = ""
        If ttbSearch.Text <> "" Then pageWhere = " (a_klmc like '%" & g.QueStr(ttbSearch.Text) & "%' or a_klkt like '%" & g.QueStr(ttbSearch.Text) & "%')"
        Dim sql As String
        Dim i As Integer

        Dim jg As New torvelin.dbonet.DbAccess
        sql = "" '所属总代
        Dim klss_zd As String = ""

        jg.Open()
        jg.ConnectionSX()
        Dim dr As SqlDataReader = jg.ExecuteReader("select r_sbm from [rjb] order by r_id desc")
        If IsNothing(dr) Then
            jg.Close()
            dr?.Close()
            dr?.Dispose()
            ' When no reader is returned, the user is sent to the login page instead of getting a
            ' filter.
            Response.Redirect("../Login.aspx")
            Response.End()
        End If
        Do While dr.Read
            klss_zd = dr.Item("r_sbm").ToString().Trim
            Dim UserArray() As String = Split(g.strTrat(), ", ")
            For i = 0 To UBound(UserArray)
                If UserArray(i) = klss_zd Then
                    If sql = "" Then
                        sql = "a_klssrj='" & Replace(klss_zd, "'", "''") & "'"
                    Else
                        sql = sql & " or a_klssrj='" & Replace(klss_zd, "'", "''") & "'"
                    End If
                End If
            Next
        Loop
        jg.Close()
        dr.Close()
        dr.Dispose()
        ' If nothing matched, this fallback keeps the "and (...)" group valid.
        If sql = "" Then sql = "a_klssrj=''"
        If pageWhere = "" Then
            pageWhere = "(a_zt=0 or (a_zt=2 and a_klssdl='" & Replace(getalr, "'", "''") & "')) and (" & sql & ")"
        Else
            pageWhere = "(a_zt=0 or (a_zt=2 and a_klssdl='" & Replace(getalr, "'", "''") & "')) and (" & sql & ") and " & pageWhere
        End If
        Return pageWhere
    End Function
    ''' <summary>
    ''' int_yeshu is the page number and int_yeshuc1 is the page size. They are passed to SqlPage as
    ''' size and then page, ordered by a_id.
    ''' </summary>
    Private Function GetData(ByVal int_yeshu As Integer, ByVal int_yeshuc1 As Integer) As DataTable
        Dim g As New torvelin.dbonet.DbAccess
        Dim SqlStr As String = ""
        SqlStr = g.SqlPage("[ajg]", GetPageWhere(), "a_id", int_yeshuc1, int_yeshu)
        g.Open()
        g.ConnectionSX()
        Dim ds As DataSet = g.Query(SqlStr)
        g.Close()
        Return ds.Tables(0).Copy
    End Function

    Protected Sub rptList_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptList.ItemCommand
    End Sub

    Protected Sub ButtonttbSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonttbSearch.Click
        Call bandRepeater(0)
    End Sub

    Protected Sub LinkButtonFirst_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LinkButtonFirst.Click
        nowAllPage = 1
        Call bandRepeater(0)
    End Sub

    Protected Sub LinkButtonUp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LinkButtonUp.Click
        ' Moves relative to the page shown in the label; going past either end is clamped in
        ' bandRepeater.
        nowAllPage = proc_getLabelNowPage() - 1
        Call bandRepeater(0)
    End Sub

    Protected Sub LinkButtonDown_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LinkButtonDown.Click
        nowAllPage = proc_getLabelNowPage() + 1
        Call bandRepeater(0)
    End Sub

    Protected Sub LinkButtonTail_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LinkButtonTail.Click
        Call bandRepeater(1)
    End Sub

    Protected Sub TextBoxGoTo_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Text that is not a number keeps the current page.
        If Not Integer.TryParse(TextBoxGoTo.Text, nowAllPage) Then nowAllPage = proc_getLabelNowPage()
        Call bandRepeater(0)
    End Sub
    ''' <summary>
    ''' The label holds "current/total", so the part before "/" is the page number.
    ''' </summary>
    Public Function proc_getLabelNowPage() As Integer '获取LabelNowAllPage的当前页数
        Dim co_r() As String
        co_r = Split(LabelNowAllPage.Text, "/")
        Return CInt(co_r(0))
    End Function
    ''' <summary>
    ''' Compares as strings. Every value other than "0", "1" or "2" shows as closed. Only rows with
    ''' a_zt 0 or 2 pass this page's filter.
    ''' </summary>
    Protected Function Geta_zt(ByVal value) As String        '根据a_zt返回状态
        Dim ProcSm = 11
        If value = "0" Then
            Return "全部可用"
        ElseIf value = "1" Then
            Return "<font color='#0000FF'>管理可用</font>"
        ElseIf value = "2" Then
            Return "<font color='#0000FF'>代理可用</font>"
        Else
            Return "<font color='#FF0000'>关闭使用</font>"
        End If
    End Function
    ''' <summary>
    ''' Any code other than 0 to 3 shows the unknown-error text.
    ''' </summary>
    Protected Function Geta_klws(ByVal value) As String        '根据a_klws返回卡密位数
        Dim ProcSm = 13
        If value = 0 Then
            Return "32位[字母+数字]"
        ElseIf value = 1 Then
            Return "16位[字母+数字]"
        ElseIf value = 2 Then
            Return "32位[-纯字母--]"
        ElseIf value = 3 Then
            Return "32位[-纯数字--]"
        Else
            Return "未知错误"
        End If
    End Function
End Class
