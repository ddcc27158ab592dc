Public Partial Class Dl_Changed
    Inherits System.Web.UI.Page
    Dim gf As New torvelin.dbonet.GFunction
    Dim Zh As String
    Protected Sub Dl_Changed_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Zh = gf.Login_Compartence(Page)
    End Sub

    Protected Sub ButtonServe_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonServe.Click
        ' Mismatched new passwords stop here before any database access.
        If TextBoxxs.Text <> TextBoxqr.Text Then
            gf.showmsg(Page, "两次输入的密码不同.")
            Exit Sub
        End If
        Dim gf3 As New torvelin.dbonet.GFunction
        gf3.DbConn()
        ' The old password is checked by passing the entered text through CoreMD5 and matching it
        ' against g_mm for this account; a False result ends the change.
        If gf3.ExeScalar("select g_id from [glb] where g_zh='" & Replace(Zh, "'", "''") & "' and g_mm='" & torvelin.dbonet.GFunction.CoreMD5(TextBoxys.Text) & "'") = False Then
            gf.showmsg(Page, "原始密码错误.")
            Exit Sub
        End If
        gf3.OpenDB()
        Dim sql As String = "update glb set g_mm='" & torvelin.dbonet.GFunction.CoreMD5(TextBoxxs.Text) & "' where g_zh='" & Replace(Zh, "'", "''") & "'"
        ' The change counts as done only when at least one row was updated, and only then is it
        ' logged through WriteJilu.
        If gf3.ExeNonQuery(sql) > 0 Then
            gf.WriteJilu(Zh, "", "管理列表,修改自身密码成功")
            gf.showmsg(Page, "修改成功.")
        Else
            gf.showmsg(Page, "修改失败.")
        End If
        gf3.CloseRs()
        gf3.CloseDB()

    End Sub
End Class
