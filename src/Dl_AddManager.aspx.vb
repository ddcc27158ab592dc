Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Web.UI.WebControls
Partial Public Class Dl_AddManager
    Inherits System.Web.UI.Page

    Dim gtp As New torvelin.dbonet.DbHelper
    Dim dl As String


    ''' <summary>
    ''' dl is set on every request and becomes the new account's g_sjdl.
    ''' </summary>
    Protected Sub Dl_AddManager_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        dl = gtp.GetLogin(Page)

        If Not IsPostBack Then

        End If
    End Sub

    ''' <summary>
    ''' Creates a sub-agent account owned by the current agent after permission, level and status
    ''' checks. The new row starts with zero balance and zero spend.
    ''' </summary>
    Protected Sub ButtonServe_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonServe.Click
        If gtp.GetPurview() = False Then
            gtp.JsTips(Page, "您没有添加子代理的权限.")
            Exit Sub
        End If

        Dim zdl As String = ""
        Dim mm As String = ""
        Dim xh As String = ""


        Dim djs As String = gtp.SqlEncode(TextBoxdj.Text)
        If gtp.CounterSrnumber1(djs) = False Then
            gtp.JsTips(Page, "账号等级输入错误,只能输入数字.")
            Exit Sub
        End If
        ' The level is compared numerically with the agent's own level; a lower value is refused,
        ' while an equal or higher value passes.
        If CType(djs, Double) < gtp.GetDaili Then
            gtp.JsTips(Page, "账号等级不能小于自身等级.")
            Exit Sub
        End If

        Dim zts As Integer
        Dim zds As Integer
        ' Both radio values must parse as integers; they are then written with the invariant
        ' culture so the SQL text uses plain digits.
        If Not Integer.TryParse(RadioButtonListzt.SelectedValue, zts) OrElse Not Integer.TryParse(RadioButtonListzd.SelectedValue, zds) Then
            gtp.JsTips(Page, "账号状态选择错误.")
            Exit Sub
        End If

        Dim gbl As New torvelin.dbonet.DbHelper
        gbl.connectionsucai()


        xh = gbl.SqlEncode(TextBoxzh.Text)
        mm = gbl.SqlEncode(TextBoxmm.Text)

        If xh = "" Or mm = "" Then
            gtp.JsTips(Page, "账号或密码不能为空.")
            Exit Sub
        End If

        ' Account names must be unique in glb; a match stops the request before insertion.
        If gbl.IsExist("select g_id from [glb] where g_zh='" & xh & "'") = True Then
            gtp.JsTips(Page, "此账号已经存在.")
            Exit Sub
        End If
        gbl.dbopensucai()


        ' The password is stored as gbl.GetMD5 of the escaped input. g_ssrj gets the empty zdl
        ' value and g_lx is fixed at 0.
        Dim SQLstring As String = "insert into glb (g_zh,g_mm,g_dj,g_yue,g_yxf,g_bz,g_zt,g_lx,g_ssrj,g_tjzd,g_sjdl) values ('" & xh & "','" & gbl.GetMD5(mm) & "'," & djs & ",0,0,'" & gtp.SqlEncode(TextBoxbz.Text) & "'," & zts.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",0,'" & zdl & "'," & zds.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",'" & dl & "')"

        ' A log entry is written only when the insert affects a row.
        If gbl.SqlExecute(SQLstring) > 0 Then
            gtp.AddRiZhi(dl, "", "添加子代理账号成功")
            gtp.JsTips(Page, "添加成功.")
        Else
            gtp.JsTips(Page, "添加失败.")
        End If

        gbl.dbclose()
        gbl.dbclosesucai()

    End Sub


End Class
