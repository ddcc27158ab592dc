' Shows the rjb entries as checkboxes and lets the user choose which ones are assigned to one glb
' record, then saves that choice. On first load, the record is found by the id query value and the
' stplb value. Its g_ssrj list is passed to FTreeview, which adds one node per eligible rjb row.
' ButtonServe_Click turns the checked nodes back into a ", "-joined list and writes it to the same
' record. Both steps filter codes against the aso.Fapplication() list.
Imports System.Text
Imports System.Web.UI.WebControls

Public Class Dl_AutManager
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents TreeViewrjsq As Global.System.Web.UI.WebControls.TreeView
    Protected WithEvents ButtonServe As Global.System.Web.UI.WebControls.Button

    Dim aso As New torvelin.dbonet.DbHelper
    ''' <summary>
    ''' Set on every request, including postbacks, so the load query and the save update both match
    ''' g_sjdl against the same value.
    ''' </summary>
    Dim stplb As String

    Protected Sub Dl_AutManager_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        stplb = aso.GetLogin(Page)
        If IsPostBack = False Then
            Dim myid As String
            myid = aso.Freplace1(Request("id"))
            Dim idnum As Long
            ' A non-numeric id stops the page before any query runs, so the id only ever enters
            ' the SQL as a Long.
            If Not Long.TryParse(myid, idnum) Then
                aso.FShowMsg(Page, "读取数据错误.")
                Exit Sub
            End If
            '定义Connection
            Dim dkutz As New torvelin.dbonet.DbHelper
            dkutz.Fconopen()
            dkutz.FconTransaction()
            Dim dr As SqlClient.SqlDataReader
            dr = dkutz.Freader("select g_ssrj from [glb] where g_id=" & idnum & " and g_sjdl='" & Replace(stplb, "'", "''") & "'")
            If IsNothing(dr) Then
                dkutz.fcontransactionCommit()
                aso.FShowMsg(Page, "读取数据错误.")
                Exit Sub
            End If
            ' If no row matches this id and stplb value, FTreeview is not called and the tree
            ' stays empty.
            If dr.Read Then
                Dim shouq As String = ""
                shouq = dr("g_ssrj").ToString.Trim
                Call FTreeview(shouq)
            End If
            dkutz.fcontransactionCommit()
            dr.Close()
            dr.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Both lists are split on exactly ", ", so "A, B" yields A and B, while "A,B" stays one item
    ''' and matches no code.
    ''' </summary>
    Private Sub FTreeview(ByVal strshouq As String)
        Dim dkutz As New torvelin.dbonet.DbHelper
        dkutz.Fconopen()
        dkutz.FconTransaction()
        Dim objds As DataSet
        objds = dkutz.Fdataset("select r_sbm,(r_mc+'-'+r_sbm) as f from [rjb] order by r_id desc")
        Dim drow As DataRow
        Dim nnode As TreeNode
        For Each drow In objds.Tables(0).Rows
            nnode = New TreeNode
            Dim sbm As String = drow("r_sbm").ToString
            Dim riqx() As String = Split(aso.Fapplication(), ", ")
            Dim shouqx() As String = Split(strshouq, ", ")
            ' A row becomes a node only when its r_sbm appears in the aso.Fapplication() list.
            ' Nodes are added in descending r_id order.
            For I As Integer = 0 To UBound(riqx)
                If riqx(I) = sbm Then
                    nnode.Text = drow("f").ToString
                    nnode.Value = sbm
                    nnode.Expanded = True
                    nnode.ShowCheckBox = True
                    nnode.SelectAction = TreeNodeSelectAction.None
                    ' A stored value of "A, C" checks the A and C nodes and leaves the others
                    ' unchecked.
                    For J As Integer = 0 To UBound(shouqx)
                        If shouqx(J) = sbm Then
                            nnode.Checked = True
                        End If
                    Next
                    TreeViewrjsq.Nodes.Add(nnode)
                End If
            Next
        Next
        dkutz.fcontransactionCommit()
        objds.Clear()
        objds.Dispose()
    End Sub

    Protected Sub ButtonServe_Click(sender As Object, e As EventArgs) Handles ButtonServe.Click
        Dim strqx As String = ""
        Dim strrq As String = ""
        Dim sb As New System.Text.StringBuilder
        For Each vnode As TreeNode In TreeViewrjsq.CheckedNodes
            strrq = aso.Freplace1(vnode.Value)
            Dim riqx() As String = Split(aso.Fapplication(), ", ")
            ' Each checked value is rechecked against the current list, so a code missing from it
            ' is dropped from the saved string.
            For I As Integer = 0 To UBound(riqx)
                If riqx(I) = strrq Then
                    sb.AppendFormat("{0}, ", strrq)
                End If
            Next
        Next
        ' Removes the trailing ", ": checking A and C builds "A, C, ", which becomes "A, C". With
        ' nothing checked, strqx stays empty and g_ssrj is cleared.
        If sb.Length > 2 Then strqx = sb.ToString().Remove(sb.Length - 2)
        Dim idnum As Long
        If Not Long.TryParse(aso.Freplace1(Request("id")), idnum) Then
            aso.FShowMsg(Page, "保存失败.")
            Exit Sub
        End If
        Dim dkutz As New torvelin.dbonet.DbHelper
        dkutz.Fconopen()
        dkutz.FconTransaction()
        ' A positive affected-row count means a record with this id and stplb value exists.
        ' Otherwise the save is reported as failed.
        If dkutz.fExecute("update glb set g_ssrj='" & Replace(strqx, "'", "''") & "' where g_id=" & idnum & " and g_sjdl='" & Replace(stplb, "'", "''") & "'") > 0 Then
            aso.AddLog(stplb, "", "管理列表,授权软件保存成功")
            aso.FShowMsg(Page, "保存成功.")
        Else
            aso.FShowMsg(Page, "保存失败.")
        End If
        dkutz.FcloseCon()
        dkutz.fcontransactionCommit()
    End Sub
End Class
