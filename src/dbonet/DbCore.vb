Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Security.Cryptography

Namespace dbonet
    ''' <summary>
    ''' The one place of the helper layer's operations: connection, commands, transaction, escaping, MD5,
    ''' cookie, alert, logs, paging SQL, settings and the logged-in account's role checks.
    ''' DbHelper, CommonClass, GFunction, DbAccess, ClDbo, DBClass, iface and GClass inherit it and add the
    ''' names their pages call, each a one-line member.
    ''' </summary>
    Public Class DbCore
        ''' <summary>
        ''' Created once and shared by every command of this instance; CoreClose closes it but keeps
        ''' the object, so the next command reopens it.
        ''' </summary>
        Protected CoreConn As SqlConnection
        ''' <summary>
        ''' Set only between CoreBegin and a commit or rollback; CoreCommand hands it to every new
        ''' command, so each statement in between joins the transaction.
        ''' </summary>
        Protected CoreTran As SqlTransaction
        ''' <summary>
        ''' Every new command, begin, commit, rollback or close first closes the reader stored here,
        ''' so at most one reader of this instance stays open.
        ''' </summary>
        Protected CoreLastReader As SqlDataReader
        Protected CoreSetList As New List(Of String)
        ''' <summary>
        ''' CoreUser, CoreUserType and CoreRow are filled together by a successful CoreLogin and
        ''' reused for the rest of this instance's life; CoreUserType is -1 until then.
        ''' </summary>
        Public CoreUser As String = ""
        Public CoreUserType As Integer = -1
        Public CoreRow As DataRow

        '---------------- settings
        Public Function CoreSetting(ByVal key As String) As String
            Dim v As String = ConfigurationManager.AppSettings(key)
            If v Is Nothing Then Return ""
            Return v
        End Function

        Public Shared Function CoreConnString() As String
            Return ConfigurationManager.ConnectionStrings("torvelin").ConnectionString
        End Function

        '---------------- connection
        Public Sub CoreCreate()
            If CoreConn Is Nothing Then CoreConn = New SqlConnection(CoreConnString())
        End Sub

        Public Sub CoreOpen()
            CoreCreate()
            If CoreConn.State <> ConnectionState.Open Then CoreConn.Open()
        End Sub

        Public Sub CoreCloseReader()
            If CoreLastReader IsNot Nothing AndAlso Not CoreLastReader.IsClosed Then CoreLastReader.Close()
            CoreLastReader = Nothing
        End Sub

        Public Sub CoreClose()
            CoreCloseReader()
            ' A transaction not yet committed is rolled back here, so closing without CoreCommit
            ' discards its changes.
            If CoreTran IsNot Nothing Then CoreRollback()
            If CoreConn IsNot Nothing AndAlso CoreConn.State <> ConnectionState.Closed Then CoreConn.Close()
        End Sub

        '---------------- transaction
        Public Sub CoreBegin()
            CoreOpen()
            CoreCloseReader()
            If CoreTran Is Nothing Then CoreTran = CoreConn.BeginTransaction()
        End Sub

        Public Sub CoreCommit()
            CoreCloseReader()
            If CoreTran IsNot Nothing Then
                CoreTran.Commit()
                ' Cleared only after a successful Commit; if Commit throws, the field stays set
                ' and the next CoreClose tries a rollback.
                CoreTran = Nothing
            End If
        End Sub

        Public Sub CoreRollback()
            CoreCloseReader()
            If CoreTran IsNot Nothing Then
                Try
                    ' An InvalidOperationException, as when the transaction has already completed,
                    ' is ignored and the field is still cleared; other exceptions pass out with
                    ' the field left set.
                    CoreTran.Rollback()
                Catch ex As InvalidOperationException
                End Try
                CoreTran = Nothing
            End If
        End Sub

        '---------------- commands (each opens the connection when it is closed)
        Public Function CoreCommand(ByVal sql As String) As SqlCommand
            CoreOpen()
            ' A reader handed out earlier cannot be read after any later command from this
            ' instance, since it is closed here.
            CoreCloseReader()
            Return New SqlCommand(sql, CoreConn, CoreTran)
        End Function

        Public Function CoreReader(ByVal sql As String) As SqlDataReader
            Dim cmd As SqlCommand = CoreCommand(sql)
            CoreLastReader = cmd.ExecuteReader()
            Return CoreLastReader
        End Function

        Public Function CoreDataSet(ByVal sql As String) As DataSet
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter(CoreCommand(sql))
            da.Fill(ds)
            Return ds
        End Function

        Public Function CoreNonQuery(ByVal sql As String) As Integer
            Return CoreCommand(sql).ExecuteNonQuery()
        End Function

        ''' <summary>True when the SELECT gives a row; leaves the connection as closed as it found it.</summary>
        Public Function CoreExists(ByVal sql As String) As Boolean
            ' Checked before CoreCommand opens the connection; when this call did the opening,
            ' CoreClose puts it back to closed.
            Dim wasClosed As Boolean = CoreConn Is Nothing OrElse CoreConn.State <> ConnectionState.Open
            Dim found As Boolean
            Using dr As SqlDataReader = CoreCommand(sql).ExecuteReader()
                found = dr.Read()
            End Using
            If wasClosed Then CoreClose()
            Return found
        End Function

        ''' <summary>One short-lived command with parameters (name, value, name, value ...).</summary>
        Public Shared Function CoreParamTable(ByVal sql As String, ByVal ParamArray nameValues() As Object) As DataTable
            ' Runs on its own connection, apart from CoreConn and CoreTran, so it works from
            ' Shared code and never joins a pending transaction; Fill opens and closes it.
            Using cn As New SqlConnection(CoreConnString())
                Dim cmd As New SqlCommand(sql, cn)
                ' Names sit at even positions, each value right after its name; a trailing name
                ' without a value is ignored, e.g. ("@a", 1, "@b") adds @a only.
                For i As Integer = 0 To nameValues.Length - 2 Step 2
                    cmd.Parameters.AddWithValue(CStr(nameValues(i)), If(nameValues(i + 1), DBNull.Value))
                Next
                Dim dt As New DataTable
                Dim da As New SqlDataAdapter(cmd)
                da.Fill(dt)
                Return dt
            End Using
        End Function

        '---------------- SET list of an UPDATE
        Public Sub CoreSetClear()
            CoreSetList.Clear()
        End Sub

        Public Sub CoreSetAdd(ByVal column As String, ByVal value As String)
            ' The value goes between single quotes exactly as given, with no escaping here: column
            ' a with value x adds a='x'.
            CoreSetList.Add(column & "='" & value & "'")
        End Sub

        Public Function CoreSetText() As String
            Return String.Join(",", CoreSetList.ToArray())
        End Function

        '---------------- text
        Public Function CoreQuote(ByVal s As Object) As String
            If s Is Nothing OrElse IsDBNull(s) Then Return ""
            ' Trims, then doubles each apostrophe for use inside a '...' SQL literal: " it's "
            ' gives it''s.
            Return CStr(s).Trim().Replace("'", "''")
        End Function

        Public Function CoreIsNumber(ByVal s As Object) As Boolean
            If s Is Nothing OrElse IsDBNull(s) Then Return False
            Return Trim(CStr(s)) <> "" AndAlso IsNumeric(s)
        End Function

        Public Function CoreIsInteger(ByVal s As Object) As Boolean
            Dim n As Long
            If s Is Nothing OrElse IsDBNull(s) Then Return False
            ' Only whole numbers in Long range pass: " -12 " is true, while 2.5 and 20-digit
            ' numbers are false.
            Return Long.TryParse(Trim(CStr(s)), n)
        End Function

        ''' <summary>The one MD5 format: 32 lower-case hex digits of the UTF-8 bytes.</summary>
        Public Shared Function CoreMD5(ByVal s As String) As String
            Dim sb As New StringBuilder
            Using md As MD5 = MD5.Create()
                For Each b As Byte In md.ComputeHash(Encoding.UTF8.GetBytes(If(s, "")))
                    sb.Append(b.ToString("x2"))
                Next
            End Using
            Return sb.ToString()
        End Function

        Public Function CorePageCount(ByVal records As Double, ByVal pageSize As Double) As Integer
            ' A zero or negative page size gives 1 rather than dividing by it.
            If pageSize <= 0 Then Return 1
            ' Rounds up: 45 records at 10 per page give 4.5, so 5 pages; 0 records give 0.
            Return CInt(Math.Ceiling(records / pageSize))
        End Function

        ''' <summary>SQL of one page: where has no "where"; pageNo counts from 1; orderBy defaults to key desc.</summary>
        Public Function CorePageSql(ByVal table As String, ByVal where As String, ByVal key As String, ByVal pageSize As Integer, ByVal pageNo As Integer, Optional ByVal orderBy As String = "") As String
            If pageNo < 1 Then pageNo = 1
            If pageSize < 1 Then pageSize = 1
            ' When orderBy doesn't mention the key, key desc is appended as a tie-breaker: key id
            ' with orderBy "name" gives name,id desc. The test is a case-insensitive substring
            ' search, so an orderBy naming uid counts as mentioning id.
            If orderBy = "" Then orderBy = key & " desc" Else If InStr(orderBy, key, CompareMethod.Text) = 0 Then orderBy &= "," & key & " desc"
            ' Example: table t, where a=1, key id, pageSize 20, pageNo 3 gives select * from t
            ' where a=1 order by id desc offset 40 rows fetch next 20 rows only.
            Dim sql As String = "select * from " & table
            If Trim(where) <> "" Then sql &= " where " & where
            Return sql & " order by " & orderBy & " offset " & ((pageNo - 1) * pageSize) & " rows fetch next " & pageSize & " rows only"
        End Function

        '---------------- page helpers
        Public Function CoreCookie(ByVal page As Page, ByVal name As String, ByVal key As String) As String
            Dim c As HttpCookie = page.Request.Cookies(name)
            If c Is Nothing Then Return ""
            ' An empty key reads the whole cookie value, any other key one sub-value; a missing
            ' cookie or sub-key gives "".
            Dim v As String = If(key = "", c.Value, c.Values(key))
            If v Is Nothing Then Return ""
            Return HttpUtility.UrlDecode(v)
        End Function

        Public Shared Function CoreJs(ByVal s As String) As String
            Return HttpUtility.JavaScriptStringEncode(If(s, ""))
        End Function

        ''' <summary>
        ''' Shared across instances and requests, it gives each script its own key;
        ''' RegisterStartupScript drops a second script with the same type and key, so a fixed key
        ''' would show only a page's first alert.
        ''' </summary>
        Private Shared CoreScriptNo As Integer
        Public Sub CoreScript(ByVal page As Page, ByVal script As String)
            CoreScriptNo += 1
            page.ClientScript.RegisterStartupScript(GetType(DbCore), "dbonet" & CoreScriptNo, "<script type=""text/javascript"">" & script & "</script>")
        End Sub

        ''' <summary>Shows a JavaScript alert; the page goes on.</summary>
        Public Sub CoreAlert(ByVal page As Page, ByVal message As String)
            ' The message is encoded so quotes or line breaks in it cannot end the alert string
            ' early.
            CoreScript(page, "alert('" & CoreJs(message) & "');")
        End Sub

        ''' <summary>Reloads the page (its path without the query, so no "?action=add").</summary>
        Public Sub CoreReload(ByVal page As Page)
            CoreScript(page, "location.href='" & CoreJs(page.Request.Path) & "';")
        End Sub

        Public Function CoreClientIP() As String
            Dim ctx As HttpContext = HttpContext.Current
            If ctx Is Nothing Then Return ""
            Return ctx.Request.UserHostAddress
        End Function

        '---------------- logs
        Public Sub CoreAdminLog(ByVal user As String, ByVal softCode As String, ByVal text As String)
            '不属于某个软件的操作记为全局操作 (管理日志的"全局操作"筛选)
            CoreParamTable("insert into [adlog](d_time,d_ssrj,d_ip,d_user,d_mark) values (GetDate(),@s,@i,@u,@m)", "@s", If(softCode = "", "全局", softCode), "@i", CoreClientIP(), "@u", user, "@m", text)
        End Sub

        Public Sub CoreClientLog(ByVal user As String, ByVal softCode As String, ByVal text As String)
            ' Same parameterized insert as the admin log but into jdlog, and an empty softCode is
            ' stored as it is.
            CoreParamTable("insert into [jdlog](l_time,l_ssrj,l_ip,l_user,l_mark) values (GetDate(),@s,@i,@u,@m)", "@s", softCode, "@i", CoreClientIP(), "@u", user, "@m", text)
        End Sub

        '---------------- the logged-in account
        ''' <summary>Checks the Admin cookie of a console (leix "1" admin/author, "2" agent) against glb; else sends the browser to the login.</summary>
        Public Function CoreLogin(ByVal page As Page, ByVal leix As String) As String
            ' An account already found by this instance is returned at once, whatever leix is
            ' asked this time.
            If CoreUser <> "" Then Return CoreUser
            ' leix "2" reads the dl_-prefixed name and password keys; any other leix reads the
            ' unprefixed ones, all in the Admin cookie.
            Dim prefix As String = If(leix = "2", "dl_", "")
            Dim name As String = CoreCookie(page, "Admin", prefix & "AdminName")
            Dim pwd As String = CoreCookie(page, "Admin", prefix & "AdminPassword")
            Dim dt As DataTable = Nothing
            ' The lookup runs only when the cookie's leix equals the one asked for and the name is
            ' non-empty without an apostrophe; otherwise dt stays Nothing and the redirect
            ' follows.
            If CoreCookie(page, "Admin", "leix") = leix AndAlso name <> "" AndAlso InStr(name, "'") = 0 Then
                dt = CoreParamTable("select * from [glb] where g_zh=@n and g_mm=@p and g_zt=0", "@n", name, "@p", pwd)
            End If
            ' The account type must fit: leix "2" needs g_lx 0, any other leix needs g_lx not 0; a
            ' g_lx 1 row read for leix "2" is redirected.
            If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse (CInt(dt.Rows(0)("g_lx")) = 0) <> (leix = "2") Then
                page.Response.Redirect("../Login.aspx", False)
                ' Redirect with False does not end the request itself, so Response.End follows.
                page.Response.End()
                Return ""
            End If
            CoreRow = dt.Rows(0)
            CoreUser = CStr(CoreRow("g_zh"))
            CoreUserType = CInt(CoreRow("g_lx"))
            Return CoreUser
        End Function

        Public Function CoreAdminLogin(ByVal page As Page) As String
            Return CoreLogin(page, "1")
        End Function

        Public Function CoreAgentLogin(ByVal page As Page) As String
            Return CoreLogin(page, "2")
        End Function

        ''' <summary>The logged-in account's row, read from the page's cookie when no login call came first.</summary>
        Public Function CoreAccount() As DataRow
            If CoreRow Is Nothing AndAlso HttpContext.Current IsNot Nothing Then
                Dim page As Page = TryCast(HttpContext.Current.Handler, Page)
                ' leix comes from the cookie itself, yet the account-type check can still redirect
                ' and leave CoreRow Nothing; outside a Page handler CoreRow stays Nothing.
                If page IsNot Nothing Then CoreLogin(page, CoreCookie(page, "Admin", "leix"))
            End If
            Return CoreRow
        End Function

        Public Function CoreField(ByVal column As String) As Object
            Dim r As DataRow = CoreAccount()
            If r Is Nothing Then Return ""
            Return r(column)
        End Function

        ''' <summary>1 for an administrator (g_lx 1), else 0.</summary>
        Public Function CoreIsAdmin() As Integer
            If CoreAccount() Is Nothing Then Return 0
            Return If(CoreUserType = 1, 1, 0)
        End Function

        ''' <summary>Software codes the logged-in account may use: an author's own, an agent's granted.</summary>
        Public Function CoreSoftList() As List(Of String)
            Dim list As New List(Of String)
            If CoreAccount() Is Nothing Then Return list
            ' g_lx 0 accounts read the comma-separated g_ssrj, trimmed with blanks dropped (" a,
            ' b,,c" gives a, b, c); every other type, administrators included, gets the rjb codes
            ' whose r_sszz is its own account name.
            If CoreUserType = 0 Then
                For Each s As String In Split(CStr(CoreRow("g_ssrj")), ",")
                    If Trim(s) <> "" Then list.Add(Trim(s))
                Next
            Else
                For Each r As DataRow In CoreParamTable("select r_sbm from [rjb] where r_sszz=@u", "@u", CoreUser).Rows
                    list.Add(CStr(r("r_sbm")))
                Next
            End If
            Return list
        End Function

        Public Function CoreMaySoft(ByVal softCode As String) As Boolean
            ' Others need a case-insensitive match of the trimmed softCode, so " ab " matches AB.
            If CoreIsAdmin() = 1 Then Return True
            Return CoreSoftList().Exists(Function(s) String.Equals(s, Trim(softCode), StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Condition (no leading where/and) limiting a software column to the account's software, or to one of them.</summary>
        Public Function CoreSoftWhere(ByVal column As String, ByVal selected As String) As String
            Dim codes As New List(Of String)
            For Each s As String In CoreSoftList()
                ' selected is compared untrimmed, case ignored, and kept codes are quoted with
                ' apostrophes doubled: codes A and B give (col in ('A','B')) for "" and (col in
                ' ('B')) for "b".
                If selected = "" OrElse String.Equals(s, selected, StringComparison.OrdinalIgnoreCase) Then codes.Add("'" & s.Replace("'", "''") & "'")
            Next
            ' An always-false condition takes the place of an empty IN list, which SQL Server
            ' rejects, so the query just returns no rows.
            If codes.Count = 0 Then Return "(" & column & "='' and 1=0)"
            Return "(" & column & " in (" & String.Join(",", codes.ToArray()) & "))"
        End Function

        '---------------- outside service
        ''' <summary>HTTP POST of a form body (UTF-8); the answer's text, or "" on any failure (unreachable, error status, bad URL).</summary>
        Public Function CorePost(ByVal url As String, ByVal body As String) As String
            Try
                Using wc As New System.Net.WebClient
                    ' This encoding turns body into bytes and also decodes the answer.
                    wc.Encoding = Encoding.UTF8
                    wc.Headers(System.Net.HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                    Return wc.UploadString(url, "POST", If(body, ""))
                End Using
            Catch ex As Exception
                Return ""
            End Try
        End Function
    End Class
End Namespace
