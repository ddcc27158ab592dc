Imports System.Data.SqlClient

Partial Public Class AddCard
    Inherits System.Web.UI.Page
    Private helper As New dbonet.CommonClass
    Private manager As String
    ''' <summary>
    ''' One generator is shared by every request to this page, and RandomIndex draws all of its card
    ''' characters from it.
    ''' </summary>
    Private Shared ReadOnly cardRng As New System.Security.Cryptography.RNGCryptoServiceProvider()

    Protected Sub AddCard_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The manager name read from the cookies is kept for AdminsLog when cards are generated.
        manager = helper.CheckManagerCookies(Me.Page)
        If Not IsPostBack Then
            ' Binding happens only on the first load, so the user's choice in the list survives
            ' postbacks.
            BindCardTypes()
        End If
    End Sub

    Private Sub BindCardTypes()
        Dim db As New dbonet.CommonClass
        db.SetConfigConn()
        db.InitConn()
        Dim sql As String = ""
        ' Users whose level is not 1 see only rows that pass the SSRjWhere filter on a_klssrj,
        ' while level 1 sees every row with a_zt below 3. Each item shows a_klmc joined to
        ' a_klssrj with a dash, and its value is a_klmc alone.
        If helper.GetLevel() <> 1 Then
            sql = "select a_klmc,(a_klmc+'-'+a_klssrj) as f from [ajg] where a_zt<3 and " + helper.SSRjWhere("a_klssrj", "") + " order by a_id desc"
        Else
            sql = "select a_klmc,(a_klmc+'-'+a_klssrj) as f from [ajg] where a_zt<3 order by a_id desc"
        End If

        Dim ds As DataSet = db.GetDataSet(sql)
        DropDownListkz.DataTextField = "f"
        DropDownListkz.DataValueField = "a_klmc"
        DropDownListkz.DataSource = ds
        DropDownListkz.DataBind()
        db.CloseConn()
        ds.Clear()
        ds.Dispose()
    End Sub


    ''' <summary>
    ''' Checks the requested count, then reads the selected card type. It works out the code length
    ''' and alphabet, and inserts the whole batch inside one transaction. The batch is either
    ''' committed together or rolled back together. On success the codes fill TextBoxczk, which
    ''' Button1_Click can export.
    ''' </summary>
    Protected Sub ButtonServe_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonServe.Click
        Dim count As Integer = 0

        If NumberBoxsl.Text = "" Then
            helper.showmsg(Me.Page, "请填写生成数量.")
            Return
        End If
        If Not helper.IsNumber(NumberBoxsl.Text) Then
            helper.showmsg(Me.Page, "生成数量输入错误,只能输入数字.")
            Return
        End If
        Dim cardMode, codeLength As Integer
        Dim sql As String = ""
        ' The filter matches BindCardTypes, so a posted value that falls outside the user's own
        ' list finds no row and ends as unavailable.
        If helper.GetLevel() <> 1 Then
            sql = "select * from [ajg] where a_klmc='" + helper.CheckStr(DropDownListkz.SelectedValue) + "' and a_zt<3 and " + helper.SSRjWhere("a_klssrj", "")
        Else
            sql = "select * from [ajg] where a_klmc='" + helper.CheckStr(DropDownListkz.SelectedValue) + "' and a_zt<3"
        End If

        count = CInt(NumberBoxsl.Text)

        Dim readDb As New dbonet.CommonClass
        readDb.SetConfigConn()
        readDb.InitConn()
        Dim reader As SqlDataReader = readDb.GetReader(sql)
        ' A reader of Nothing is reported the same way as a card type with no matching row.
        If IsNothing(reader) Then
            readDb.CloseConn()
            helper.showmsg(Me.Page, "此卡种不可用.")
            Return
        End If
        If reader.Read Then
            Dim days As Integer = CInt(reader("a_klsj"))
            Dim lengthType As Integer = CInt(reader("a_klws"))
            Dim software As String = CStr(reader("a_klssrj"))
            Dim prefix As String = reader("a_klkt").ToString.Trim
            Dim points As Integer = CInt(reader("a_klds"))
            Dim unbindCount As Integer = CInt(reader("a_kljbcs"))
            Dim extraAttributes As String = reader("a_klfjsx").ToString
            ' All fields are copied into locals first, because the connection is closed before any
            ' writing starts.
            readDb.CloseConn()
            reader.Close()
            reader.Dispose()
            If days > 9000 Then
                helper.showmsg(Me.Page, "卡种时间不能大于9000天.")
                Return
            End If
            Dim writeDb As New dbonet.CommonClass
            ' a_klws picks the total length and alphabet. 0 gives 32 mixed characters, 1 gives 16
            ' mixed, 2 gives 32 letters and 3 gives 32 digits. For example, prefix "AB" with type
            ' 1 leaves 14 random characters for a 16-character card. Any other value leaves
            ' codeLength at 0, and the next check rejects it.
            If (lengthType = 0) Then
                codeLength = 32 - (prefix.Length)
                cardMode = 0
            ElseIf (lengthType = 1) Then
                codeLength = 16 - (prefix.Length)
                cardMode = 0
            ElseIf (lengthType = 3) Then
                codeLength = 32 - (prefix.Length)
                cardMode = 3
            ElseIf (lengthType = 2) Then
                codeLength = 32 - (prefix.Length)
                cardMode = 1
            End If
            ' This also rejects a prefix that is as long as, or longer than, the total length.
            If codeLength < 1 Then
                helper.showmsg(Me.Page, "此卡种位数错误.")
                Return
            End If
            writeDb.SetConfigConn()
            writeDb.InitConn()
            ' The transaction opens before the first insert, so a later failure can undo the cards
            ' written earlier in the same click.
            writeDb.DBBeginTrans()
            Dim cardList As String = ""
            Dim maker As String = helper.CheckStr(TextBoxzkr.Text)
            Dim remark As String = helper.CheckStr(TextBoxbz.Text)

            Dim failed As Boolean = False
            For index As Integer = 1 To count
                Dim cardNo As String
                Dim exists As Boolean
                ' The code is regenerated until its random part passes ContainsSqlKeyword and it
                ' does not already exist. Existing means a k_km in kb or a y_zh in yhb for the
                ' same software.
                Do
                    If cardMode = 1 Then
                        cardNo = prefix & RandomLetters(codeLength)
                    ElseIf cardMode = 3 Then
                        cardNo = prefix & RandomDigits(codeLength)
                    Else
                        cardNo = prefix & RandomAlphaNumeric(codeLength)
                    End If
                    ' Mid is 1-based, so this skips the prefix. Only the random part is screened.
                    If ContainsSqlKeyword(Mid(cardNo, prefix.Length + 1)) = 0 Then
                        exists = writeDb.CheckDB("select k_id from [kb] with (rowlock) where k_km='" & cardNo & "' and k_ssrj='" & software & "'")
                        If Not exists Then exists = writeDb.CheckDB("select y_id from [yhb] with (rowlock) where y_zh='" & cardNo & "' and  y_ssrj='" & software & "'")
                        If Not exists Then Exit Do
                    End If
                Loop

                ' An Execute result above 0 counts as success. The first failure stops the loop,
                ' so no further cards are attempted.
                If writeDb.Execute("insert into kb (k_km,k_sj,k_zkr,k_ssrj,k_bz,k_fk,k_zksj,k_ds,k_jbcs,k_fjsx) values ('" & cardNo & "','" & CStr(days) & "','" & maker & "','" & software & "','" & remark & "',1,GetDate()," & CStr(points) & "," & CStr(unbindCount) & ",'" & extraAttributes & "')") > 0 Then
                    ' Codes are joined with CRLF, one card per line, for the text box and the
                    ' export.
                    If cardList = "" Then
                        cardList = cardNo
                    Else
                        cardList = cardList & vbCrLf & cardNo
                    End If
                Else
                    failed = True
                    Exit For
                End If
            Next

            ' Rolling back removes every card inserted by this click, so a failed batch leaves no
            ' partial set behind.
            If failed Then
                writeDb.DBRollbackTrans()
                writeDb.CloseConn()
                helper.showmsg(Me.Page, "生成充值卡失败,请联系管理员.")
                Return
            Else
                writeDb.DBCommitTrans()
                writeDb.CloseConn()
                TextBoxczk.Text = cardList
                helper.showmsg(Me.Page, "生成充值卡成功")
                helper.AdminsLog(Me.manager, software, "生成充值卡[数量:" + count.ToString + "类型:" + helper.CheckStr(DropDownListkz.SelectedValue) + "]")
                Return
            End If
        End If
        ' This is reached when the query returned a reader but no row.
        readDb.CloseConn()
        reader.Close()
        reader.Dispose()
        helper.showmsg(Me.Page, "此卡种不可用.")
    End Sub


    ''' <summary>
    ''' Returns a uniform index from 0 to count-1 by rejection sampling. limit is the largest
    ''' multiple of count that fits, and draws at or above it are thrown away so every remainder is
    ''' equally likely. For count 10, UInteger.MaxValue mod 10 is 5, so limit is 4294967290. The six
    ''' values from 4294967290 upward are redrawn.
    ''' </summary>
    Private Function RandomIndex(ByVal count As Integer) As Integer
        Dim bytes(3) As Byte
        Dim value As UInteger
        Dim limit As UInteger = UInteger.MaxValue - (UInteger.MaxValue Mod CUInt(count))
        Do
            cardRng.GetBytes(bytes)
            value = BitConverter.ToUInt32(bytes, 0)
        Loop While value >= limit
        Return CInt(value Mod CUInt(count))
    End Function


    Private Function RandomAlphaNumeric(ByVal length As Integer) As Object
        Dim result As String = ""
        ' The list has 35 entries, 25 letters and 10 digits, which matches the RandomIndex(35)
        ' range. The letters list below likewise has 25 entries for RandomIndex(25).
        Dim chars As String = "A,B,C,D,E,F,G,H,I,J,K,L,M,N,O,P,Q,R,T,U,V,W,X,Y,Z,1,2,3,4,5,6,7,8,9,0"

        For i As Integer = 1 To length
            result = result & Split(chars, ",")(RandomIndex(35))
        Next

        Return result
    End Function


    Private Function RandomLetters(ByVal length As Integer) As Object
        Dim result As String = ""
        Dim letters As String = "A,B,C,D,E,F,G,H,I,J,K,L,M,N,O,P,Q,R,T,U,V,W,X,Y,Z"

        For i As Integer = 1 To length
            result = result & Split(letters, ",")(RandomIndex(25))
        Next

        Return result
    End Function


    Private Function RandomDigits(ByVal length As Integer) As Object
        Dim result As String = ""
        Dim digits As String = "1,2,3,4,5,6,7,8,9,0"

        For i As Integer = 1 To length
            result = result & Split(digits, ",")(RandomIndex(10))
        Next

        Return result
    End Function


    ''' <summary>
    ''' Returns 1 if any listed token appears anywhere in the lower-cased text, and 0 otherwise. The
    ''' match is by substring, so a random part such as "KORX" contains "or" and is regenerated. An
    ''' all-digit code never matches, because every token contains a letter or punctuation.
    ''' </summary>
    Private Function ContainsSqlKeyword(ByVal value As String) As Integer
        Dim found As Integer = 0
        Dim text As String = LCase(value)

        Dim keywordList As String = "exec|select|drop|alter|exists|union|and|or|xor|order|mid|asc|execute|xp_cmdshell|insert|update|delete|join|declare|char|sp_oacreate|wscript.shell|xp_regwrite|'|;|--"
        Dim keywords() As String = Split(keywordList, "|")

        For i As Integer = 0 To UBound(keywords)
            If InStr(text, keywords(i)) <> 0 Then
                found = 1
                Exit For
            End If
        Next i
        Return found
    End Function

    ''' <summary>
    ''' Sends whatever TextBoxczk currently holds as a GB2312 text download named with the current
    ''' timestamp. Response.End stops the normal page rendering, so only the card list reaches the
    ''' client.
    ''' </summary>
    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Response.Clear()
        Response.Buffer = True
        Response.Charset = "GB2312"
        Response.AppendHeader("Content-Disposition", "attachment;filename=" + String.Format("{0:yyyyMMddHHmmss}", DateTime.Now) + ".txt")
        Response.ContentEncoding = System.Text.Encoding.GetEncoding("GB2312")
        Response.ContentType = "text/plain"

        EnableViewState = False
        Response.Write(Me.TextBoxczk.Text.ToString)
        Response.End()
    End Sub
End Class
