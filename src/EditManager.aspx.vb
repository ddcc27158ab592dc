Imports System.Data.SqlClient
Public Class EditManager
    Inherits System.Web.UI.Page
    Dim binfo As New torvelin.dbonet.DBClass
    ''' <summary>
    ''' Filled on every request by the Load handler, postbacks included, so the save handler can use
    ''' it to scope its update and to write the log entry.
    ''' </summary>
    Dim MySessionlogin As String
    Protected Sub EditManager_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim itotality As Int32
        itotality = 12
        MySessionlogin = binfo.f_user(Me.Page)
        
        ' Fields are filled only on the first request; on postback the controls keep the user's
        ' edits, which the save handler reads.
        If Not IsPostBack Then
            Dim strbinding As String = ""
            ' When f_dljb returns anything other than 1, the lookup is limited to rows whose
            ' g_sjdl or g_zh equals the current login; level 1 can load any row.
            If binfo.f_dljb <> 1 Then
                strbinding = " and (g_sjdl='" & MySessionlogin & "' or g_zh='" & MySessionlogin & "')"
            End If
            Dim g_id As String = binfo.inputtext(Request("id"))
            Dim idValue As Long
            ' A non-numeric id such as "12a" stops the load before any query is built; the SQL
            ' uses the filtered text g_id, not idValue.
            If Not Long.TryParse(g_id, idValue) Then
                binfo.msgbox(Me.Page, "读取数据错误.")
                Exit Sub
            End If
            Dim binfoO As New torvelin.dbonet.DBClass
            binfoO.xconn()
            binfoO.ResetIt()
            Dim dr As SqlDataReader = binfoO.ReadDB("select * from [glb] where g_id=" & g_id & strbinding)
            ' A null reader is treated as a read failure, and the connection is closed before the
            ' message is shown.
            If IsNothing(dr) Then
                binfoO.ExitDBNet()
                binfo.msgbox(Me.Page, "读取数据错误.")
                Exit Sub
            Else
                ' If no row matches the id or the scope filter, the controls stay empty and no
                ' message is shown.
                If dr.Read Then
                    TextBoxzh.Text = dr("g_zh").ToString.Trim
                    TextBoxdj.Text = dr("g_dj").ToString.Trim
                    TextBoxyxf.Text = dr("g_yxf").ToString.Trim
                    TextBoxyue.Text = dr("g_yue").ToString.Trim
                    TextBoxsjdl.Text = dr("g_sjdl").ToString.Trim
                    TextBoxbz.Text = dr("g_bz").ToString.Trim
                    ' The text of g_zt is converted to Boolean when passed to f_n, which maps it
                    ' to the "1"/"0" values of the radio list; g_lx is used as stored text.
                    RadioButtonListzt.SelectedValue = f_n(dr("g_zt").ToString.Trim)
                    RadioButtonListlx.SelectedValue = dr("g_lx").ToString.Trim
                    RadioButtonListzd.SelectedValue = f_n(dr("g_tjzd").ToString.Trim)
                End If
                binfoO.ExitDBNet()
                dr.Close()
                dr.Dispose()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Maps a Boolean to the radio list values, so True gives "1" and False gives "0".
    ''' </summary>
    Function f_n(ByVal bool_type As Boolean) As String
        Dim itotality As Int32
        itotality = 2
        If bool_type = True Then
            Return "1"
        Else
            Return "0"
        End If
    End Function
    ''' <summary>
    ''' Validates input, checks that the account name is unique, then builds a single UPDATE whose
    ''' column set depends on the caller's level and on whether a new password was typed.
    ''' </summary>
    Protected Sub ButtonServe_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonServe.Click
        Dim itotality As Int32
        itotality = 15
        Dim t_mm As String, t_zh As String
        t_mm = "" : t_zh = ""

        Dim dj As String, yue As String, yxf As String

        dj = binfo.inputtext(TextBoxdj.Text)
        yue = binfo.inputtext(TextBoxyue.Text)
        yxf = binfo.inputtext(TextBoxyxf.Text)
        ' Level, balance and spent amount go into the SQL unquoted, so each must pass is_int; the
        ' first one that fails ends the save.
        If binfo.is_int(dj) = False Then
            binfo.msgbox(Me.Page, "账号等级输入错误,只能输入数字.")
            Exit Sub
        End If
        If binfo.is_int(yue) = False Then
            binfo.msgbox(Me.Page, "账号余额输入错误,只能输入数字.")
            Exit Sub
        End If
        If binfo.is_int(yxf) = False Then
            binfo.msgbox(Me.Page, "已消费额输入错误,只能输入数字.")
            Exit Sub
        End If
        Dim idValue As Long
        ' The id is read again from the request on save, and a non-numeric id aborts before any
        ' query.
        If Not Long.TryParse(binfo.inputtext(Request("id")), idValue) Then
            binfo.msgbox(Me.Page, "保存失败.")
            Exit Sub
        End If

        Dim t_sjdl As String, str_mm As String

        Dim strbinding As String = ""
        If binfo.f_dljb <> 1 Then
            strbinding = " and (g_sjdl='" & MySessionlogin & "' or g_zh='" & MySessionlogin & "')"
        End If
        Dim sql As String
        Dim binfoA As New torvelin.dbonet.DBClass
        binfoA.xconn()
        t_zh = binfoA.inputtext(Me.TextBoxzh.Text)
        t_mm = binfoA.inputtext(Me.TextBoxmm.Text)
        If t_zh = "" Then binfo.msgbox(Me.Page, "用户名不能为空.") : Exit Sub
        ' Any other row with the same account name, meaning a different g_id, blocks the save.
        If binfoA.yesrec("select g_id from [glb] where g_zh='" & t_zh & "' and g_id<>" & binfo.inputtext(Request("id"))) = True Then
            binfo.msgbox(Me.Page, "此账号已经存在.")
            Exit Sub
        End If
        binfoA.ResetIt()
        str_mm = ""
        ' A blank password field leaves g_mm out of the UPDATE, which keeps the stored value;
        ' otherwise the text is passed through f_md5 first.
        If t_mm <> "" Then
            str_mm = binfoA.f_md5(t_mm)
        End If
        ' Below level 1, level, balance and spent are always updated. Account name, note, status
        ' and g_tjzd are added only when the edited id differs from f_wid. g_lx and g_sjdl are
        ' never changed here, and the WHERE clause keeps the same scope as the load.
        If binfo.f_dljb <> 1 Then
            t_sjdl = ""
            If binfo.f_wid <> binfo.inputtext(Request("id")) Then
                t_sjdl = ",g_zh='" & t_zh & "',g_bz='" & binfo.inputtext(Me.TextBoxbz.Text) & "',g_zt=" & binfo.inputtext(Me.RadioButtonListzt.SelectedValue) & ",g_tjzd=" & binfo.inputtext(Me.RadioButtonListzd.SelectedValue)
            End If
            If str_mm <> "" Then
                sql = "update glb set g_mm='" & str_mm & "',g_dj=" & dj & ",g_yue=" & yue & ",g_yxf=" & yxf & t_sjdl & " where g_id=" & binfo.inputtext(Request("id")) & strbinding
            Else
                sql = "update glb set g_dj=" & dj & ",g_yue=" & yue & ",g_yxf=" & yxf & t_sjdl & " where g_id=" & binfo.inputtext(Request("id")) & strbinding
            End If

        Else
            ' Level 1 sets every column, g_lx and g_sjdl included, with no scope filter in the
            ' WHERE clause.
            If str_mm <> "" Then
                sql = "update glb set g_zh='" & t_zh & "',g_mm='" & str_mm & "',g_dj=" & dj & ",g_yue=" & yue & ",g_yxf=" & yxf & ",g_bz='" & binfo.inputtext(Me.TextBoxbz.Text) & "',g_zt=" & binfo.inputtext(Me.RadioButtonListzt.SelectedValue) & ",g_lx=" & binfo.inputtext(Me.RadioButtonListlx.SelectedValue) & ",g_tjzd=" & binfo.inputtext(Me.RadioButtonListzd.SelectedValue) & ",g_sjdl='" & binfo.inputtext(Me.TextBoxsjdl.Text) & "' where g_id=" & binfo.inputtext(Request("id"))
            Else
                sql = "update glb set g_zh='" & t_zh & "',g_dj=" & dj & ",g_yue=" & yue & ",g_yxf=" & yxf & ",g_bz='" & binfo.inputtext(Me.TextBoxbz.Text) & "',g_zt=" & binfo.inputtext(Me.RadioButtonListzt.SelectedValue) & ",g_lx=" & binfo.inputtext(Me.RadioButtonListlx.SelectedValue) & ",g_tjzd=" & binfo.inputtext(Me.RadioButtonListzd.SelectedValue) & ",g_sjdl='" & binfo.inputtext(Me.TextBoxsjdl.Text) & "' where g_id=" & binfo.inputtext(Request("id"))
            End If
        End If
      

        ' A RunSql result above zero counts as saved and is logged under the session login; zero
        ' rows, for example when the scope filter excludes the id, reports failure.
        If binfoA.RunSql(sql) > 0 Then
            binfo.logwrite(MySessionlogin, "", "管理列表,编辑保存成功")
            binfo.msgbox(Me.Page, "保存成功.")
        Else
            binfo.msgbox(Me.Page, "保存失败.")
        End If
        ' Both close calls run whichever message was shown.
        binfoA.exit0()
        binfoA.ExitDBNet()
    End Sub

End Class
