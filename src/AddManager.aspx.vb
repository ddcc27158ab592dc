Partial Public Class AddManager
    Inherits System.Web.UI.Page
    Private helper As New dbonet.CommonClass
    Private manager As String

    ''' <summary>
    ''' The manager name from the cookies becomes the parent agent for limited users and the name
    ''' written to the log.
    ''' </summary>
    Protected Sub AddManager_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        manager = helper.CheckManagerCookies(Me.Page)
    End Sub

    ''' <summary>
    ''' Validates the form and creates a glb account with an MD5-hashed password.
    ''' </summary>
    Protected Sub ButtonServe_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonServe.Click
        Dim password As String = ""
        Dim software As String = ""
        Dim account As String = ""

        Dim level As String = helper.CheckStr(TextBoxdj.Text)
        Dim balance As String = helper.CheckStr(TextBoxyue.Text)
        Dim spent As String = helper.CheckStr(TextBoxyxf.Text)
        Dim accountType As String = helper.CheckStr(RadioButtonListlx.SelectedValue)
        Dim allowAdd As String = helper.CheckStr(RadioButtonListzd.SelectedValue)
        Dim parentAgent As String = helper.CheckStr(TextBoxsjdl.Text)

        ' Users below level 1 need CanAddAgent. Their new account is forced to type "0" with
        ' themselves as parent, whatever the form says.
        If helper.GetLevel() <> 1 Then
            If Not helper.CanAddAgent() Then
                helper.showmsg(Me.Page, "无权限添加代理.")
                Return
            Else
                accountType = "0"
                parentAgent = Me.manager
            End If
        End If

        ' Level, balance and spent are placed in the insert without quotes, so each must pass
        ' IsNumber first.
        If Not helper.IsNumber(level) Then
            helper.showmsg(Me.Page, "账号等级输入错误,只能输入数字.")
            Return
        End If
        If Not helper.IsNumber(balance) Then
            helper.showmsg(Me.Page, "账号余额输入错误,只能输入数字.")
            Return
        End If
        If Not helper.IsNumber(spent) Then
            helper.showmsg(Me.Page, "已消费额输入错误,只能输入数字.")
            Return
        End If

        Dim state As String = helper.CheckStr(RadioButtonListzt.SelectedValue)
        Dim stateValue, typeValue, addValue As Integer
        ' State, type and the allow-add flag must parse as integers. They are written with
        ' InvariantCulture so the SQL text does not depend on the server culture.
        If Not Integer.TryParse(state, stateValue) OrElse Not Integer.TryParse(accountType, typeValue) OrElse Not Integer.TryParse(allowAdd, addValue) Then
            helper.showmsg(Me.Page, "添加失败.")
            Return
        End If

        Dim db As New dbonet.CommonClass
        db.SetConfigConn()
        account = db.CheckStr(TextBoxzh.Text)
        password = db.CheckStr(TextBoxmm.Text)

        If account = "" Or password = "" Then
            helper.showmsg(Me.Page, "用户名或密码不能为空.")
            Return
        End If
        ' This duplicate check on g_zh runs before the insert, so an existing account name stops
        ' here.
        Dim checkSql As String = "select g_id from [glb] where g_zh='" + account + "'"
        If db.CheckDB(checkSql) Then
            helper.showmsg(Me.Page, "此账号已经存在.")
            Return
        End If


        db.InitConn()
        ' g_ssrj is written as an empty string, because software is never assigned after its
        ' declaration.
        Dim insertSql As String = "insert into glb (g_zh,g_mm,g_dj,g_yue,g_yxf,g_bz,g_zt,g_lx,g_ssrj,g_tjzd,g_sjdl) values ('" + account + "','" + (db.MD5(password)) + "'," + level + "," + balance + "," + spent + ",'" + helper.CheckStr(TextBoxbz.Text) + "'," + stateValue.ToString(System.Globalization.CultureInfo.InvariantCulture) + "," + typeValue.ToString(System.Globalization.CultureInfo.InvariantCulture) + ",'" + software + "'," + addValue.ToString(System.Globalization.CultureInfo.InvariantCulture) + ",'" + parentAgent + "')"
        If (db.Execute(insertSql) > 0) Then
            ' Both paths show the same message. Only the log text tells an agent-only add apart
            ' from a level-1 add.
            If helper.GetLevel() <> 1 Then
                helper.AdminsLog(Me.manager, "", "添加代理账号成功")
                helper.showmsg(Me.Page, "添加成功.")
            Else
                helper.AdminsLog(Me.manager, "", "添加管理/代理账号成功")
                helper.showmsg(Me.Page, "添加成功.")
            End If
        Else
            helper.showmsg(Me.Page, "添加失败.")
        End If


        db.DBCommitTrans()
        db.CloseConn()
    End Sub
End Class
