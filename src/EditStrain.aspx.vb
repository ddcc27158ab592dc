Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Partial Public Class EditStrain
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Page-level helper used for messages, input cleaning, permission checks and logging; each
    ''' database operation below opens its own separate DbHelper instead.
    ''' </summary>
    Dim myuse As New torvelin.dbonet.DbHelper
    ''' <summary>
    ''' Filled from GetCook on every Load, postbacks included, so the click handler and bindsearch
    ''' can rely on it because Load runs before control events.
    ''' </summary>
    Dim cookiename As String

    Protected Sub EditStrain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim rs As Data.SqlClient.SqlDataReader
        cookiename = myuse.GetCook(Me.Page)
        ' On the first request only, the software list is bound and the record is read into the
        ' controls; postbacks skip this so the user's edits survive.
        If Not IsPostBack Then
            ' Must run before DropDownListrj.SelectedValue is set below, so that the stored
            ' a_klssrj value can be matched against existing list items.
            Call BindSearch()
            Dim smg As String = ""
            ' When dengluquanxian is not 1, the condition returned by dengluquanxianstr for column
            ' a_klssrj is appended with " and ", narrowing which rows the id lookup can return.
            If myuse.dengluquanxian() <> 1 Then
                smg = " and " + myuse.dengluquanxianstr("a_klssrj", "")
            End If
            Dim hid As String = myuse.Safe(Request("id"))
            Dim idValue As Long
            ' The id must parse as a Long: "12" passes, while "12a" or a missing id shows the
            ' error message and stops loading.
            If Not Long.TryParse(hid, idValue) Then
                myuse.MsgBox(Me.Page, "读取数据错误")
                Exit Sub
            End If
            Dim mysql As New torvelin.dbonet.DbHelper
            mysql.Open1()
            mysql.Begentrans()
            rs = mysql.GetRs("select * from [ajg] where a_id=" & hid + smg)
            ' A null reader is treated as a read failure; the connection is closed before
            ' returning.
            If IsNothing(rs) Then
                mysql.Close1()
                myuse.MsgBox(Me.Page, "读取数据错误")
                Exit Sub
            End If
            ' If no row matches, because the id is absent or excluded by the extra condition, the
            ' controls stay empty and no message is shown.
            If rs.Read Then
                TextBoxkzmc.Text = rs.Item("a_klmc").ToString.Trim
                TextBoxsj.Text = rs.Item("a_klsj").ToString.Trim
                TextBoxjg.Text = rs.Item("a_kljg").ToString.Trim
                TextBoxkt.Text = rs.Item("a_klkt").ToString.Trim
                DropDownListrj.SelectedValue = rs.Item("a_klssrj").ToString.Trim
                RadioButtonListzt.SelectedValue = rs.Item("a_zt").ToString.Trim
                DropDownListws.SelectedValue = rs.Item("a_klws").ToString.Trim
                TextBoxssdl.Text = rs.Item("a_klssdl").ToString.Trim
                TextBoxfjsx.Text = rs.Item("a_klfjsx").ToString.Trim
                ' Unlike the fields above, the points and unbind-count values are not trimmed.
                TextBoxds.Text = rs.Item("a_klds").ToString
                TextBoxjbcs.Text = rs.Item("a_kljbcs").ToString
            End If
            mysql.Close1()
            rs.Close()
            rs.Dispose()
        End If

    End Sub

    Protected Sub ButtonServe_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonServe.Click
        Dim sj As String = myuse.Safe(Me.TextBoxsj.Text)
        Dim jg As String = myuse.Safe(Me.TextBoxjg.Text)
        Dim ds As String = myuse.Safe(TextBoxds.Text)
        Dim jbcs As String = myuse.Safe(TextBoxjbcs.Text)
        ' Each numeric field must pass ischeckno, because these four values go into the UPDATE
        ' without quotes; the first failing field decides the message.
        If myuse.ischeckno(sj) = False Then
            myuse.MsgBox(Me.Page, "卡种时间输入错误,只能输入数字.")
            Exit Sub
        End If
        If myuse.ischeckno(jg) = False Then
            myuse.MsgBox(Me.Page, "卡种价格输入错误,只能输入数字.")
            Exit Sub
        End If
        If myuse.ischeckno(ds) = False Then
            myuse.MsgBox(Me.Page, "卡种点数输入错误,只能输入数字.")
            Exit Sub
        End If
        If myuse.ischeckno(jbcs) = False Then
            myuse.MsgBox(Me.Page, "解绑次数输入错误,只能输入数字.")
            Exit Sub
        End If
        If myuse.Safe(TextBoxkzmc.Text) = "" Or myuse.Safe(DropDownListrj.SelectedValue) = "" Then
            myuse.MsgBox(Me.Page, "填写信息不完整.")
            Exit Sub
        End If
        Dim idValue As Long
        ' idValue is only scratch here; only whether the id, status and digit values parse as Long
        ' matters, and VB's Or evaluates all three parses.
        If Not Long.TryParse(myuse.Safe(Request("id")), idValue) Or Not Long.TryParse(myuse.Safe(RadioButtonListzt.SelectedValue), idValue) Or Not Long.TryParse(myuse.Safe(DropDownListws.SelectedValue), idValue) Then
            myuse.MsgBox(Me.Page, "填写信息不完整.")
            Exit Sub
        End If
        If Not myuse.AllowRj(myuse.Safe(DropDownListrj.SelectedValue)) Then
            myuse.MsgBox(Me.Page, "无权限操作此软件.")
            Exit Sub
        End If
        Dim smg As String = ""
        ' Same extra condition as in Load, so the UPDATE can only touch a row that condition
        ' allows.
        If myuse.dengluquanxian() <> 1 Then
            smg = " and " + myuse.dengluquanxianstr("a_klssrj", "")
        End If
        Dim mysql As New torvelin.dbonet.DbHelper
        mysql.Open1()
        ' A name counts as taken only when another row (a different a_id) already uses it; this
        ' check returns before any transaction begins.
        If mysql.IsExist("select a_id from [ajg] where a_klmc='" & myuse.Safe(TextBoxkzmc.Text) & "' and a_id<>" & myuse.Safe(Request("id"))) Then
            myuse.MsgBox(Me.Page, "此卡类名称已经被使用.")
            mysql.Close1()
            Exit Sub
        End If
        mysql.Begentrans()
        Dim x As Long = mysql.Update("update ajg set a_klmc='" & myuse.Safe(TextBoxkzmc.Text) & "',a_klsj=" & sj & ",a_kljg=" & jg & ",a_klkt='" & myuse.Safe(TextBoxkt.Text) & "',a_klssrj='" & myuse.Safe(DropDownListrj.SelectedValue) & "',a_zt=" & myuse.Safe(RadioButtonListzt.SelectedValue) & ",a_klws=" & myuse.Safe(DropDownListws.SelectedValue) & ",a_klssdl='" & myuse.Safe(TextBoxssdl.Text) & "',a_klfjsx='" & myuse.Safe(TextBoxfjsx.Text) & "',a_klds=" & ds & ",a_kljbcs=" & jbcs & " where a_id=" & myuse.Safe(Request("id")) & smg)
        ' x is the affected-row count; it is 0 when the id does not exist or the extra condition
        ' excludes the row.
        If x > 0 Then
            ' A log entry is written only for a successful save.
            myuse.Savelog(cookiename, myuse.Safe(DropDownListrj.SelectedValue), "卡种列表,编辑保存成功")
            myuse.MsgBox(Me.Page, "保存数据成功.")
        Else
            myuse.MsgBox(Me.Page, "保存数据失败.")
        End If
        ' The commit runs whether or not a row was updated.
        mysql.Commtrans()
        mysql.Close1()
    End Sub
    Private Sub bindsearch()
        Dim mysql As New torvelin.dbonet.DbHelper
        mysql.Open1()
        mysql.Begentrans()
        Dim word As String = ""
        ' When dengluquanxian is not 1, only software rows whose r_sszz equals cookiename are
        ' listed; items show "name-code" text with r_sbm as value.
        If myuse.dengluquanxian() <> 1 Then
            word = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] where r_sszz='" & cookiename & "' order by r_id desc"
        Else
            word = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] order by r_id desc"
        End If
        Dim gds As Data.DataSet = mysql.GetDs(word)
        Me.DropDownListrj.DataTextField = "f"
        Me.DropDownListrj.DataValueField = "r_sbm"
        Me.DropDownListrj.DataSource = gds
        Me.DropDownListrj.DataBind()
        mysql.Close1()
        ' The items were already copied into the list by DataBind, so clearing the DataSet
        ' afterwards leaves the dropdown filled.
        gds.Clear()
        gds.Dispose()
    End Sub
End Class
