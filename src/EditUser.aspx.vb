' Lets a user edit one row of table yhb, picked by the id request value. On first load it fills
' the software dropdown from rjb, reads the row and copies each column into a control. When
' myRemark is not 1, both the read and the update add the software condition from SqlRjlist. On
' save it validates the inputs and checks that the account is unique within the chosen software.
' It then builds the update through Jia calls and writes an AddBeizhu entry on success. GetRjist
' must run before the row is read, because setting SelectedValue needs the list items.
Imports System.Data.SqlClient
Imports System.Web.UI

Public Class EditUser
    Inherits System.Web.UI.Page
    Private _dboface As New dbonet.iface
    ''' <summary>
    ''' Set on every Load, which runs before the click handler, so ButtonServe_Click and GetRjist
    ''' can both use it.
    ''' </summary>
    Private c_myname As String

    Protected Sub EditUser_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        c_myname = _dboface.GetMyname(Page) '取出自己的用户名

        ' Runs only on the first request, because reloading on postback would overwrite the values
        ' the user just posted.
        If Not IsPostBack Then
            Call GetRjist() '取出软件列表


            '软件条件构造
            Dim rjtj As String = ""
            ' A myRemark of 1 reads with no software restriction; any other value appends the
            ' condition with " and ".
            If _dboface.myRemark <> 1 Then
                rjtj = " and " & _dboface.SqlRjlist("y_ssrj", "")
            End If

            Dim y_id As String = _dboface.SqlString(Request("id"))
            Dim idValue As Long
            ' For example "12" passes and "12a" or an empty value alerts and stops. The query
            ' below still concatenates y_id, not idValue.
            If Not Long.TryParse(y_id, idValue) Then
                _dboface.JsAlert(Page, "读取数据错误")
                Exit Sub
            End If
            '打开数据
            Dim _Dbhelp As New dbonet.iface
            _Dbhelp.InitConnection()
            _Dbhelp.OpenConnection()
            Dim DataReader As SqlDataReader = _Dbhelp.ExecuteReader("select * from [yhb] where y_id=" & y_id & rjtj)
            If IsNothing(DataReader) = True Then
                _Dbhelp.CloseConnection()
                _dboface.JsAlert(Page, "读取数据错误")
                Exit Sub
            End If
            ' If no row matches, for example an id under software outside the condition, the
            ' controls stay empty and no alert is shown.
            If DataReader.Read() Then
                TextBoxzh.Text = DataReader("y_zh").ToString.Trim()
                TextBoxmm.Text = DataReader("y_mm").ToString.Trim()
                TextBoxjqm.Text = DataReader("y_jqm").ToString.Trim()
                TextBoxyxh.Text = DataReader("y_bz").ToString.Trim()
                Dim tm_c_ip As String = DataReader("y_ip").ToString.Trim()
                TextBoxip.Text = tm_c_ip
                TextBoxssdl.Text = DataReader("y_ssdl").ToString.Trim()
                TextBoxbz.Text = DataReader("y_bz2").ToString.Trim
                TextBoxzdy.Text = DataReader("y_zdy").ToString.Trim()
                DropDownListrj.SelectedValue = DataReader("y_ssrj").ToString.Trim()
                TextBoxzcsj.Text = CStr(DataReader("y_cz"))
                TextBoxdqsj.Text = CStr(DataReader("y_dq"))
                ' CBool turns the column text into a Boolean, and CheckTrue maps it to "1" or "0"
                ' to match the radio values. Text that CBool cannot convert throws here.
                RadioButtonListlx.SelectedValue = CheckTrue(CBool(DataReader("y_lx").ToString.Trim()))
                RadioButtonListzx.SelectedValue = CheckTrue(CBool(DataReader("y_zx").ToString.Trim()))
                RadioButtonListzt.SelectedValue = DataReader("y_zt").ToString.Trim()
                TextBoxds.Text = DataReader("y_ds").ToString
                TextBoxjbcs.Text = DataReader("y_jbcs").ToString
                TextBoxfjsx.Text = DataReader("y_fjsx").ToString.Trim()
                ' The place lookup runs only when the getipcity setting is "1", and it uses the IP
                ' read above.
                If _dboface.OpenString("getipcity") = "1" Then
                    TextBoxgsd.Text = _dboface.WebClient("http://i3.example/jdsys/ip.asp?ip=" & tm_c_ip, "")

                End If
            End If
            ' All values are already copied into controls, so closing the connection before the
            ' reader loses nothing.
            _Dbhelp.CloseConnection()
            DataReader.Close()
            DataReader.Dispose()
        End If
    End Sub

    Protected Sub ButtonServe_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonServe.Click
        '读表单
        If _dboface.SqlString(TextBoxzh.Text) = "" Or _dboface.SqlString(TextBoxmm.Text) = "" Or _dboface.SqlString(DropDownListrj.SelectedValue) = "" Then
            _dboface.JsAlert(Page, "填写信息不完整.")
            Exit Sub
        End If
        Dim y_ds As String = _dboface.SqlString(TextBoxds.Text)
        Dim y_jbcs As String = _dboface.SqlString(TextBoxjbcs.Text)
        If _dboface.IsNumber(y_ds) = False Then
            _dboface.JsAlert(Page, "剩余点数输入错误,只能输入数字.")
            Exit Sub
        End If
        If _dboface.IsNumber(y_jbcs) = False Then
            _dboface.JsAlert(Page, "解绑次数输入错误,只能输入数字.")
            Exit Sub
        End If
        If _dboface.PanduanRjist(_dboface.SqlString(DropDownListrj.SelectedValue)) = False Then
            _dboface.JsAlert(Page, "无权限操作此软件.")
            Exit Sub
        End If
        Dim idValue As Long
        ' The id comes back from the request, which a postback still carries; a non-numeric id
        ' stops before the update.
        If Not Long.TryParse(_dboface.SqlString(Request("id")), idValue) Then
            _dboface.JsAlert(Page, "保存数据失败")
            Exit Sub
        End If

        '软件条件构造
        Dim rjtj As String = ""
        If _dboface.myRemark <> 1 Then
            rjtj = " and " & _dboface.SqlRjlist("y_ssrj", "")
        End If


        '开始更新
        Dim _dbface As New dbonet.iface
        _dbface.InitConnection()
        ' This looks for another row, excluding the current id, with the same account under the
        ' same software. It runs after InitConnection and before OpenConnection.
        If _dbface.IsExists("select y_id from [yhb] where y_zh='" & _dboface.SqlString(TextBoxzh.Text) & "' and y_id<>" & _dboface.SqlString(Request("id")) & " and y_ssrj='" & _dboface.SqlString(DropDownListrj.SelectedValue) & "'") Then
            _dboface.JsAlert(Page, "此账号已经被使用")
            Exit Sub
        End If
        '开始准备更新
        _dbface.OpenConnection()
        ' Qian is called before the Jia calls and again after the update, and Sqlstr is read
        ' between them as the SET clause.
        _dbface.Qian()
        _dbface.Jia("y_zh", _dboface.SqlString(TextBoxzh.Text))
        _dbface.Jia("y_mm", _dboface.SqlString(TextBoxmm.Text))
        _dbface.Jia("y_jqm", _dboface.SqlString(TextBoxjqm.Text))
        _dbface.Jia("y_bz", _dboface.SqlString(TextBoxyxh.Text))
        _dbface.Jia("y_ip", _dboface.SqlString(TextBoxip.Text))
        _dbface.Jia("y_ssdl", _dboface.SqlString(TextBoxssdl.Text))
        _dbface.Jia("y_ssrj", _dboface.SqlString(DropDownListrj.SelectedValue))
        _dbface.Jia("y_bz2", _dboface.SqlString(TextBoxbz.Text))
        _dbface.Jia("y_zdy", _dboface.SqlString(TextBoxzdy.Text))
        _dbface.Jia("y_cz", _dboface.SqlString(TextBoxzcsj.Text))
        _dbface.Jia("y_dq", _dboface.SqlString(TextBoxdqsj.Text))
        _dbface.Jia("y_lx", _dboface.SqlString(RadioButtonListlx.SelectedValue))
        _dbface.Jia("y_zx", _dboface.SqlString(RadioButtonListzx.SelectedValue))
        _dbface.Jia("y_zt", _dboface.SqlString(RadioButtonListzt.SelectedValue))
        _dbface.Jia("y_fjsx", _dboface.SqlString(TextBoxfjsx.Text))
        _dbface.Jia("y_ds", y_ds)
        _dbface.Jia("y_jbcs", y_jbcs)
        ' Only a positive affected-row count counts as success; a row filtered out by rjtj gives
        ' zero and the failure alert.
        If _dbface.ExecuteNonQuery("update yhb set " & _dbface.Sqlstr & " where y_id=" & _dboface.SqlString(Request("id")) & rjtj) > 0 Then
            _dboface.AddBeizhu(c_myname, _dboface.SqlString(DropDownListrj.SelectedValue), "会员列表,编辑保存成功")
            _dboface.JsAlert(Page, "保存数据成功")
        Else
            _dboface.JsAlert(Page, "保存数据失败")
        End If
        _dbface.Qian()
        _dbface.CloseConnection()

    End Sub
    ''' <summary>
    ''' Produces "1" for True and "0" for False, the values the radio lists use.
    ''' </summary>
    Public Function CheckTrue(ByVal Bools As Boolean) As String
        If Bools = True Then
            Return "1"
        Else
            Return "0"
        End If
    End Function
    ''' <summary>
    ''' When myRemark is not 1, only software whose r_sszz equals the current user's name is listed.
    ''' Each item shows r_mc-r_sbm, has the value r_sbm, and the newest r_id comes first.
    ''' </summary>
    Private Sub GetRjist()
        Dim _dbone As New dbonet.iface
        _dbone.InitConnection()
        '打开数据库读取软件
        _dbone.OpenConnection()
        Dim sql As String = ""
        If _dboface.myRemark <> 1 Then
            sql = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] where r_sszz='" & _dboface.SqlString(c_myname) & "' order by r_id desc"
        Else
            sql = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] order by r_id desc"
        End If

        Dim rjlist As DataSet = _dbone.GetDataSet(sql)
        DropDownListrj.DataTextField = "f"
        DropDownListrj.DataValueField = "r_sbm"
        DropDownListrj.DataSource = rjlist
        DropDownListrj.DataBind()
        _dbone.CloseConnection()
        ' The DataSet is released after DataBind has copied its rows into the dropdown items.
        rjlist.Clear()
        rjlist.Dispose()
    End Sub
End Class
