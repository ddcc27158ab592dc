Imports System.Data
Public Class AddUser
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Page-level ClDbo for authority, level, validation, messages and logging; the methods use
    ''' local instances for queries.
    ''' </summary>
    Private mSql As New dbonet.ClDbo
    Private needAuth As String

    Protected Sub AddUser_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Set on every request, so the click handler can pass it to MyLog.
        needAuth = mSql.GetAuthority(Me.Page)
        If Not IsPostBack Then
            BindData()
            ' The preset text for TextBoxgsd is written only on first load and is never read by
            ' the insert.
            TextBoxgsd.Text = "无需填写此项."
        End If
    End Sub
    '绑定软件
    Private Sub BindData()
        Dim pSql As New dbonet.ClDbo
        pSql.ModeOpen()
        pSql.ConOpen()
        Dim pSqlStr As String = ""
        ' Level 1 sees all software, other levels only rows whose r_sszz matches needAuth; items
        ' show "name-code" and carry the code as their value.
        If mSql.GetLevel <> 1 Then
            pSqlStr = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] where r_sszz='" & needAuth & "' order by r_id desc"
        Else
            pSqlStr = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] order by r_id desc"
        End If

        Dim PdateSet As DataSet = pSql.GetDataSet(pSqlStr)
        DropDownListrj.DataTextField = "f"
        DropDownListrj.DataValueField = "r_sbm"
        DropDownListrj.DataSource = PdateSet
        DropDownListrj.DataBind()
        pSql.ConClose()
        PdateSet.Clear()
        PdateSet.Dispose()
        ' Both date boxes start at the current time and stay editable; TextBoxzcsj is later stored
        ' in y_cz and TextBoxdqsj in y_dq, both as quoted text.
        TextBoxzcsj.Text = Now()
        TextBoxdqsj.Text = Now()
    End Sub

    '添加用户账号
    Protected Sub ButtonServe_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonServe.Click
        ' Account, password and software are required before anything else is checked; Or
        ' evaluates all three tests.
        If mSql.GetStringNumber(TextBoxzh.Text) = "" Or mSql.GetStringNumber(TextBoxmm.Text) = "" Or mSql.GetStringNumber(DropDownListrj.SelectedValue) = "" Then
            mSql.MsgBox(Me.Page, "填写信息不完整.")
            Exit Sub
        End If

        ' Permission for the selected software is refused before any query runs.
        If mSql.checkAuthority(mSql.GetStringNumber(DropDownListrj.SelectedValue)) = False Then
            mSql.MsgBox(Me.Page, "无权限操作此软件.")
            Exit Sub
        End If

        Dim dsNumber As String = mSql.GetStringNumber(TextBoxds.Text)
        Dim jbcsNumber As String = mSql.GetStringNumber(TextBoxjbcs.Text)

        ' The points and unbind-count values must pass isNumeric because they go unquoted into the
        ' insert.
        If mSql.isNumeric(dsNumber) = False Then
            mSql.MsgBox(Me.Page, "剩余点数输入错误,只能输入数字.")
            Exit Sub
        End If

        If mSql.isNumeric(jbcsNumber) = False Then
            mSql.MsgBox(Me.Page, "解绑次数输入错误,只能输入数字.")
            Exit Sub
        End If

        Dim pSql As New dbonet.ClDbo
        pSql.ModeOpen()

        ' Account names only need to be unique within one software, so the same y_zh may exist
        ' under a different y_ssrj.
        If pSql.GetRow("select y_id from [yhb] where y_zh='" & mSql.GetStringNumber(TextBoxzh.Text) & "' and y_ssrj='" & mSql.GetStringNumber(DropDownListrj.SelectedValue) & "'") = True Then
            mSql.MsgBox(Me.Page, "此账号已经被使用.")
            Exit Sub
        End If

        pSql.ConOpen()

        ' The nineteen values follow the column list in order: text fields are quoted, the three
        ' radio values and the two numbers are not, and y_jubing and y_jbsj both take the server
        ' time from GetDate().
        Dim pSqlstr As String = "insert into yhb (y_zh,y_mm,y_jqm,y_ip,y_dq,y_ssrj,y_bz,y_zt,y_lx,y_zx,y_cz,y_jubing,y_jbsj,y_bz2,y_zdy,y_ssdl,y_fjsx,y_ds,y_jbcs) values ('" _
        & mSql.GetStringNumber(TextBoxzh.Text) & "','" _
        & mSql.GetStringNumber(TextBoxmm.Text) & "','" _
        & mSql.GetStringNumber(TextBoxjqm.Text) & "','" _
        & mSql.GetStringNumber(TextBoxip.Text) & "','" _
        & mSql.GetStringNumber(TextBoxdqsj.Text) & "','" _
        & mSql.GetStringNumber(DropDownListrj.SelectedValue) & "','" _
        & mSql.GetStringNumber(TextBoxyxh.Text) & "'," _
        & mSql.GetStringNumber(RadioButtonListzt.SelectedValue) & "," _
        & mSql.GetStringNumber(RadioButtonListlx.SelectedValue) & "," _
        & mSql.GetStringNumber(RadioButtonListzx.SelectedValue) & ",'" _
        & mSql.GetStringNumber(TextBoxzcsj.Text) & "',GetDate(),GetDate(),'" _
        & mSql.GetStringNumber(TextBoxbz.Text) & "','" _
        & mSql.GetStringNumber(TextBoxzdy.Text) & "','" _
        & mSql.GetStringNumber(TextBoxssdl.Text) & "','" _
        & mSql.GetStringNumber(TextBoxfjsx.Text) & "'," _
        & dsNumber & "," _
        & jbcsNumber & ")"


        ' Logs and reports success only when at least one row was affected.
        If pSql.SqlExecuteNum(pSqlstr) > 0 Then
            mSql.MyLog(needAuth, mSql.GetStringNumber(DropDownListrj.SelectedValue), "成功添加会员账号:" & mSql.GetStringNumber(TextBoxzh.Text))
            mSql.MsgBox(Me.Page, "添加账号成功.")
        Else
            mSql.MsgBox(Me.Page, "添加账号失败.")
        End If


        ' Both close calls run after the insert on either outcome.
        pSql.ModeClose()
        pSql.ConClose()
    End Sub
End Class
