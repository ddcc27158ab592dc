Imports torvelin.dbonet.CommonClass
Imports System.Math
Imports System.Collections.Generic
Imports System.Text

Partial Public Class AutManager
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Page-wide helper used for the cookie check, the level test, logging and messages; each query
    ''' opens its own CommonClass instance instead of using this one.
    ''' </summary>
    Dim conn As New torvelin.dbonet.CommonClass
    Dim Logname As String
    Protected Sub AutManager_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Logname comes from the manager cookie on every request, so the save handler can use it
        ' too; for levels other than 1 it restricts which glb rows and which rjb software can be
        ' seen or changed.
        Logname = conn.CheckManagerCookies(Me.Page)

        If Not IsPostBack Then
            Dim sqlpz As String = ""
            ' For a level other than 1, only a glb row whose g_sjdl or g_zh equals the login name
            ' is read; the save handler applies the same filter.
            If conn.GetLevel <> 1 Then
                sqlpz = " and (g_sjdl='" & Logname & "' or g_zh='" & Logname & "')"
            End If
            Dim id As Integer = 0
            ' TryParse leaves id at 0 when the "id" parameter is missing or not numeric.
            Integer.TryParse(conn.CheckStr(Request.Item("id")), id)
            Dim conndl As New torvelin.dbonet.CommonClass
            conndl.SetConfigConn()
            conndl.InitConn()
            Dim rsdl As SqlClient.SqlDataReader = conndl.GetReader("select g_ssrj from [glb] where g_id=" & id & sqlpz)
            If IsNothing(rsdl) Then
                conndl.CloseConn()
                conn.showmsg(Page, "读取数据错误.")
                Exit Sub
            End If
            ' When no row matches, because the id is wrong or the row is filtered out, the tree
            ' stays empty and no message is shown.
            If (rsdl.Read()) Then
                Dim ssrj As String = ""
                ssrj = rsdl("g_ssrj").ToString.Trim
                BindSoftwareTree(ssrj)
            End If
            conndl.CloseConn()
            rsdl.Close()
            rsdl.Dispose()
        End If

    End Sub
    ''' <summary>
    ''' Adds one checkbox node per rjb row. The node text is the name and code, the value is r_sbm,
    ''' and a node is checked when its code appears in the stored g_ssrj list.
    ''' </summary>
    Private Sub BindSoftwareTree(ByVal ssrj As String)
        Dim conndl As New torvelin.dbonet.CommonClass
        conndl.SetConfigConn()
        conndl.InitConn()

        Dim sqlpz As String = ""
        If conn.GetLevel <> 1 Then
            sqlpz = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] where r_sszz='" & Logname & "' order by r_id desc"
        Else
            sqlpz = "select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] order by r_id desc"
        End If

        Dim dtsqsj As DataSet = conndl.GetDataSet(sqlpz)
        For Each Barrow As DataRow In dtsqsj.Tables(0).Rows
            Dim TreeNode1 As New TreeNode()
            TreeNode1.Text = Barrow("f").ToString
            Dim bkh As String = Barrow("r_sbm").ToString()
            TreeNode1.Value = bkh
            TreeNode1.Expanded = True
            TreeNode1.ShowCheckBox = True
            TreeNode1.SelectAction = TreeNodeSelectAction.None

            ' Splits on ", ", the separator ButtonServe_Click writes, so "A1, B2" gives
            ' {"A1","B2"}; an empty ssrj gives one empty element.
            Dim sssq() As String = Split(ssrj, ", ")
            For i As Integer = 0 To UBound(sssq)
                If sssq(i) = bkh Then
                    TreeNode1.Checked = True
                    Exit For
                End If
            Next
            TreeViewrjsq.Nodes.Add(TreeNode1)
        Next
        conndl.CloseConn()
        dtsqsj.Clear()
        dtsqsj.Dispose()
    End Sub

    Protected Sub ButtonServe_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonServe.Click
        Dim strJieguo As String = ""
        Dim carry As String = ""
        Dim categoriesStr As New StringBuilder()
        For Each node As TreeNode In Me.TreeViewrjsq.CheckedNodes
            carry = conn.CheckStr(node.Value)
            If conn.RjQuanxian(carry) Then
                ' Only checked codes that pass RjQuanxian are kept, and each is followed by ", ".
                categoriesStr.AppendFormat("{0}, ", carry)
            End If
        Next
        ' Removes the trailing separator, so "A1, B2, " (length 8) becomes "A1, B2". With nothing
        ' kept, strJieguo stays empty and g_ssrj is cleared.
        If categoriesStr.Length > 2 Then
            strJieguo = categoriesStr.ToString().Remove(categoriesStr.Length - 2)
        End If
        Dim strsqlpz As String = ""
        If conn.GetLevel <> 1 Then
            strsqlpz = " and (g_sjdl='" & Logname & "' or g_zh='" & Logname & "')"
        End If
        Dim id As Integer = 0
        Integer.TryParse(conn.CheckStr(Request.Item("id")), id)
        '更新数据
        Dim conn2 As New torvelin.dbonet.CommonClass
        conn2.SetConfigConn()
        conn2.InitConn()
        ' The update also needs g_lx=0. An unmatched id, the level filter or another g_lx all give
        ' zero affected rows, and every such case gets the same failure message.
        If conn2.Execute("update glb set g_ssrj='" & strJieguo & "' where g_lx=0 and g_id=" & id & strsqlpz) > 0 Then
            conn.AdminsLog(Logname, "", "管理列表,授权软件保存成功")
            conn.showmsg(Page, "保存成功.")
        Else
            conn.showmsg(Page, "保存失败,只有代理才需授权.")
        End If
        ' The commit runs whichever branch was taken, before the connection closes.
        conn2.DBCommitTrans()
        conn2.CloseConn()
    End Sub
End Class
