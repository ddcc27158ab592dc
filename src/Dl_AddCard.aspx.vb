Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.UI.WebControls
Partial Public Class Dl_AddCard
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared helper used for the login lookup, messages, balance and level reads; dl holds the
    ''' account name returned by GetLogin and is reused in the queries below.
    ''' </summary>
    Dim gtp As New torvelin.dbonet.DbHelper
    Dim dl As String

    ''' <summary>
    ''' One shared cryptographic generator backs every character pick in SecureIndex, across all
    ''' requests.
    ''' </summary>
    Private Shared ReadOnly rngKm As New RNGCryptoServiceProvider()

    Protected Sub Dl_AddCard_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs on every request, including postbacks, so dl is set before ButtonServe_Click uses
        ' it.
        dl = gtp.GetLogin(Page)

        ' The list is bound only on first load; on postback the dropdown keeps its items and
        ' selection from view state.
        If Not IsPostBack Then
            Call BindDl()
        End If
    End Sub
    ''' <summary>
    ''' Fills DropDownListkz with the card types this agent may use. It reads every software code
    ''' from rjb, keeps those that also appear in the agent's list from GetKzSsrjDl, and turns them
    ''' into an OR filter over a_klssrj.
    ''' </summary>
    Private Sub BindDl()
        Dim gbl As New torvelin.dbonet.DbHelper

        Dim softWhere As String = ""

        Dim softCode As String = ""

        gbl.connectionsucai()
        gbl.dbopensucai()

        Dim rs As SqlDataReader = gbl.SqlQueryReader("select r_sbm from [rjb] order by r_id desc")
        ' A null reader sends the user back to the login page; Response.Redirect ends the
        ' response, so the loop below is not reached.
        If IsNothing(rs) Then
            gbl.dbclosesucai()
            rs?.Close()
            rs?.Dispose()
            Response.Redirect("../Login.aspx")
            Response.End()
        End If
        Do While rs.Read
            softCode = rs("r_sbm").ToString.Trim

            ' The agent's list is separated by a comma and a space. For example, "A1, B2" splits
            ' into A1 and B2, and a row with code B2 adds a_klssrj='B2' to the filter. The list is
            ' re-read for each row.
            Dim softList As String = gtp.GetKzSsrjDl

            Dim softCodes() As String = Split(softList, ", ")
            Dim i As Integer
            For i = 0 To UBound(softCodes)
                If softCodes(i) = softCode Then

                    If softWhere = "" Then
                        softWhere = "a_klssrj='" & softCode & "'"
                    Else
                        softWhere = softWhere & " or a_klssrj='" & softCode & "'"
                    End If

                End If
            Next

        Loop
        gbl.dbclosesucai()
        rs.Close()
        rs.Dispose()

        ' With no matching codes the filter becomes a_klssrj='', which keeps the SQL valid and
        ' limits results to rows with an empty software code.
        If softWhere = "" Then
            softWhere = "a_klssrj=''"
        End If


        Dim gbl21 As New torvelin.dbonet.DbHelper

        gbl21.connectionsucai()
        gbl21.dbopensucai()

        ' Offers types with a_zt=0, or a_zt=2 when a_klssdl equals this agent. The display text
        ' joins name and software, for example "Month-A1", while the value is the bare name.
        Dim ds As DataSet = gbl21.SqlQueryDataSet("select a_klmc,(a_klmc+'-'+a_klssrj) as f from [ajg] where (a_zt=0 or (a_zt=2 and a_klssdl='" & dl & "')) and (" & softWhere & ") order by a_id desc")

        DropDownListkz.DataTextField = "f"
        DropDownListkz.DataValueField = "a_klmc"
        DropDownListkz.DataSource = ds
        DropDownListkz.DataBind()

        gbl21.dbclosesucai()
        ds.Clear()
        ds.Dispose()
    End Sub

    ''' <summary>
    ''' Generates the requested number of cards for the selected type. It validates input, re-reads
    ''' the type, checks the agent's software access and balance, then deducts the cost and inserts
    ''' every card in one transaction. If any insert fails, both are rolled back.
    ''' </summary>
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

        ' The type is re-queried with the same status rule as the dropdown, so a posted name
        ' outside that rule reads no row and ends in the Else branch.
        Dim rs As SqlDataReader = gbl.SqlQueryReader("select * from [ajg] where a_klmc='" & gtp.SqlEncode(DropDownListkz.SelectedValue) & "' and (a_zt=0 or (a_zt=2 and a_klssdl='" & dl & "'))")

        If IsNothing(rs) Then
            gbl.dbclosesucai()
            rs?.Close()
            rs?.Dispose()
            gtp.JsTips(Page, "此卡种不可用.")
            Exit Sub
        End If

        If rs.Read Then
            Dim days As Integer = rs("a_klsj")
            Dim lengthType As Integer = rs("a_klws")


            Dim software As String = rs("a_klssrj")
            Dim price As Double = rs("a_kljg")

            Dim prefix As String = rs("a_klkt").ToString.Trim
            Dim points As Integer = rs("a_klds")

            Dim unbindCount As Integer = rs("a_kljbcs")
            Dim extraAttributes As String = rs("a_klfjsx").ToString.Trim
            ' All needed columns are copied into locals before the reader and connection are
            ' closed.
            gbl.dbclosesucai()
            rs.Close()
            rs.Dispose()

            ' Types longer than 9000 days are refused before any money is touched.
            If days > 9000 Then
                gtp.JsTips(Page, "卡种时间不能大于9000天.")
                Exit Sub
            End If

            Dim found As Integer = 0

            ' Uses the same list as BindDl; the GoTo jumps set found to 1 on the first match,
            ' otherwise found stays 0.
            Dim softCodes() As String = Split(gtp.GetKzSsrjDl, ", ")
            Dim i As Integer

            For i = 0 To UBound(softCodes)
                If softCodes(i) = software Then

                    GoTo softFound
                End If
            Next

            GoTo softChecked
