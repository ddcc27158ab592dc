Imports System.Data.SqlClient
Imports torvelin.dbonet
Partial Public Class EditCardclass
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared helper used for validation, permission checks and messages; database work uses
    ''' separate CommonClass instances.
    ''' </summary>
    Dim torvelin As New CommonClass
    Dim rjquan As String
    Protected Sub EditCardclass_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs before the IsPostBack test so rjquan is available to the save handler on postback.
        rjquan = torvelin.PridebexChecksoftone(Page)
        ' Loading only on the first request keeps user edits intact for ButtonServe_Click.
        If IsPostBack = False Then
            ' Binding first gives the k_ssrj value a matching drop-down item to select.
            DropdownlistBind()
            Dim tsql As String = ""
            ' Below level 1, the row must also satisfy the PridebexGetClientSql condition on
            ' k_ssrj, otherwise the read returns no row.
            If torvelin.PridebexChecksoftlevel <> 1 Then
                tsql = " and " & torvelin.PridebexGetClientSql("k_ssrj", "")
            End If
            Dim rid As String = RequestId()
            If rid Is Nothing Then
                torvelin.PridebexMessage(Page, "读取数据错误")
                Exit Sub
            End If
            Dim dr As SqlDataReader
            Dim fdb As New CommonClass
            fdb.pridebex_dim_open()
            fdb.pridebex_cnn_open()
            dr = fdb.PridebexGetSqlReader("select * from [kb] where k_id=" & rid & tsql)
            If IsNothing(dr) Then
                fdb.pridebex_dim_close()
                torvelin.PridebexMessage(Page, "读取数据错误")
                Exit Sub
            Else
                ' When no row matches, the form stays blank without a message, the same as in
                ' EditBlack.
                If dr.Read Then
                    tbxkm.Text = dr("k_km").ToString.Trim
                    NumberBoxsj.Text = dr("k_sj").ToString.Trim
                    TextBoxzksj.Text = dr("k_zksj")
                    TextBoxzkr.Text = dr("k_zkr").ToString.Trim
                    DropDownListrj.SelectedValue = dr("k_ssrj").ToString.Trim
                    RadioButtonListfk.SelectedValue = dr("k_fk").ToString.Trim
                    TextBoxbz.Text = dr("k_bz").ToString.Trim
                    TextBoxfjsx.Text = dr("k_fjsx").ToString.Trim
                    TextBoxds.Text = dr("k_ds").ToString
                    TextBoxjbcs.Text = dr("k_jbcs").ToString
                End If
            End If
            fdb.pridebex_dim_close()
            dr.Close()
            dr.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Returns the canonical digits of a Long parsed from the "id" query value, or Nothing for a
    ''' missing or non-integer value; " 12" becomes "12".
    ''' </summary>
    Private Function RequestId() As String
        Dim idValue As Long
        If Long.TryParse(Request("id"), idValue) Then
            Return idValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Lists software as "r_mc-r_sbm" text with r_sbm as the value, limited to r_sszz equal to
    ''' rjquan unless the level is 1.
    ''' </summary>
    Private Sub DropdownlistBind()
        Dim fdb As New CommonClass
        fdb.pridebex_dim_open()
        fdb.pridebex_cnn_open()
        Dim Ssql As String = ""
        If torvelin.PridebexChecksoftlevel <> 1 Then
            Ssql = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] where r_sszz='" & rjquan & "' order by r_id desc"
        Else
            Ssql = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] order by r_id desc"
        End If
        Dim tdata As DataSet = fdb.pridebex_dim_read(Ssql)
        DropDownListrj.DataTextField = "f"
        DropDownListrj.DataValueField = "r_sbm"
        DropDownListrj.DataSource = tdata
        DropDownListrj.DataBind()
        fdb.pridebex_dim_close()
        tdata.Clear()
        tdata.Dispose()
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and the first failure stops the save: time numeric, card key and
    ''' software present, points numeric, unbind count numeric, software permission, valid id, and
    ''' card key uniqueness. For example, a time of "abc" shows only the time message.
    ''' </summary>
    Protected Sub ButtonServe_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonServe.Click
        Dim tsj As String = torvelin.PridebexNosqlString(NumberBoxsj.Text)
        Dim tds As String = torvelin.PridebexNosqlString(TextBoxds.Text)
        Dim tjbcs As String = torvelin.PridebexNosqlString(TextBoxjbcs.Text)
        If torvelin.Pridebex_isNumeric(tsj) = False Then
            torvelin.PridebexMessage(Page, "时间输入错误,只能输入数字.")
            Exit Sub
        End If
        ' Emptiness is tested on the cleaned values, so input that cleans to "" counts as missing.
        If torvelin.PridebexNosqlString(tbxkm.Text) = "" Or torvelin.PridebexNosqlString(DropDownListrj.SelectedValue) = "" Then
            torvelin.PridebexMessage(Page, "填写信息不完整.")
            Exit Sub
        End If
        If torvelin.Pridebex_isNumeric(tds) = False Then
            torvelin.PridebexMessage(Page, "点数输入错误,只能输入数字.")
            Exit Sub
        End If
        If torvelin.Pridebex_isNumeric(tjbcs) = False Then
            torvelin.PridebexMessage(Page, "解绑次数输入错误,只能输入数字.")
            Exit Sub
        End If

        If torvelin.PridebexClientCheckpower(torvelin.PridebexNosqlString(DropDownListrj.SelectedValue)) = False Then
            torvelin.PridebexMessage(Page, "无权限操作此软件.")
            Exit Sub
        End If
        Dim rid As String = RequestId()
        If rid Is Nothing Then
            torvelin.PridebexMessage(Page, "保存数据失败")
            Exit Sub
        End If
        Dim tsql As String = ""
        If torvelin.PridebexChecksoftlevel <> 1 Then
            tsql = " and " & torvelin.PridebexGetClientSql("k_ssrj", "")
        End If
        Dim fdb As New CommonClass
        fdb.pridebex_dim_open()
        ' Looks for another row with the same card key in the same software. Excluding k_id=rid
        ' lets a card keep its own key unchanged, while a key used by a different software does
        ' not block the save.
        If fdb.PridebexGetSqlExist("select k_id from [kb] where k_km='" & torvelin.PridebexNosqlString(tbxkm.Text) & "' and k_id<>" & rid & " and k_ssrj='" & torvelin.PridebexNosqlString(DropDownListrj.SelectedValue) & "'") = True Then
            torvelin.PridebexMessage(Page, "此充值卡密已经被使用")
            Exit Sub
        End If
        ' The command connection opens only after all checks pass.
        fdb.pridebex_cnn_open()
        fdb.pridebex_svar_start()
        fdb.pridebex_cmd_svar("k_km", torvelin.PridebexNosqlString(tbxkm.Text))
        fdb.pridebex_cmd_svar("k_sj", tsj)
        fdb.pridebex_cmd_svar("k_zksj", torvelin.PridebexNosqlString(TextBoxzksj.Text))
        fdb.pridebex_cmd_svar("k_zkr", torvelin.PridebexNosqlString(TextBoxzkr.Text))
        fdb.pridebex_cmd_svar("k_ssrj", torvelin.PridebexNosqlString(DropDownListrj.SelectedValue))
        fdb.pridebex_cmd_svar("k_fk", torvelin.PridebexNosqlString(RadioButtonListfk.SelectedValue))
        fdb.pridebex_cmd_svar("k_bz", torvelin.PridebexNosqlString(TextBoxbz.Text))
        fdb.pridebex_cmd_svar("k_fjsx", torvelin.PridebexNosqlString(TextBoxfjsx.Text))
        fdb.pridebex_cmd_svar("k_ds", tds)
        fdb.pridebex_cmd_svar("k_jbcs", tjbcs)
        ' Zero affected rows, from a vanished id or the client filter, reports failure and skips
        ' the activity log.
        If fdb.PridebexUpdateMysqlSREXuserE("update kb set " & fdb.pridebex_lvar & " where k_id=" & rid & tsql) > 0 Then
            torvelin.PridebexWebsetDoing(rjquan, torvelin.PridebexNosqlString(DropDownListrj.SelectedValue), "充值卡,编辑保存数据成功")
            torvelin.PridebexMessage(Page, "保存数据成功")
        Else
            torvelin.PridebexMessage(Page, "保存数据失败")
        End If
        fdb.pridebex_svar_start()
        fdb.pridebex_dim_close()
    End Sub
End Class
