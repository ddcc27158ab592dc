Imports System.Data.SqlClient
''' <summary>
''' Edits one [glb] row chosen by the id query value and limited to g_sjdl equal to the CheckLogin
''' result. On the first request, Load fills three text boxes and two radio lists, converting g_zt
''' and g_tjzd through GetZt. On save, the handler first checks that g_dj is numeric and not below
''' GetValue.Djmun, and it rejects an empty or already used g_zh. It then runs one of two UPDATE
''' statements, depending on whether a new password was typed; a typed password is passed through
''' Md5Hash before it is written.
''' </summary>
Public Class Dl_EditManager
    Inherits System.Web.UI.Page
    Dim GetValue As New dbonet.DbHelper
    Dim Sjdl As String
    Protected Sub Dl_EditManager_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Sjdl = GetValue.CheckLogin(Me.Page)
        If Not IsPostBack Then
            Dim kid As String = RequestId()
            Dim Connection As New dbonet.DbHelper
            Connection.dbstart()
            Connection.dbopen()
            ' Both filters must match. Otherwise the form stays empty without an alert.
            Dim Reader As SqlDataReader = Connection.runsql("select * from [glb] where g_id=" & kid & " and g_sjdl='" & Sjdl & "'")
            If IsNothing(Reader) Then
                Connection.dbclose()
                GetValue.JS_Alert(Me.Page, "读取数据错误.")
                Return
            End If
            If Reader.Read Then
                TextBoxzh.Text = Reader("g_zh").ToString.Trim
                TextBoxdj.Text = Reader("g_dj").ToString.Trim
                TextBoxbz.Text = Reader("g_bz").ToString.Trim
                ' The column's text form is converted to Boolean when GetZt is called, and the
                ' result is "1" or "0" to fit the radio values.
                RadioButtonListzt.SelectedValue = GetZt(Reader("g_zt").ToString.Trim)
                RadioButtonListzd.SelectedValue = GetZt(Reader("g_tjzd").ToString.Trim)
            End If
            Connection.dbclose()
            Reader.Close()
            Reader.Dispose()
        End If

    End Sub
    ''' <summary>
    ''' Maps True to "1" and False to "0", the values the two radio lists use.
    ''' </summary>
    Function GetZt(ByVal Stat As Boolean) As String
        If Stat = True Then
            Return "1"
        Else
            Return "0"
        End If
    End Function
    Private Function RequestId() As String
        Dim id As Long
        If Long.TryParse(Request("id"), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, id) Then
            Return id.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return "0"
    End Function
    Protected Sub ButtonServe_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonServe.Click
        Dim Zd As String = "0"
        ' When checklevel is False, the posted radio choice is ignored and g_tjzd is written as 0.
        If GetValue.checklevel = False Then
            Zd = "0"
        Else
            Zd = RadioButtonListzd.SelectedValue
        End If

        Dim zh, mm, dj As String
        zh = ""
        mm = ""
        dj = GetValue.Sqlinput(TextBoxdj.Text)
        If GetValue.Checkmun(dj) = False Then
            GetValue.JS_Alert(Me.Page, "账号等级输入错误,只能输入数字.")
            Return
        End If
        ' This runs only after Checkmun has accepted dj. The same text is later placed unquoted
        ' into the g_dj assignment.
        If dj < GetValue.Djmun Then
            GetValue.JS_Alert(Me.Page, "账号等级不能小于自身等级.")
            Return
        End If
        Dim Connection As New dbonet.DbHelper
        Connection.dbstart()
        zh = Connection.Sqlinput(TextBoxzh.Text)
        mm = Connection.Sqlinput(TextBoxmm.Text)
        If zh = "" Then
            GetValue.JS_Alert(Me.Page, "账号不能为空.")
            Return
        End If
        ' The row being edited is excluded by g_id, so keeping the current g_zh passes. The check
        ' has no g_sjdl filter, so a name used under any g_sjdl counts as taken.
        If Connection.checkdata("select g_id from [glb] where g_zh='" & zh & "' and g_id<>" & RequestId()) = True Then
            GetValue.JS_Alert(Me.Page, "此账号已经存在.")
            Return
        End If
        Connection.dbopen()
        Dim newmm As String = ""
        ' An empty password box leaves newmm empty, so the second UPDATE runs and g_mm is left
        ' unchanged.
        If mm <> "" Then
            newmm = Connection.Md5Hash(mm)
        End If
        If newmm <> "" Then
            ' This statement differs from the other branch only by the g_mm assignment. Zero
            ' affected rows, for example an id not matching this g_sjdl, gives the failure alert.
            If Connection.ExecuteSql("update glb set g_zh='" & zh & "',g_mm='" & newmm & "',g_dj=" & dj & ",g_tjzd=" & GetValue.Sqlinput(Zd) & ",g_bz='" & GetValue.Sqlinput(TextBoxbz.Text) & "',g_zt=" & GetValue.Sqlinput(RadioButtonListzt.SelectedValue) & " where g_id=" & RequestId() & " and g_sjdl='" & Sjdl & "'") > 0 Then
                GetValue.AddLog(Sjdl, "", "管理列表,编辑保存子代理成功")
                GetValue.JS_Alert(Me.Page, "保存成功.")
            Else
                GetValue.JS_Alert(Me.Page, "保存失败.")
            End If
        Else
            If Connection.ExecuteSql("update glb set g_zh='" & zh & "',g_dj=" & dj & ",g_bz='" & GetValue.Sqlinput(TextBoxbz.Text) & "',g_zt=" & GetValue.Sqlinput(RadioButtonListzt.SelectedValue) & ",g_tjzd=" & GetValue.Sqlinput(Zd) & " where g_id=" & RequestId() & " and g_sjdl='" & Sjdl & "'") > 0 Then
                GetValue.AddLog(Sjdl, "", "管理列表,编辑保存子代理成功")
                GetValue.JS_Alert(Me.Page, "保存成功.")
            Else
                GetValue.JS_Alert(Me.Page, "保存失败.")
            End If
        End If
        Connection.ClearData()
        Connection.dbclose()
    End Sub
End Class
