Imports System.Data
Public Class AddStrain
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Page-level ClDbo used for authority, level, input checks, messages and logging; database
    ''' work inside each method uses its own local ClDbo.
    ''' </summary>
    Private mSql As New dbonet.ClDbo
    ''' <summary>
    ''' Holds the GetAuthority result for this request; it filters the software list by r_sszz and
    ''' is the first argument to MyLog.
    ''' </summary>
    Private needAuth As String
    Protected Sub AddStrain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs on every request, postbacks included, so the click handler has the value before it
        ' logs.
        needAuth = mSql.GetAuthority(Me.Page)
        ' Binds only on the first request; rebinding on a postback would rebuild the list before
        ' the click handler reads SelectedValue.
        If Not IsPostBack Then
            BindData()
        End If
    End Sub

    '绑定软件
    Private Sub BindData()
        Dim pSql As New dbonet.ClDbo
        pSql.ModeOpen()
        pSql.ConOpen()
        Dim pSqlStr As String = ""
        ' Level 1 lists every row of rjb, and any other level lists only rows whose r_sszz equals
        ' needAuth. Each item shows r_mc and r_sbm joined by a hyphen (name "A" with code "X1"
        ' shows "A-X1"), its value is r_sbm alone, and the newest r_id comes first.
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

        ' The rows already live in the dropdown items after DataBind, so the connection and
        ' dataset can be released.
        pSql.ConClose()
        PdateSet.Clear()
        PdateSet.Dispose()
    End Sub

    '添加卡种
    Protected Sub ButtonServe_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonServe.Click

        ' Each numeric box goes through GetStringNumber and then isNumeric, and the first failure
        ' shows its message and returns, so at most one message appears; these strings are later
        ' placed unquoted in the insert.
        Dim sjNumber As String = mSql.GetStringNumber(TextBoxsj.Text)
        Dim jgNumber As String = mSql.GetStringNumber(TextBoxjg.Text)
        Dim dsNumber As String = mSql.GetStringNumber(TextBoxds.Text)
        Dim jbcsNumber As String = mSql.GetStringNumber(TextBoxjbcs.Text)

        If mSql.isNumeric(sjNumber) = False Then
            mSql.MsgBox(Me.Page, "卡种时间输入错误,只能输入数字.")
            Exit Sub
        End If

        If mSql.isNumeric(jgNumber) = False Then
            mSql.MsgBox(Me.Page, "卡种价格输入错误,只能输入数字.")
            Exit Sub
        End If

        If mSql.isNumeric(dsNumber) = False Then
            mSql.MsgBox(Me.Page, "卡种点数输入错误,只能输入数字.")
            Exit Sub
        End If

        If mSql.isNumeric(jbcsNumber) = False Then
            mSql.MsgBox(Me.Page, "解绑次数输入错误,只能输入数字.")
            Exit Sub
        End If

        If mSql.GetStringNumber(TextBoxkzmc.Text) = "" Or mSql.GetStringNumber(DropDownListrj.SelectedValue) = "" Then
            mSql.MsgBox(Me.Page, "填写信息不完整.")
            Exit Sub
        End If

        ' Permission to use the chosen software is checked before any database access.
        If mSql.checkAuthority(mSql.GetStringNumber(DropDownListrj.SelectedValue)) = False Then
            mSql.MsgBox(Me.Page, "无权限操作此软件.")
            Exit Sub
        End If

        Dim pSql As New dbonet.ClDbo
        pSql.ModeOpen()

        ' Card type names must be unique across all of ajg, whatever the software.
        If pSql.GetRow("select a_id from [ajg] where a_klmc='" & mSql.GetStringNumber(TextBoxkzmc.Text) & "'") = True Then
            mSql.MsgBox(Me.Page, "此卡类名称已经被使用.")
            Exit Sub
        End If

        pSql.ConOpen()

        '添加卡种到数据库
        Dim pSqlstr As String = "insert into ajg (a_klmc,a_klsj,a_klssrj,a_kljg,a_klkt,a_zt,a_klws,a_klssdl,a_klfjsx,a_klds,a_kljbcs) values ('" _
        & mSql.GetStringNumber(TextBoxkzmc.Text) & "'," & sjNumber & ",'" & mSql.GetStringNumber(DropDownListrj.SelectedValue) & "'," _
        & jgNumber & ",'" _
        & mSql.GetStringNumber(TextBoxkt.Text) & "'," _
        & mSql.GetStringNumber(RadioButtonListzt.SelectedValue) & "," _
        & mSql.GetStringNumber(DropDownListws.SelectedValue) & ",'" _
        & mSql.GetStringNumber(TextBoxssdl.Text) & "','" _
        & mSql.GetStringNumber(TextBoxfjsx.Text) & "'," _
        & dsNumber & "," _
        & jbcsNumber & ")"

        ' A positive affected-row count counts as success, and only then is the addition logged
        ' under needAuth and the software code.
        If pSql.SqlExecuteNum(pSqlstr) > 0 Then
            mSql.MyLog(needAuth, mSql.GetStringNumber(DropDownListrj.SelectedValue), "成功添加卡种:" & mSql.GetStringNumber(TextBoxkzmc.Text))
            mSql.MsgBox(Me.Page, "添加成功.")
        Else
            mSql.MsgBox(Me.Page, "添加失败.")
        End If

        ' Both close calls run after the insert, whether it succeeded or failed.
        pSql.ModeClose()
        pSql.ConClose()
    End Sub
End Class