softFound:
            found = 1
softChecked:

            If found = 0 Then
                gtp.JsTips(Page, "此卡种不可用.")
                Exit Sub
            End If

            ' A balance of zero or less, or a negative level, stops the request before pricing.
            If gtp.GetYue <= 0 Then
                gtp.JsTips(Page, "代理余额不足，请充值.")
                Exit Sub
            ElseIf gtp.GetDaili < 0 Then
                gtp.JsTips(Page, "代理等级错误，请联系管理员.")
                Exit Sub
            End If
            ' Cost is quantity times price times level divided by ten; for example, 5 cards at
            ' 10.0 with level 8 gives 5*10*8/10 = 40.
            Dim needmoney As Double = CInt(NumberBoxsl.Text) * price * gtp.GetDaili / 10
            If needmoney < 0 Then
                gtp.JsTips(Page, "系统计算价格错误，请联系管理员.")
                Exit Sub
            End If

            ' This pre-check only gives an early message; the binding guard is the
            ' g_yue>=needmoney condition in the update below.
            Dim aftermoney As Double = gtp.GetYue - needmoney

            If aftermoney < 0 Then
                gtp.JsTips(Page, "代理余额不足，请充值.")
                Exit Sub
            End If





            Dim gbl2 As New torvelin.dbonet.DbHelper


            Dim codeLength As Integer
            Dim cardMode As Integer

            ' The length type picks the total length and the alphabet, with the prefix counted in
            ' the total. Type 0 gives 32 alphanumeric characters, 1 gives 16 alphanumeric, 2 gives
            ' 32 letters and 3 gives 32 digits. For example, prefix "VIP" with type 1 leaves 13
            ' random characters.
            If lengthType = 0 Then
                codeLength = 32 - prefix.Length
                cardMode = 0
            ElseIf lengthType = 1 Then
                codeLength = 16 - prefix.Length
                cardMode = 0
            ElseIf lengthType = 3 Then
                codeLength = 32 - prefix.Length
                cardMode = 3
            ElseIf lengthType = 2 Then
                codeLength = 32 - prefix.Length
                cardMode = 1
            End If

            ' Any other length type leaves codeLength at 0, and a prefix at least as long as the
            ' total makes it zero or negative; both cases are refused here.
            If codeLength < 1 Then
                gtp.JsTips(Page, "此卡种位数错误.")
                Exit Sub
            End If


            gbl2.connectionsucai()
            gbl2.dbopensucai()
            ' The deduction and the card inserts share one transaction. The update matches only
            ' when this account still has enough balance, so zero affected rows means rollback and
            ' stop.
            gbl2.dbastarttransactionsucai()
            If gbl2.SqlExecute("update glb set g_yue=g_yue-" & needmoney & ",g_yxf=g_yxf+" & needmoney & " where g_zh='" & dl & "' and g_id=" & gtp.GetUid & " and g_yue>=" & needmoney) <= 0 Then
                gbl2.dbarollbacksucai()
                gbl2.dbclosesucai()
                gtp.JsTips(Page, "系统处理金额错误，请联系管理员.")
                Exit Sub

            End If

            Dim cardList As String = ""
            Dim failed As Boolean = False

            Dim cardNo As String


            Dim index As Integer
            ' NumberBoxsl.Text is converted implicitly to the loop bound; it was already checked
            ' with CounterSrnumber1.
            For index = 1 To NumberBoxsl.Text
