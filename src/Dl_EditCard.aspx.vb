Imports System.Data.SqlClient
''' <summary>
''' Loads one [kb] row chosen by the id query value and limited to k_zkr equal to the value
''' CheckLogin returns, then shows its k_km and k_bz for editing. One button rewrites k_bz. The
''' other button swaps k_km for a newly generated value. The Load handler sets Sjdl on every
''' request, before either button runs, and each read or update of the edited row filters on it.
''' Before the new k_km is written, the replacement path reads the row's k_ssrj so the value can be
''' checked for uniqueness against both [kb] and [yhb].
''' </summary>
Public Class Dl_EditCard
    Inherits System.Web.UI.Page
    Dim GetValue As New dbonet.DbHelper
    Dim Sjdl As String
    Protected Sub Dl_EditCard_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' This runs on postbacks too, so Sjdl is already filled when the button handlers build
        ' their WHERE clauses.
        Sjdl = GetValue.CheckLogin(Me.Page)
        If Not IsPostBack Then
            Dim kid As String = RequestId()
            Dim Connection As New dbonet.DbHelper
            Connection.dbstart()
            Connection.dbopen()
            ' kid comes from RequestId, so it is either a parsed integer or "0", which is why it
            ' is concatenated without quotes.
            Dim Reader As SqlDataReader = Connection.runsql("select k_km,k_bz from [kb] where k_id=" & kid & " and k_zkr='" & Sjdl & "'")
            If IsNothing(Reader) Then
                Connection.dbclose()
                GetValue.JS_Alert(Me.Page, "读取数据错误.")
                Return
            End If
            ' If no row matches, because the id is wrong or the row has a different k_zkr, the
            ' boxes stay empty and no alert is shown.
            If Reader.Read Then
                TextBoxkm.Text = Reader("k_km").ToString.Trim
                TextBoxbz.Text = Reader("k_bz").ToString.Trim
            End If
            Connection.dbclose()
            Reader.Close()
            Reader.Dispose()
        End If
    End Sub

    Protected Sub Buttonxgbz_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Buttonxgbz.Click
        Dim Connection As New dbonet.DbHelper
        Connection.dbstart()
        Connection.dbopen()
        ' Success is judged by the affected-row count, so a row that fails either the id or the
        ' k_zkr filter gives 0 and the failure alert.
        If Connection.ExecuteSql("update kb set k_bz='" & GetValue.Sqlinput(TextBoxbz.Text) & "' where k_id=" & RequestId() & " and k_zkr='" & Sjdl & "'") > 0 Then
            GetValue.AddLog(Sjdl, "", "充值卡列表,修改备注")
            GetValue.JS_Alert(Me.Page, "修改备注成功.")
        Else
            GetValue.JS_Alert(Me.Page, "修改备注失败.")
        End If
        Connection.dbclose()
    End Sub

    Protected Sub Buttonghkm_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Buttonghkm.Click
        Dim Connection As New dbonet.DbHelper
        Dim ssrj As String = ""
        Dim km As String
        Connection.dbstart()
        Connection.dbopen()
        ' The text now in TextBoxkm must still equal the stored k_km. The same query supplies
        ' k_ssrj, which scopes the uniqueness checks below.
        Dim Reader As SqlDataReader = Connection.runsql("select k_ssrj from [kb] where  k_km='" & GetValue.Sqlinput(TextBoxkm.Text) & "' and k_id=" & RequestId() & " and k_zkr='" & Sjdl & "'")
        If IsNothing(Reader) Then
            Connection.dbclose()
            GetValue.JS_Alert(Me.Page, "原始卡密不存在.")
            Return
        End If
        If Reader.Read Then
            ssrj = Reader("k_ssrj").ToString.Trim
            Connection.dbclose()
            Reader.Close()
            Reader.Dispose()
        Else
            Connection.dbclose()
            Reader.Close()
            Reader.Dispose()
            GetValue.JS_Alert(Me.Page, "原始卡密不存在.")
            Return
        End If
