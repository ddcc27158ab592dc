Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.UI.WebControls
Partial Public Class Dl_AddCard
    Inherits System.Web.UI.Page

    Dim gtp As New torvelin.dbonet.DbHelper
    Dim dl As String

    Private Shared ReadOnly rngKm As New RNGCryptoServiceProvider()

    Protected Sub Dl_AddCard_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        dl = gtp.GetLogin(Page)

        If Not IsPostBack Then
            Call BindDl()
        End If
    End Sub
    Private Sub BindDl()
        Dim gbl As New torvelin.dbonet.DbHelper

        Dim seks As String = ""

        Dim dangqians As String = ""

        gbl.connectionsucai()
        gbl.dbopensucai()

        Dim rs As SqlDataReader = gbl.GCGR("select r_sbm from [rjb] order by r_id desc")
        If IsNothing(rs) Then
            gbl.dbclosesucai()
            rs?.Close()
            rs?.Dispose()
            Response.Redirect("../Login.aspx")
            Response.End()
        End If
        Do While rs.Read
            dangqians = rs("r_sbm").ToString.Trim

            Dim zss As String = gtp.GetKzSsrjDl

            Dim zaa() As String = Split(zss, ", ")
            Dim aa As Integer
            For aa = 0 To UBound(zaa)
                If zaa(aa) = dangqians Then

                    If seks = "" Then
                        seks = "a_klssrj='" & dangqians & "'"
                    Else
                        seks = seks & " or a_klssrj='" & dangqians & "'"
                    End If

                End If
            Next

        Loop
        gbl.dbclosesucai()
        rs.Close()
        rs.Dispose()

        If seks = "" Then
            seks = "a_klssrj=''"
        End If


        Dim gbl21 As New torvelin.dbonet.DbHelper

        gbl21.connectionsucai()
        gbl21.dbopensucai()

        Dim ds As DataSet = gbl21.GCDS("select a_klmc,(a_klmc+'-'+a_klssrj) as f from [ajg] where (a_zt=0 or (a_zt=2 and a_klssdl='" & dl & "')) and (" & seks & ") order by a_id desc")

        DropDownListkz.DataTextField = "f"
        DropDownListkz.DataValueField = "a_klmc"
        DropDownListkz.DataSource = ds
        DropDownListkz.DataBind()

        gbl21.dbclosesucai()
        ds.Clear()
        ds.Dispose()
    End Sub

    Protected Sub ButtonServe_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonServe.Click
        If NumberBoxsl.Text = "" Then
            gtp.JsTips(Page, "请填写生成数量.")
            Exit Sub
        End If
        If gtp.CounterSrnumber1(NumberBoxsl.Text) = False Then
            gtp.JsTips(Page, "生成数量输入错误,只能输入数字.")
            Exit Sub
        End If

        Dim gbl As New torvelin.dbonet.DbHelper

        gbl.connectionsucai()
        gbl.dbopensucai()

        Dim rs As SqlDataReader = gbl.GCGR("select * from [ajg] where a_klmc='" & gtp.SqlEncode(DropDownListkz.SelectedValue) & "' and (a_zt=0 or (a_zt=2 and a_klssdl='" & dl & "'))")

        If IsNothing(rs) Then
            gbl.dbclosesucai()
            rs?.Close()
            rs?.Dispose()
            gtp.JsTips(Page, "此卡种不可用.")
            Exit Sub
        End If

        If rs.Read Then
            Dim ids As Integer = rs("a_klsj")
            Dim typess As Integer = rs("a_klws")


            Dim os As String = rs("a_klssrj")
            Dim momey As Double = rs("a_kljg")

            Dim pre As String = rs("a_klkt").ToString.Trim
            Dim zhouwei As Integer = rs("a_klds")

            Dim xhj As Integer = rs("a_kljbcs")
            Dim myfjsx As String = rs("a_klfjsx").ToString.Trim
            gbl.dbclosesucai()
            rs.Close()
            rs.Dispose()

            If ids > 9000 Then
                gtp.JsTips(Page, "卡种时间不能大于9000天.")
                Exit Sub
            End If

            Dim xxu As Integer = 0

            Dim zarrys() As String = Split(gtp.GetKzSsrjDl, ", ")
            Dim yy As Integer

            For yy = 0 To UBound(zarrys)
                If zarrys(yy) = os Then

                    GoTo xxxw
                End If
            Next

            GoTo xzt