' Each GoTo newCardNo regenerates the code for the same index without advancing the loop, with no
' retry limit.
newCardNo:
                If cardMode = 1 Then
                    cardNo = prefix & NumberStr(codeLength)
                ElseIf cardMode = 3 Then
                    cardNo = prefix & NumberStrnumber1(codeLength)
                Else
                    cardNo = prefix & NumberStrnumber(codeLength)
                End If

                ' Only the random part after the prefix is screened. A code whose lowercase form
                ' contains a listed word is redrawn, for example "or" inside "XORB".
                If SqlZht(Mid(cardNo, Len(prefix) + 1)) = 1 Then
                    GoTo newCardNo
                End If


                ' A code already used as a card in kb, or as an account in yhb, for the same
                ' software is redrawn, so codes stay unique per software.
                If gbl2.IsExist("select k_id from [kb] where k_km='" & cardNo & "' and k_ssrj='" & software & "'") = True Then
                    GoTo newCardNo
                ElseIf gbl2.IsExist("select y_id from [yhb] where y_zh='" & cardNo & "' and  y_ssrj='" & software & "'") = True Then
                    GoTo newCardNo
                End If


                ' Each card stores the type's days, points, unbind count and extra attributes, the
                ' agent as creator, and the escaped remark. Successfully inserted codes are joined
                ' with CRLF.
                If gbl2.SqlExecute("insert into kb (k_km,k_sj,k_zkr,k_ssrj,k_bz,k_fk,k_zksj,k_ds,k_jbcs,k_fjsx) values ('" & cardNo & "','" & days & "','" & dl & "','" & software & "','" & gtp.SqlEncode(TextBoxbz.Text) & "',1,GetDate()," & points & "," & unbindCount & ",'" & extraAttributes & "')") > 0 Then
                    If cardList = "" Then
                        cardList = cardNo
                    Else
                        cardList = cardList & vbCrLf & cardNo
                    End If
                Else
                    GoTo insertFailed

                End If

            Next

            GoTo cardsDone
insertFailed:
            failed = True
