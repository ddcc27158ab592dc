Imports System.Data.SqlClient
''' <summary>
''' Edits one [yhb] row chosen by the id query value and limited to y_ssdl equal to the CheckLogin
''' result. On the first request, Load fills the form from y_zh, y_mm, y_bz and y_zx. Save builds
''' the SET clause through the helper's ClearData, AddData and UpdateData calls and writes back
''' y_mm, y_bz and y_zx; y_zh is shown but never updated.
''' </summary>
Public Class Dl_EditUser
    Inherits System.Web.UI.Page
    Dim GetValue As New dbonet.DbHelper
    Dim Sjdl As String
    Protected Sub Dl_EditUser_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Sjdl = GetValue.CheckLogin(Me.Page)
        If Not IsPostBack Then
            Dim uid As String = RequestId()
            Dim Connection As New dbonet.DbHelper
            Connection.dbstart()
            Connection.dbopen()
            Dim Reader As SqlDataReader = Connection.runsql("select * from [yhb] where y_id=" & uid & " and y_ssdl='" & Sjdl & "'")
            If IsNothing(Reader) Then
                Connection.dbclose()
                GetValue.JS_Alert(Me.Page, "读取数据错误.")
                Return
            End If
            If Reader.Read Then
                TextBoxzh.Text = Reader("y_zh").ToString.Trim
                ' The stored y_mm is shown as is, and save always writes the box's current text
                ' back.
                TextBoxmm.Text = Reader("y_mm").ToString.Trim
                TextBoxyxh.Text = Reader("y_bz").ToString.Trim

                ' GetZt turns the y_zx text into "1" or "0" for the radio list.
                RadioButtonListzx.SelectedValue = GetZt(Reader("y_zx").ToString.Trim)
            End If
            Connection.dbclose()
            Reader.Close()
            Reader.Dispose()
        End If
    End Sub
    Function GetZt(ByVal Stat As Boolean) As String
        If Stat = True Then
            Return "1"
        Else
            Return "0"
        End If
    End Function
    ''' <summary>
    ''' An invalid or missing id becomes "0", which matches no row in the queries that use it.
    ''' </summary>
    Private Function RequestId() As String
        Dim id As Long
        If Long.TryParse(Request("id"), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, id) Then
            Return id.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return "0"
    End Function
    Protected Sub ButtonServe_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonServe.Click
        Dim Connection As New dbonet.DbHelper
        Connection.dbstart()
        Connection.dbopen()
        ' Clearing first means only the three fields added below go into the SET text that
        ' UpdateData returns.
        Connection.ClearData()
        Connection.AddData("y_mm", GetValue.Sqlinput(TextBoxmm.Text))
        Connection.AddData("y_bz", GetValue.Sqlinput(TextBoxyxh.Text))
        Connection.AddData("y_zx", GetValue.Sqlinput(RadioButtonListzx.SelectedValue))
        ' Zero affected rows, for example an id whose y_ssdl is not Sjdl, gives the failure alert.
        If Connection.ExecuteSql("update yhb set " & Connection.UpdateData() & " where y_id=" & RequestId() & " and y_ssdl='" & Sjdl & "'") > 0 Then
            GetValue.AddLog(Sjdl, "", "会员列表,编辑保存成功")
            GetValue.JS_Alert(Me.Page, "保存数据成功.")
        Else
            GetValue.JS_Alert(Me.Page, "保存数据失败.")
        End If
        Connection.ClearData()
        Connection.dbclose()
    End Sub
End Class
