Imports System.Data.SqlClient

''' <summary>
''' Loads one row of the rjb table, selected by the "id" request value, into the page's text boxes,
''' drop-down lists and radio lists on first load, and writes the edited values back with an UPDATE
''' when ButtonServe is clicked. Both handlers use F_user, which is set on every Load from
''' dbonet.getusers. Unless getogrouplevel returns 1, both handlers also limit the row to r_sszz =
''' F_user. ASP.NET raises Load before the click handler, so F_user is filled by the time a save
''' runs. The save path checks and normalises the input, makes sure sbm is not used by another row,
''' runs the update between connbegin and conncommit, and reports the result through showmsg.
''' </summary>
Public Class EditSoft
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Helper instance used for the user lookup, group level, messages, numeric checks and logging,
    ''' while database work goes through separate local instances.
    ''' </summary>
    Dim dbonet As New dbonet.CommonClass
    ''' <summary>
    ''' Assigned on every request, postbacks included, so the click handler can rely on it.
    ''' </summary>
    Dim F_user As String


    Protected Sub EditSoft_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        F_user = dbonet.getusers(Page)
        Dim where As String

        ' Controls are filled only on the first request, because on postback ViewState holds the
        ' user's edits and refilling here would overwrite them before the click handler reads
        ' them.
        If IsPostBack = False Then
            where = ""
            ' For any level other than 1, only rows whose r_sszz matches the current user can be
            ' loaded.
            If dbonet.getogrouplevel <> 1 Then
                where = " and r_sszz='" & F_user & "'"
            End If

            Dim id As String = dbonet.noinject(Request("id"))
            Dim idnum As Long
            ' A missing or non-numeric id becomes "0", so the value concatenated into the WHERE
            ' clause stays a plain number. For example, id=abc yields "where r_id=0".
            If Long.TryParse(id, idnum) = False Then
                id = "0"
            End If
            Dim sqldr As SqlDataReader
            Dim dbonet1 As New dbonet.CommonClass
            dbonet1.conn()
            dbonet1.connbegin()
            sqldr = dbonet1.getsqldr("select * from [rjb] where r_id=" & id & where)

            ' A Nothing reader is treated as a read failure. The connection is ended before the
            ' message is shown.
            If IsNothing(sqldr) Then
                dbonet1.connend()
                dbonet.showmsg(Page, "读取数据错误")
                Exit Sub
            End If
            ' If no row matches (a wrong id, or another user's row under the owner filter), the
            ' controls keep their defaults and no message is shown.
            If sqldr.Read Then
                TextBoxr_mc.Text = sqldr.Item("r_mc").ToString.Trim
                TextBoxr_sbm.Text = sqldr.Item("r_sbm").ToString.Trim
                TextBoxr_bb.Text = sqldr.Item("r_bb").ToString.Trim
                TextBoxr_sy.Text = sqldr.Item("r_sy").ToString.Trim
                TextBoxr_sysj.Text = sqldr.Item("r_sysj").ToString.Trim
                TextBoxr_gxdz.Text = sqldr.Item("r_gxdz").ToString.Trim
                TextBoxr_xytz.Text = sqldr.Item("r_xytz").ToString.Trim
                TextBoxr_zbksj.Text = sqldr.Item("r_zbksj").ToString.Trim
                TextBoxr_gg.Text = sqldr.Item("r_gg").ToString.Trim
                TextBoxr_jtsj.Text = sqldr.Item("r_jtsj").ToString.Trim
                TextBoxr_zssj.Text = sqldr.Item("r_zssj").ToString.Trim
                TextBoxr_tgtime1.Text = sqldr.Item("r_tgtime1").ToString.Trim
                TextBoxr_tgtime2.Text = sqldr.Item("r_tgtime2").ToString.Trim
                ' Setting SelectedValue to a value that no list item has raises an exception, so
                ' the stored codes must match the list items.
                DropDownListr_zt.SelectedValue = sqldr.Item("r_zt").ToString.Trim
                DropDownListr_zcms.SelectedValue = sqldr.Item("r_zcms").ToString.Trim
                DropDownListr_bdms.SelectedValue = sqldr.Item("r_bdms").ToString.Trim
                DropDownListr_xyzt.SelectedValue = sqldr.Item("r_xyzt").ToString.Trim
                ' The stored text goes through CBool and bool2str to become the radio item value.
                ' For example, "True" becomes "1".
                RadioButtonListr_gxfs.SelectedValue = bool2str(CBool(sqldr.Item("r_gxfs").ToString.Trim))
                RadioButtonListr_szby.SelectedValue = bool2str(CBool(sqldr.Item("r_szby").ToString.Trim))
                RadioButtonListduo.SelectedValue = sqldr.Item("r_more").ToString.Trim
                DropDownListr_jbms.SelectedValue = sqldr.Item("r_jbms").ToString.Trim
                TextBoxr_sszz.Text = sqldr.Item("r_sszz").ToString.Trim
            End If
            dbonet1.connend()
            sqldr.Close()
            sqldr.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Maps True to "1" and False to "0".
    ''' </summary>
    Function bool2str(ByVal bool As Boolean) As String
        If bool = True Then
            Return "1"
        End If
        Return "0"
    End Function


    Protected Sub ButtonServe_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonServe.Click

        Dim dbonet1 As New dbonet.CommonClass()
        Dim r_sy As String = dbonet1.noinject(TextBoxr_sy.Text)
        Dim r_sysj As String = dbonet1.noinject(TextBoxr_sysj.Text)
        Dim r_zssj As String = dbonet1.noinject(TextBoxr_zssj.Text)
        Dim r_zbksj As String = dbonet1.noinject(TextBoxr_zbksj.Text)
        Dim r_tgtime1 As String = dbonet1.noinject(TextBoxr_tgtime1.Text)
        Dim r_tgtime2 As String = dbonet1.noinject(TextBoxr_tgtime2.Text)
        Dim r_sszz As String = dbonet1.noinject(TextBoxr_sszz.Text)
        Dim r_zt As String = dbonet1.noinject(DropDownListr_zt.SelectedValue)
        Dim r_zcms As String = dbonet1.noinject(DropDownListr_zcms.SelectedValue)
        Dim r_bdms As String = dbonet1.noinject(DropDownListr_bdms.SelectedValue)
        Dim r_szby As String = dbonet1.noinject(RadioButtonListr_szby.SelectedValue)
        Dim r_gxfs As String = dbonet1.noinject(RadioButtonListr_gxfs.SelectedValue)
        Dim r_xyzt As String = dbonet1.noinject(DropDownListr_xyzt.SelectedValue)
        Dim r_more As String = dbonet1.noinject(RadioButtonListduo.SelectedValue)
        Dim r_jbms As String = dbonet1.noinject(DropDownListr_jbms.SelectedValue)
        Dim where As String = ""

        ' For levels other than 1, the text box value is ignored and r_sszz is forced to the
        ' current user. The update is also limited to that user's rows.
        If dbonet.getogrouplevel <> 1 Then
            r_sszz = F_user
            where = " and r_sszz='" & F_user & "'"
        End If


        ' Non-numeric entries fall back to "0" because these values are inserted into the SQL
        ' unquoted. A blank r_sy, for example, writes r_sy=0.
        If dbonet.noisnumeric(r_sy) = False Then
            r_sy = "0"
        End If
        If dbonet.noisnumeric(r_sysj) = False Then
            r_sysj = "0"
        End If
        If dbonet.noisnumeric(r_zssj) = False Then
            r_zssj = "0"
        End If

        If dbonet.noisnumeric(r_zbksj) = False Then
            r_zbksj = "0"
        End If
        If dbonet.noisnumeric(r_tgtime1) = False Then
            r_tgtime1 = "0"
        End If
        If dbonet.noisnumeric(r_tgtime2) = False Then
            r_tgtime2 = "0"
        End If

        Dim sbm As String = ""
        sbm = dbonet1.noinject(TextBoxr_sbm.Text)
        ' The length limit of 10 applies to the value returned by noinject, not to the raw text.
        If sbm.Length > 10 Then
            dbonet.showmsg(Page, "软件识别码长度不能超过10位.")
            Exit Sub
        End If
        If sbm = "" Then
            dbonet.showmsg(Page, "软件识别码不能为空.")
            Exit Sub
        End If

        If dbonet1.noinject(TextBoxr_mc.Text) = "" Then
            dbonet.showmsg(Page, "软件名称不能为空.")
            Exit Sub
        End If

        ' The id is read again from the request on postback, with the same "0" fallback used in
        ' Load.
        Dim id As String = dbonet1.noinject(Request("id"))
        Dim idnum As Long
        If Long.TryParse(id, idnum) = False Then
            id = "0"
        End If

        Dim optnum As Long
        ' Every one of the eight list selections must parse as a Long. An empty or non-integer
        ' selection stops the save before the database is touched.
        For Each optval As String In New String() {r_zt, r_zcms, r_bdms, r_szby, r_gxfs, r_xyzt, r_more, r_jbms}
            If Long.TryParse(optval, optnum) = False Then
                dbonet.showmsg(Page, "保存失败.")
                Exit Sub
            End If
        Next
        ' Round-tripping through Long.Parse normalises the text, so " 007" becomes "7" and only
        ' digits and an optional sign reach the SQL.
        r_zt = Long.Parse(r_zt).ToString()
        r_zcms = Long.Parse(r_zcms).ToString()
        r_bdms = Long.Parse(r_bdms).ToString()
        r_szby = Long.Parse(r_szby).ToString()
        r_gxfs = Long.Parse(r_gxfs).ToString()
        r_xyzt = Long.Parse(r_xyzt).ToString()
        r_more = Long.Parse(r_more).ToString()
        r_jbms = Long.Parse(r_jbms).ToString()

        dbonet1.conn()

        ' The duplicate check skips the row being edited. Any other row with the same sbm blocks
        ' the save.
        If dbonet1.readselect("select r_id from [rjb] where r_sbm='" & sbm & "' and r_id<>" & id) = True Then
            dbonet.showmsg(Page, "此软件识别码已经存在.")
            Exit Sub
        End If

        dbonet1.connbegin()
        Dim sql As String = "update rjb set r_mc='" & dbonet1.noinject(TextBoxr_mc.Text) & "',r_sbm='" & sbm & "',r_bb='" & dbonet1.noinject(TextBoxr_bb.Text) & "',r_gxdz='" & dbonet1.noinject(TextBoxr_gxdz.Text) _
                           & "',r_xytz='" & dbonet1.noinject(TextBoxr_xytz.Text) & "',r_gg='" & dbonet1.noinject(TextBoxr_gg.Text) _
                           & "',r_jtsj='" & dbonet1.noinject(TextBoxr_jtsj.Text) _
                           & "',r_zt=" & r_zt _
                           & ",r_zcms=" & r_zcms _
                           & ",r_bdms=" & r_bdms _
                           & ",r_sy=" & r_sy _
                           & ",r_sysj=" & r_sysj _
                           & ",r_szby=" & r_szby _
                           & ",r_zssj=" & r_zssj _
                           & ",r_gxfs=" & r_gxfs _
                           & ",r_xyzt=" & r_xyzt _
                           & ",r_zbksj=" & r_zbksj _
                           & ",r_tgtime1=" & r_tgtime1 _
                           & ",r_tgtime2=" & r_tgtime2 _
                           & ",r_more=" & r_more _
                           & ",r_jbms=" & r_jbms _
                           & ",r_sszz='" & r_sszz _
                           & "' where r_id=" & id & where

        Dim mos As Integer
        ' runsql's result is taken as the affected row count. A value of 0 means the id (or, under
        ' the owner filter, the ownership) matched nothing, and only a positive count writes the
        ' log entry.
        mos = dbonet1.runsql(sql)
        If mos > 0 Then
            dbonet.writebooklog(F_user, sbm, "软件列表,编辑保存成功")
            dbonet.showmsg(Page, "保存成功.")
        Else
            dbonet.showmsg(Page, "保存失败.")
        End If
        ' The commit runs on both the success and the failure branch.
        dbonet1.conncommit()
        dbonet1.connend()
    End Sub
End Class
