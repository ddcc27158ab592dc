Imports torvelin.dbonet

''' <summary>
''' rjquan is rebuilt by PridebexChecksoftone on every load, postbacks included, because page fields
''' do not survive between requests. ButtonServe_Click relies on this, since it uses rjquan for the
''' log entry.
''' </summary>
Public Class AddBlack
    Inherits System.Web.UI.Page
    Dim pridebex As New CommonClass
    Dim rjquan As String
    Protected Sub AddBlack_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        rjquan = pridebex.PridebexChecksoftone(Page)
        ' The list is bound only on the first view. On a postback, rebinding before the click
        ' handler runs would reset DropDownListrj and lose the posted selection.
        If IsPostBack = False Then
            DropdownlistBind()
        End If
    End Sub
    Private Sub DropdownlistBind()
        Dim fdb_drop As New CommonClass
        fdb_drop.pridebex_dim_open()
        fdb_drop.pridebex_cnn_open()
        Dim Ssql As String = ""
        ' Only level 1 sees every row of rjb. Other levels see only the rows whose r_sszz equals
        ' rjquan. Each item shows "name-code" and submits r_sbm as its value.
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

    Protected Sub ButtonServe_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonServe.Click
        ' The rights check on the chosen code runs before the insert, so a refused code writes no
        ' row and no log entry.
        If pridebex.PridebexClientCheckpower(pridebex.PridebexNosqlString(DropDownListrj.SelectedValue)) = False Then
            pridebex.PridebexMessage(Page, "无权限操作此软件.")
            Exit Sub
        End If
        ' CoreParamTable takes the SQL and then name/value pairs, so the five typed values reach
        ' the database as parameters.
        CommonClass.CoreParamTable("insert into [jdblack](b_user,b_jqm,b_ip,b_so,b_ssrj) values (@u,@j,@i,@s,@r)",
            "@u", TextBoxzh.Text.Trim(), "@j", TextBoxjqm.Text.Trim(), "@i", TextBoxip.Text.Trim(), "@s", TextBoxbz.Text.Trim(),
            "@r", DropDownListrj.SelectedValue.Trim())
        pridebex.PridebexWebsetDoing(rjquan, pridebex.PridebexNosqlString(DropDownListrj.SelectedValue), "黑名单添加成功")
        pridebex.PridebexMessage(Page, "添加数据成功.")
    End Sub
End Class
