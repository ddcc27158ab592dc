Partial Public Class AddManager
    Inherits System.Web.UI.Page
    Private helper As New dbonet.GClass1
    Private manager As String

    Protected Sub AddManager_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        manager = helper.method_34(Me.Page)
    End Sub

    Protected Sub ButtonServe_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonServe.Click
        Dim password As String = ""
        Dim software As String = ""
        Dim account As String = ""

        Dim level As String = helper.method_33(TextBoxdj.Text)
        Dim balance As String = helper.method_33(TextBoxyue.Text)
        Dim spent As String = helper.method_33(TextBoxyxf.Text)
        Dim accountType As String = helper.method_33(RadioButtonListlx.SelectedValue)
        Dim allowAdd As String = helper.method_33(RadioButtonListzd.SelectedValue)
        Dim parentAgent As String = helper.method_33(TextBoxsjdl.Text)

        If helper.method_42() <> 1 Then
            If Not helper.method_41() Then
                helper.method_51(Me.Page, "无权限添加代理.")
                Return
            Else
                accountType = "0"
                parentAgent = Me.manager
            End If
        End If

        If Not helper.method_58(level) Then
            helper.method_51(Me.Page, "账号等级输入错误,只能输入数字.")
            Return
        End If
        If Not helper.method_58(balance) Then
            helper.method_51(Me.Page, "账号余额输入错误,只能输入数字.")
            Return
        End If
        If Not helper.method_58(spent) Then
            helper.method_51(Me.Page, "已消费额输入错误,只能输入数字.")
            Return
        End If

        Dim state As String = helper.method_33(RadioButtonListzt.SelectedValue)
        Dim stateValue, typeValue, addValue As Integer
        If Not Integer.TryParse(state, stateValue) OrElse Not Integer.TryParse(accountType, typeValue) OrElse Not Integer.TryParse(allowAdd, addValue) Then
            helper.method_51(Me.Page, "添加失败.")
            Return
        End If

        Dim db As New dbonet.GClass1
        db.method_8()
        account = db.method_33(TextBoxzh.Text)
        password = db.method_33(TextBoxmm.Text)

        If account = "" Or password = "" Then
            helper.method_51(Me.Page, "用户名或密码不能为空.")
            Return
        End If
        Dim checkSql As String = "select g_id from [glb] where g_zh='" + account + "'"
        If db.method_16(checkSql) Then
            helper.method_51(Me.Page, "此账号已经存在.")
            Return
        End If


        db.method_4()
        Dim insertSql As String = "insert into glb (g_zh,g_mm,g_dj,g_yue,g_yxf,g_bz,g_zt,g_lx,g_ssrj,g_tjzd,g_sjdl) values ('" + account + "','" + (db.method_31(password)) + "'," + level + "," + balance + "," + spent + ",'" + helper.method_33(TextBoxbz.Text) + "'," + stateValue.ToString(System.Globalization.CultureInfo.InvariantCulture) + "," + typeValue.ToString(System.Globalization.CultureInfo.InvariantCulture) + ",'" + software + "'," + addValue.ToString(System.Globalization.CultureInfo.InvariantCulture) + ",'" + parentAgent + "')"
        If (db.method_11(insertSql) > 0) Then
            If helper.method_42() <> 1 Then
                helper.method_47(Me.manager, "", "添加代理账号成功")
                helper.method_51(Me.Page, "添加成功.")
            Else
                helper.method_47(Me.manager, "", "添加管理/代理账号成功")
                helper.method_51(Me.Page, "添加成功.")
            End If
        Else
            helper.method_51(Me.Page, "添加失败.")
        End If


        db.method_0()
        db.method_6()
    End Sub
End Class
