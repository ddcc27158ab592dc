Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Page for adding a software record. On load it records the current user and, when CheckUserGrade
''' is not 1, fills the owner box with a notice. On save it passes each form value through CheckStr,
''' sets non-integer numeric inputs to 0, and checks the identifier and name. It then rejects an
''' identifier already in rjb, inserts the row and logs the result. The user value set on load is
''' used again as the owner and the log author.
''' </summary>
Public Class AddSoft
    Inherits System.Web.UI.Page
    Dim g As New torvelin.dbonet.DbHelper
    Dim user As String
    Protected Sub AddSoft_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' This runs on every request, including postbacks, because ButtonServe_Click reads user.
        user = g.CheckUserLimit(Page)

        If Not IsPostBack Then
            If g.CheckUserGrade <> 1 Then
                TextBoxr_sszz.Text = "无需填写此项."
            End If
        End If
    End Sub

    Protected Sub ButtonServe_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonServe.Click
        Dim gazhong As New dbonet.DbHelper

        Dim sy As String = gazhong.CheckStr(TextBoxr_sy.Text)
        Dim sysj As String = gazhong.CheckStr(TextBoxr_sysj.Text)
        Dim zssj As String = gazhong.CheckStr(TextBoxr_zssj.Text)
        Dim zbksj As String = gazhong.CheckStr(TextBoxr_zbksj.Text)
        Dim tgtime1 As String = gazhong.CheckStr(TextBoxr_tgtime1.Text)
        Dim tgtime2 As String = gazhong.CheckStr(TextBoxr_tgtime2.Text)
        Dim sszz As String = gazhong.CheckStr(TextBoxr_sszz.Text)
        ' When the grade is not 1, the owner is always the current user, whatever the box holds.
        If g.CheckUserGrade <> 1 Then
            sszz = user
        End If

        ' Any non-integer input becomes "0" through implicit conversion, so the insert gets a
        ' numeric literal; for example, "abc" becomes 0.
        If Not g.IsInt(sy) Then
            sy = 0
        End If
        If Not g.IsInt(sysj) Then
            sysj = 0
        End If
        If Not g.IsInt(zssj) Then
            zssj = 0
        End If
        If Not g.IsInt(zbksj) Then
            zbksj = 0
        End If
        If Not g.IsInt(tgtime1) Then
            tgtime1 = 0
        End If
        If Not g.IsInt(tgtime2) Then
            tgtime2 = 0
        End If
        Dim sbm As String = ""

        sbm = gazhong.CheckStr(TextBoxr_sbm.Text)
        ' The length check runs before the empty check, and both exit before the database is
        ' opened.
        If sbm.Length > 10 Then
            g.ShowMessage(Page, "软件识别码长度不能超过10位.")
            Exit Sub
        End If
        If sbm = "" Then
            g.ShowMessage(Page, "软件识别码不能为空.")
            Exit Sub
        End If
        If gazhong.CheckStr(TextBoxr_mc.Text) = "" Then
            g.ShowMessage(Page, "软件名称不能为空.")
            Exit Sub
        End If
        gazhong.OpenDB()
        Dim exists As Boolean
        ' An existing row with the same identifier stops the save, and the database is closed on
        ' this exit path.
        exists = gazhong.GetOneResult("select r_id from [rjb] where r_sbm='" & sbm & "'")
        If exists Then
            g.ShowMessage(Page, "此软件识别码已经存在.")
            gazhong.CloseDB()
            Exit Sub
        End If
        gazhong.Cancel()
        ' Text boxes are inserted in quotes, while list selections and numbers are not, so those
        ' must be numeric. Values follow the column order exactly.
        Dim sSql As String = "insert into rjb (r_mc,r_sbm,r_bb,r_gxdz,r_xytz,r_gg,r_jtsj,r_zt,r_zcms,r_bdms,r_sy,r_sysj,r_szby,r_zssj,r_gxfs,r_xyzt,r_zbksj,r_tgtime1,r_tgtime2,r_more,r_jbms,r_sszz) values ('" & gazhong.CheckStr(TextBoxr_mc.Text) & "','" & sbm & "','" & gazhong.CheckStr(TextBoxr_bb.Text) & "','" & gazhong.CheckStr(TextBoxr_gxdz.Text) & "','" & gazhong.CheckStr(TextBoxr_xytz.Text) & "','" & gazhong.CheckStr(TextBoxr_gg.Text) & "','" & gazhong.CheckStr(TextBoxr_jtsj.Text) & "'," & gazhong.CheckStr(DropDownListr_zt.SelectedValue) & "," & gazhong.CheckStr(DropDownListr_zcms.SelectedValue) & "," & gazhong.CheckStr(DropDownListr_bdms.SelectedValue) & "," & sy & "," & sysj & "," & gazhong.CheckStr(RadioButtonListr_szby.SelectedValue) & "," & zssj & "," & gazhong.CheckStr(RadioButtonListr_gxfs.SelectedValue) & "," & gazhong.CheckStr(DropDownListr_xyzt.SelectedValue) & "," & zbksj & "," & tgtime1 & "," & tgtime2 & "," & gazhong.CheckStr(RadioButtonListduo.SelectedValue) & "," & gazhong.CheckStr(DropDownListr_jbms.SelectedValue) & ",'" & sszz & "')"

        ' A positive affected-row count counts as success and adds a log entry keyed by the user
        ' and the identifier.
        If gazhong.ExecSql(sSql) > 0 Then
            g.AddLog(user, sbm, "成功添加软件识别码:" & sbm)
            g.ShowMessage(Page, "添加成功.")
        Else
            g.ShowMessage(Page, "添加失败.")
        End If
        ' The database is closed whether the insert succeeded or failed.
        gazhong.CloseDB()
        gazhong.Close()

    End Sub
End Class