xxxw:
            xxu = 1
xzt:

            If xxu = 0 Then
                gtp.JsTips(Page, "此卡种不可用.")
                Exit Sub
            End If

            If gtp.GetYue <= 0 Then
                gtp.JsTips(Page, "代理余额不足，请充值.")
                Exit Sub
            ElseIf gtp.GetDaili < 0 Then
                gtp.JsTips(Page, "代理等级错误，请联系管理员.")
                Exit Sub
            End If
            Dim needmoney As Double = CInt(NumberBoxsl.Text) * momey * gtp.GetDaili / 10
            If needmoney < 0 Then
                gtp.JsTips(Page, "系统计算价格错误，请联系管理员.")
                Exit Sub
            End If

            Dim aftermoney As Double = gtp.GetYue - needmoney

            If aftermoney < 0 Then
                gtp.JsTips(Page, "代理余额不足，请充值.")
                Exit Sub
            End If





            Dim gbl2 As New torvelin.dbonet.DbHelper


            Dim lens As Integer
            Dim xlxu As Integer

            If typess = 0 Then
                lens = 32 - pre.Length
                xlxu = 0
            ElseIf typess = 1 Then
                lens = 16 - pre.Length
                xlxu = 0
            ElseIf typess = 3 Then
                lens = 32 - pre.Length
                xlxu = 3
            ElseIf typess = 2 Then
                lens = 32 - pre.Length
                xlxu = 1
            End If

            If lens < 1 Then
                gtp.JsTips(Page, "此卡种位数错误.")
                Exit Sub
            End If


            gbl2.connectionsucai()
            gbl2.dbopensucai()
            gbl2.dbastarttransactionsucai()
            If gbl2.GCU("update glb set g_yue=g_yue-" & needmoney & ",g_yxf=g_yxf+" & needmoney & " where g_zh='" & dl & "' and g_id=" & gtp.GetUid & " and g_yue>=" & needmoney) <= 0 Then
                gbl2.dbarollbacksucai()
                gbl2.dbclosesucai()
                gtp.JsTips(Page, "系统处理金额错误，请联系管理员.")
                Exit Sub

            End If

            Dim chongzks As String = ""
            Dim bsc_cw_qx5 As Boolean = False

            Dim kms As String


            Dim o As Integer
            For o = 1 To NumberBoxsl.Text
sucaykm:
                If xlxu = 1 Then
                    kms = pre & NumberStr(lens)
                ElseIf xlxu = 3 Then
                    kms = pre & NumberStrnumber1(lens)
                Else
                    kms = pre & NumberStrnumber(lens)
                End If

                If SqlZht(Mid(kms, Len(pre) + 1)) = 1 Then
                    GoTo sucaykm
                End If


                If gbl2.GCRET("select k_id from [kb] where k_km='" & kms & "' and k_ssrj='" & os & "'") = True Then
                    GoTo sucaykm
                ElseIf gbl2.GCRET("select y_id from [yhb] where y_zh='" & kms & "' and  y_ssrj='" & os & "'") = True Then
                    GoTo sucaykm
                End If


                If gbl2.GCU("insert into kb (k_km,k_sj,k_zkr,k_ssrj,k_bz,k_fk,k_zksj,k_ds,k_jbcs,k_fjsx) values ('" & kms & "','" & ids & "','" & dl & "','" & os & "','" & gtp.SqlEncode(TextBoxbz.Text) & "',1,GetDate()," & zhouwei & "," & xhj & ",'" & myfjsx & "')") > 0 Then
                    If chongzks = "" Then
                        chongzks = kms
                    Else
                        chongzks = chongzks & vbCrLf & kms
                    End If
                Else
                    GoTo tioi

                End If

            Next

            GoTo jmps