NewKM:
        ' The candidate is "hk" plus 32 random characters, 34 characters in all. It is regenerated
        ' until CheckSqlstr finds none of its words in it and no k_km or y_zh with the same k_ssrj
        ' already holds it.
        km = "hk" & RandomString(32)
        ' CheckSqlstr lowercases its input, so a candidate containing "OR", "AND" or "ASC" is
        ' rejected and redrawn.
        If CheckSqlstr(km) <> 0 Then
            GoTo NewKM
        End If
        If Connection.checkdata("select k_id from [kb] where k_km='" & km & "' and k_ssrj='" & ssrj & "'") OrElse Connection.checkdata("select y_id from [yhb] where y_zh='" & km & "' and  y_ssrj='" & ssrj & "'") Then
            GoTo NewKM
        End If

        ' The connection was closed once k_ssrj had been read, so it is opened again before the
        ' update.
        Connection.dbopen()
        ' The value is stored uppercased, so the "hk" prefix is saved and shown as "HK".
        If Connection.ExecuteSql("update kb set k_km='" & UCase(km) & "' where k_id=" & RequestId() & " and k_zkr='" & Sjdl & "'") > 0 Then
            GetValue.AddLog(Sjdl, "", "充值卡列表,更换卡密")
            TextBoxkm.Text = UCase(km)
            GetValue.JS_Alert(Me.Page, "更换卡密成功.")
        Else
            GetValue.JS_Alert(Me.Page, "更换卡密失败.")
        End If
        Connection.dbclose()

    End Sub


    ''' <summary>
    ''' A missing or non-numeric id gives "0". A parsed id is formatted back from a Long, so only
    ''' digits and an optional sign are returned.
    ''' </summary>
    Private Function RequestId() As String
        Dim id As Long
        If Long.TryParse(Request("id"), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, id) Then
            Return id.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return "0"
    End Function

    ''' <summary>
    ''' Returns Str_Length characters, each picked from the 35 entries of Numstr, which lacks the
    ''' letter S. There is no declared return type, so the result is typed Object.
    ''' </summary>
    Private Function RandomString(ByVal Str_Length As Integer)
        Dim num, numid, Numstr As String
        Numstr = "A,B,C,D,E,F,G,H,I,J,K,L,M,N,O,P,Q,R,T,U,V,W,X,Y,Z,1,2,3,4,5,6,7,8,9,0"
        num = ""
        Using Rng As New System.Security.Cryptography.RNGCryptoServiceProvider
            Dim RndByte(0) As Byte
            Dim i As Integer
            For i = 1 To Str_Length
                ' Bytes 245 to 255 are redrawn because 245 = 7 × 35. That gives each entry exactly
                ' seven byte values. Example: byte 200 gives 200 Mod 35 = 25, which is "1".
                Do
                    Rng.GetBytes(RndByte)
                Loop While RndByte(0) >= 245
                numid = Split(Numstr, ",")(RndByte(0) Mod 35)
                num = num & numid
            Next
        End Using
        Return num
    End Function

    ''' <summary>
    ''' Returns 1 as soon as any listed word appears anywhere in the lowercased input. Otherwise it
    ''' ends with the Integer default of 0. Matching is by plain substring, so words inside longer
    ''' runs count.
    ''' </summary>
    Private Function CheckSqlstr(ByVal strSearch As String) As Integer
        strSearch = LCase(strSearch)
        Dim strArray As String
        strArray = "exec|select|drop|alter|exists|union|and|or|xor|order|mid|asc|execute|xp_cmdshell|insert|update|delete|join|declare|char|sp_oacreate|wscript.shell|xp_regwrite|'|;|--"
        Dim strwordArray() As String
        strwordArray = Split(strArray, "|")
        Dim i As Integer
        For i = 0 To UBound(strwordArray)
            If InStr(strSearch, strwordArray(i)) Then
                CheckSqlstr = 1
                Exit Function
            End If
        Next
    End Function
End Class