cardsDone:


            ' On failure the rollback also undoes the balance deduction. On success the list is
            ' shown in TextBoxczk and a log entry records the quantity and type.
            If failed = True Then
                gbl2.dbarollbacksucai()
                gbl2.dbclosesucai()
                gtp.JsTips(Page, "生成充值卡失败,请联系管理员.")
            Else
                gbl2.dbacommittransactionsucai()
                gbl2.dbclosesucai()
                TextBoxczk.Text = cardList
                gtp.JsTips(Page, "生成充值卡成功.")
                gtp.AddRiZhi(dl, software, "生成充值卡[数量:" & NumberBoxsl.Text & "类型:" & DropDownListkz.SelectedValue & "]")
            End If


        Else
            gbl.dbclosesucai()
            rs.Close()
            rs.Dispose()
            gtp.JsTips(Page, "此卡种不可用.")
            Exit Sub
        End If


    End Sub

    ''' <summary>
    ''' Returns a value from 0 to count-1 by reading four random bytes as an unsigned 32-bit number,
    ''' taken modulo count; for example, a count of 35 maps any draw into 0..34.
    ''' </summary>
    Private Function SecureIndex(ByVal count As Integer) As Integer
        Dim buf(3) As Byte
        rngKm.GetBytes(buf)
        Return CInt(BitConverter.ToUInt32(buf, 0) Mod CUInt(count))
    End Function

    ''' <summary>
    ''' Builds count characters from a list of 35 letters and digits; the index range 34-0+1 = 35
    ''' matches the list length, so every entry can be picked.
    ''' </summary>
    Private Function NumberStrnumber(ByVal count As Integer)
        Dim result As String = ""

        Dim chars As String = "A,B,C,D,E,F,G,H,I,J,K,L,M,N,O,P,Q,R,T,U,V,W,X,Y,Z,1,2,3,4,5,6,7,8,9,0"

        Dim i As Integer
        For i = 1 To count
            result = result & Split(chars, ",")(SecureIndex(34 - 0 + 1))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Letter-only variant: the list holds 25 letters, and SecureIndex(25) picks from all of them.
    ''' </summary>
    Private Function NumberStr(ByVal count As Integer)
        Dim result As String = ""

        Dim chars As String = "A,B,C,D,E,F,G,H,I,J,K,L,M,N,O,P,Q,R,T,U,V,W,X,Y,Z"

        Dim i As Integer
        For i = 1 To count
            result = result & Split(chars, ",")(SecureIndex(24 - 0 + 1))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Digit-only variant: ten digits, with SecureIndex(10) giving 0..9.
    ''' </summary>
    Private Function NumberStrnumber1(ByVal count As Integer)
        Dim result As String = ""

        Dim chars As String = "1,2,3,4,5,6,7,8,9,0"

        Dim i As Integer
        For i = 1 To count
            result = result & Split(chars, ",")(SecureIndex(9 - 0 + 1))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns 1 if the lowercased text contains any listed keyword or symbol as a substring, else
    ''' 0. Matching is plain containment, so short words like "or" and "and" hit inside longer
    ''' strings.
    ''' </summary>
    Private Function SqlZht(ByVal str As String) As Integer
        Dim found As Integer = 0
        Dim text As String = LCase(str)
        Dim keywordList As String
        keywordList = "exec|select|drop|alter|exists|union|and|or|xor|order|mid|asc|execute|xp_cmdshell|insert|update|delete|join|declare|char|sp_oacreate|wscript.shell|xp_regwrite|'|;|--"

        Dim keywords As String()
        keywords = Split(keywordList, "|")
        Dim i As Integer
        For i = 0 To UBound(keywords)
            If InStr(text, keywords(i)) <> 0 Then
                GoTo keywordFound
            End If
        Next

        GoTo checked
keywordFound:
        found = 1
checked:

        Return found
    End Function

    ''' <summary>
    ''' Sends the generated card list as a downloadable GB2312 text file, named from the current
    ''' time in yyyyMMddHHmmss form. Response.End stops the page, so no page markup follows the
    ''' text.
    ''' </summary>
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
