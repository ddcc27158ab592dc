Imports System
Imports System.Data
Imports System.Data.SqlClient 
Imports System.Web 
Imports System.Web.UI 
Imports System.Web.UI.WebControls 

Partial Public Class Dl_AddUser
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Helper used for filtering, message boxes, log entries and the GetDLRJ list.
    ''' </summary>
    Dim myconn As New dbonet.DbHelper
    Dim dl_zh As String
    Protected Sub Dl_AddUser_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        dl_zh = myconn.GetZH(Me.Page)
        If IsPostBack Then
        Else
            ' The list is filled only on the first request, and it is kept across postbacks.
            InitDropDownlist()
        End If
    End Sub

   
    ''' <summary>
    ''' Builds a two-column table, text f (r_mc-r_sbm) and value r_sbm, from rjb rows ordered by
    ''' r_id descending, keeping only codes that appear in GetDLRJ.
    ''' </summary>
    Private Sub InitDropDownlist()

        Dim dt As New DataTable()
        Dim dcName As DataColumn = New DataColumn("f", GetType(System.String))
        Dim dcSex As DataColumn = New DataColumn("r_sbm", GetType(System.String))

        dt.Columns.Add(dcName)
        dt.Columns.Add(dcSex)

        Dim TestConn As New dbonet.DbHelper
        Dim RjOneID As String = ""
        TestConn.InitConnection()
        TestConn.ConnectDatabase()  '打开数据库 
        Dim DR As SqlClient.SqlDataReader = TestConn.DbExecuteForRecord("select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] order by r_id desc")
        ' On a null reader the user is sent to the login page; Response.End stops the request
        ' before the loop is reached.
        If IsNothing(DR) = True Then
            TestConn.closeconn()
            DR?.Close()  '关闭Datareader
            DR?.Dispose()  '释放资源
            Response.Redirect("../Login.aspx")
            Response.End()
        End If

        
        'DR.Read()方法获取的记录不为空
        While DR.Read() '再次循环记录
            RjOneID = DR("r_sbm").ToString().Trim()

            Dim arrySubstr() As String
            ' GetDLRJ is called and split once per rjb row, on comma plus space: "A1, B2" gives A1
            ' and B2. Each matching element adds a row, so a code listed twice appears twice.
            arrySubstr = Split(myconn.GetDLRJ(), ", ")
            Dim ii As Integer
            For ii = 0 To UBound(arrySubstr)
                If arrySubstr(ii) = RjOneID Then
                    Dim myrow As DataRow
                    myrow = dt.NewRow()
                    myrow(0) = DR("f").ToString().Trim()
                    myrow(1) = RjOneID
                    dt.Rows.Add(myrow)
                End If
            Next

        End While
        TestConn.closeconn()  '关闭数据库
        DR.Close()  '关闭Datareader
        DR.Dispose()  '释放资源

        DropDownListrj.DataTextField = "f"
        DropDownListrj.DataValueField = "r_sbm"
        DropDownListrj.DataSource = dt
        DropDownListrj.DataBind()
        DropDownListrj.SelectedValue = ""

        ' DataBind has already copied the rows into list items, so the table can be cleared here.
        dt.Clear()
        dt.Dispose()

    End Sub


    ''' <summary>
    ''' Inserts a yhb row for the selected r_sbm after checking that the code is in GetDLRJ and that
    ''' the y_zh and y_ssrj pair is unused.
    ''' </summary>
    Protected Sub ButtonServe_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonServe.Click

        ' Filtered once and reused by both the permission check and the insert.
        Dim Dl_SSRJ As String = myconn.SqlFilter(DropDownListrj.SelectedValue)


        Dim RJisyour As Integer = 0

        Dim arrySubstr() As String
        arrySubstr = Split(myconn.GetDLRJ(), ", ")
        Dim ii As Integer
        ' The match is exact and case-sensitive, so a value passes only if GetDLRJ contains it
        ' element for element.
        For ii = 0 To UBound(arrySubstr)
            If arrySubstr(ii) = Dl_SSRJ Then
                RJisyour = 1
                Exit For
            End If
        Next

        If RJisyour = 0 Then
            myconn.SubMessagebox(Me.Page, "无权操作该软件.")
            Exit Sub
        End If


        Dim myconn1 As New dbonet.DbHelper '会员账号不能重复在同一软件里，会员账号是唯一的
        myconn1.InitConnection()

        ' The check is on the y_zh and y_ssrj pair, so the same y_zh can exist under a different
        ' code.
        If myconn1.DbExecuteForRecordExist("select y_id from [yhb] where y_zh='" & myconn.SqlFilter(TextBoxzh.Text) & "' and y_ssrj='" & myconn.SqlFilter(DropDownListrj.SelectedValue) & "'") = True Then
            myconn.SubMessagebox(Me.Page, "此账号已经被使用.")
            Exit Sub
        End If

        myconn1.ConnectDatabase()  '打开数据库
        Dim executecount As Integer
        Dim strsql As String
        ' New rows start with y_zt 1 and y_lx and y_zx 0, take server time for the four date
        ' columns, and store dl_zh in y_ssdl.
        strsql = "insert into yhb " & _
        "(y_zh,y_mm,y_jqm,y_ip,y_dq,y_ssrj,y_bz,y_zt,y_lx,y_zx,y_cz,y_jubing,y_jbsj,y_ssdl) " & _
        "values ('" & myconn.SqlFilter(TextBoxzh.Text) & "','" & myconn.SqlFilter(TextBoxmm.Text) & "','" & myconn.SqlFilter(TextBoxjqm.Text) & "','" & myconn.SqlFilter(TextBoxip.Text) & "',GetDate(),'" & Dl_SSRJ & "','" & myconn.SqlFilter(TextBoxyxh.Text) & "',1,0,0,GetDate(),GetDate(),GetDate(),'" & dl_zh & "')"

        executecount = myconn1.SqlExecute(strsql)

        If executecount > 0 Then
            ' A log entry is written only when the insert affects a row.
            myconn.AddLogs(dl_zh, Dl_SSRJ, "成功添加会员账号:" & myconn.SqlFilter(TextBoxzh.Text))
            myconn.SubMessagebox(Me.Page, "添加账号成功.")

        Else
            myconn.SubMessagebox(Me.Page, "添加账号失败.")
        End If

        ' Runs on both outcomes of the insert.
        myconn1.ClearCommand()
        myconn1.closeconn()


    End Sub

  
End Class