tioi:
            bsc_cw_qx5 = True
jmps:


            If bsc_cw_qx5 = True Then
                gbl2.dbarollbacksucai()
                gbl2.dbclosesucai()
                gtp.JsTips(Page, "生成充值卡失败,请联系管理员.")
            Else
                gbl2.dbacommittransactionsucai()
                gbl2.dbclosesucai()
                TextBoxczk.Text = chongzks
                gtp.JsTips(Page, "生成充值卡成功.")
                gtp.AddRiZhi(dl, os, "生成充值卡[数量:" & NumberBoxsl.Text & "类型:" & DropDownListkz.SelectedValue & "]")
            End If


        Else
            gbl.dbclosesucai()
            rs.Close()
            rs.Dispose()
            gtp.JsTips(Page, "此卡种不可用.")
            Exit Sub
        End If


    End Sub

    Private Function SecureIndex(ByVal count As Integer) As Integer
        Dim buf(3) As Byte
        rngKm.GetBytes(buf)
        Return CInt(BitConverter.ToUInt32(buf, 0) Mod CUInt(count))
    End Function

    Private Function NumberStrnumber(ByVal count As Integer)
        Dim aa As String = ""

        Dim bb As String = "A,B,C,D,E,F,G,H,I,J,K,L,M,N,O,P,Q,R,T,U,V,W,X,Y,Z,1,2,3,4,5,6,7,8,9,0"

        Dim i As Integer
        For i = 1 To count
            aa = aa & Split(bb, ",")(SecureIndex(34 - 0 + 1))
        Next
        Return aa
    End Function

    Private Function NumberStr(ByVal count As Integer)
        Dim aa As String = ""

        Dim bb As String = "A,B,C,D,E,F,G,H,I,J,K,L,M,N,O,P,Q,R,T,U,V,W,X,Y,Z"

        Dim i As Integer
        For i = 1 To count
            aa = aa & Split(bb, ",")(SecureIndex(24 - 0 + 1))
        Next
        Return aa
    End Function

    Private Function NumberStrnumber1(ByVal count As Integer)
        Dim aa As String = ""

        Dim bb As String = "1,2,3,4,5,6,7,8,9,0"

        Dim i As Integer
        For i = 1 To count
            aa = aa & Split(bb, ",")(SecureIndex(9 - 0 + 1))
        Next
        Return aa
    End Function

    Private Function SqlZht(ByVal str As String) As Integer
        Dim sqls As Integer = 0
        Dim str_con As String = LCase(str)
        Dim comp_str As String
        comp_str = "exec|select|drop|alter|exists|union|and|or|xor|order|mid|asc|execute|xp_cmdshell|insert|update|delete|join|declare|char|sp_oacreate|wscript.shell|xp_regwrite|'|;|--"

        Dim arr_str As String()
        arr_str = Split(comp_str, "|")
        Dim i2 As Integer
        For i2 = 0 To UBound(arr_str)
            If InStr(str_con, arr_str(i2)) <> 0 Then
                GoTo xx1
            End If
        Next

        GoTo xx2
xx1:
        sqls = 1
xx2:

        Return sqls
    End Function

    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Response.Clear()
        Response.Buffer = True
        Response.Charset = "GB2312"
        Response.AppendHeader("Content-Disposition", "attachment;filename=" & String.Format("{0:yyyyMMddHHmmss}", DateTime.Now) & ".txt")
        Response.ContentEncoding = System.Text.Encoding.GetEncoding("GB2312")
        Response.ContentType = "text/plain"
        Me.EnableViewState = False
        Response.Write(TextBoxczk.Text.ToString())
        Response.End()
    End Sub
End Class
