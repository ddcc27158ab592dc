Imports torvelin.dbonet

''' <summary>
''' Page for editing one row of [jdblack], chosen by the numeric "id" query value. On the first
''' request it fills the text boxes and the software drop-down, and on save it writes the edits back
''' with an update limited to that same id.
''' </summary>
Public Class EditBlack
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared helper used by both handlers for permission checks, messages and value cleaning; each
    ''' database operation creates its own CommonClass instance instead.
    ''' </summary>
    Dim pridebex As New CommonClass
    ''' <summary>
    ''' Set on every load, postbacks included, so DropdownlistBind and the save handler's activity
    ''' log both see it.
    ''' </summary>
    Dim rjquan As String
    Protected Sub EditBlack_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        rjquan = pridebex.PridebexChecksoftone(Page)
        ' Controls are filled only on the first request; refilling on postback would overwrite the
        ' user's edits before ButtonServe_Click reads them.
        If IsPostBack = False Then
            Dim tsql As String
            Dim bdt As SqlClient.SqlDataReader
            ' The drop-down is bound before the row is read, so assigning SelectedValue from
            ' b_ssrj has items to match.
            DropdownlistBind()
            tsql = ""
            ' Below level 1, the condition from PridebexGetClientSql on b_ssrj is ANDed on, so a
            ' row outside that condition reads as not found.
            If pridebex.PridebexChecksoftlevel <> 1 Then
                tsql = " and " & pridebex.PridebexGetClientSql("b_ssrj", "")

            End If
            Dim bid As String = RequestId()
            If bid Is Nothing Then
                pridebex.PridebexMessage(Page, "读取数据错误")
                Exit Sub
            End If
            Dim bdb As New CommonClass
            bdb.pridebex_dim_open()
            bdb.pridebex_cnn_open()
            ' bid holds only the digits and optional sign of a parsed Long, so only a number is
            ' concatenated here.
            bdt = bdb.PridebexGetSqlReader("select * from [jdblack] where b_id=" & bid & tsql)
            If IsNothing(bdt) Then
                bdb.pridebex_dim_close()
                pridebex.PridebexMessage(Page, "读取数据错误")
                Exit Sub
            End If
            ' When no row matches, because of a wrong id or the client filter, the controls stay
            ' empty and no message is shown.
            If bdt.Read Then
                TextBoxzh.Text = bdt("b_user").ToString.Trim
                TextBoxjqm.Text = bdt("b_jqm").ToString.Trim()
                TextBoxip.Text = bdt("b_ip").ToString.Trim
                TextBoxbz.Text = bdt("b_so").ToString.Trim
                DropDownListrj.SelectedValue = bdt("b_ssrj").ToString.Trim
            End If
            bdb.pridebex_dim_close()
            bdt.Close()
            bdt.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Parses the "id" query value as a Long and returns its invariant digits, or Nothing when it
    ''' is missing or not an integer. For example, "007" gives "7" and "abc" gives Nothing.
    ''' </summary>
    Private Function RequestId() As String
        Dim idValue As Long
        If Long.TryParse(Request("id"), idValue) Then
            Return idValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Fills the software list with text "r_mc-r_sbm" and value r_sbm; a name X with code A1 shows
    ''' "X-A1". Below level 1, only rjb rows whose r_sszz equals rjquan are listed.
    ''' </summary>
    Private Sub DropdownlistBind()
        Dim fdb_drop As New CommonClass
        fdb_drop.pridebex_dim_open()
        fdb_drop.pridebex_cnn_open()
        Dim Ssql As String = ""
        If pridebex.PridebexChecksoftlevel <> 1 Then
            Ssql = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] where r_sszz='" & rjquan & "' order by r_id desc"
        Else
            Ssql = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] order by r_id desc"
        End If
        Dim tdata As DataSet = fdb_drop.pridebex_dim_read(Ssql)
        DropDownListrj.DataTextField = "f"
        DropDownListrj.DataValueField = "r_sbm"
        DropDownListrj.DataSource = tdata
        DropDownListrj.DataBind()
        fdb_drop.pridebex_dim_close()
        tdata.Clear()
        tdata.Dispose()
    End Sub

    ''' <summary>
    ''' The permission check on the selected software runs first, then the id check, and then the
    ''' filtered update.
    ''' </summary>
    Protected Sub ButtonServe_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonServe.Click
        If pridebex.PridebexClientCheckpower(pridebex.PridebexNosqlString(DropDownListrj.SelectedValue)) = False Then
            pridebex.PridebexMessage(Page, "无权限操作此软件.")
            Exit Sub
        End If
        Dim bid As String = RequestId()
        If bid Is Nothing Then
            pridebex.PridebexMessage(Page, "保存数据失败.")
            Exit Sub
        End If
        Dim tsql As String = ""
        If pridebex.PridebexChecksoftlevel <> 1 Then
            tsql = " and " & pridebex.PridebexGetClientSql("b_ssrj", "")
        End If
        Dim fdb As New CommonClass
        fdb.pridebex_dim_open()
        fdb.pridebex_cnn_open()
        fdb.pridebex_svar_start()
        fdb.pridebex_cmd_svar("b_user", pridebex.PridebexNosqlString(TextBoxzh.Text))
        fdb.pridebex_cmd_svar("b_jqm", pridebex.PridebexNosqlString(TextBoxjqm.Text))
        fdb.pridebex_cmd_svar("b_ip", pridebex.PridebexNosqlString(TextBoxip.Text))
        fdb.pridebex_cmd_svar("b_so", pridebex.PridebexNosqlString(TextBoxbz.Text))
        fdb.pridebex_cmd_svar("b_ssrj", pridebex.PridebexNosqlString(DropDownListrj.SelectedValue))
        ' Success is decided by the affected-row count, which is 0 when the id does not exist or
        ' the client filter excludes the row.
        If fdb.PridebexUpdateMysqlSREXuserE("update jdblack set " & fdb.pridebex_lvar & " where b_id=" & bid & tsql) > 0 Then
            ' Activity is logged only when at least one row changed.
            pridebex.PridebexWebsetDoing(rjquan, pridebex.PridebexNosqlString(DropDownListrj.SelectedValue), "黑名单编辑保存成功")
            pridebex.PridebexMessage(Page, "保存数据成功.")
        Else
            pridebex.PridebexMessage(Page, "保存数据失败.")
        End If
        fdb.pridebex_svar_start()
        fdb.pridebex_dim_close()
    End Sub
End Class
