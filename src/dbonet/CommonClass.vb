Namespace dbonet
    ''' <summary>The names its pages call for the operations of DbCore.</summary>
    Public Class CommonClass
        Inherits DbCore

        '---- the client API's names (UserApi)
        '-- the reply document: UTF-8 XML, <?xml ...?><data><Name>value</Name>...</data>, one element per field in
        '   call order, names kept as written, values XML-escaped (README "Client API")
        Private ReplyDoc As New StringBuilder

        ''' <summary>
        ''' A CommonClass instance holds one reply in ReplyDoc at a time. Starting clears any fields
        ''' left from an unfinished earlier reply, and WriteUTFDataEnd clears the buffer again after
        ''' returning it.
        ''' </summary>
        Public Sub WriteUTFDataStart()
            ReplyDoc.Clear()
        End Sub

        Public Sub WriteUTFData(ByVal name As String, ByVal value As Object)
            ' Nothing and DBNull both become an empty element, such as <Name></Name>. Other values
            ' go through CStr. The name itself is inserted as written, without escaping.
            Dim v As String = If(value Is Nothing OrElse IsDBNull(value), "", CStr(value))
            ' SecurityElement.Escape turns < > & " ' into entities, so a value of a<b is written
            ' as a&lt;b.
            ReplyDoc.Append("<" & name & ">" & System.Security.SecurityElement.Escape(v) & "</" & name & ">")
        End Sub

        Public Function WriteUTFDataEnd() As String
            ' The declaration and a CRLF come first, then the fields wrapped in the single data
            ' root.
            Dim doc As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & "<data>" & ReplyDoc.ToString() & "</data>"
            ReplyDoc.Clear()
            Return doc
        End Function

        ''' <summary>
        ''' The reply is sent as text/plain in UTF-8. Because it goes through WriteUTFDataEnd, the
        ''' buffer is cleared after sending. The response is not ended here.
        ''' </summary>
        Public Sub WriteUTFDataFlush()
            Dim r As HttpResponse = HttpContext.Current.Response
            r.ContentType = "text/plain"
            r.ContentEncoding = Encoding.UTF8
            r.Write(WriteUTFDataEnd())
        End Sub

        '-- connection: ConnOpen makes it (each command opens it when it runs), the log bracket opens and closes it
        Public Sub ConnOpen()
            CoreCreate()
        End Sub

        Public Sub WriteLog()
            CoreOpen()
        End Sub

        Public Sub WriteLogEnd()
            CoreClose()
        End Sub

        Public Function GetDataFromDB(ByVal sql As String) As SqlClient.SqlDataReader
            Return CoreReader(sql)
        End Function

        ''' <summary>Rows written; 0 when the statement fails (the callers roll back and answer).</summary>
        Public Function WriteDB(ByVal sql As String) As Integer
            ' Only SqlException is turned into 0; other exceptions still reach the caller. A
            ' statement that succeeds but writes no rows also returns 0.
            Try
                Return CoreNonQuery(sql)
            Catch ex As SqlClient.SqlException
                Return 0
            End Try
        End Function

        Public Function CheckDB(ByVal sql As String) As Boolean
            Return CoreExists(sql)
        End Function

        ''' <summary>
        ''' CheckDB and CheckDBTrans both return CoreExists of the SQL.
        ''' </summary>
        Public Function CheckDBTrans(ByVal sql As String) As Boolean
            Return CoreExists(sql)
        End Function

        Public Sub DBBeginTrans()
            CoreBegin()
        End Sub

        Public Sub DBCommitTrans()
            CoreCommit()
        End Sub

        Public Sub DBRollbackTrans()
            CoreRollback()
        End Sub

        '-- request input: "" when it holds a quote, ";", "--" or an SQL keyword (as a word), else the value
        Public Function CheckDataValid(ByVal s As String) As String
            If s Is Nothing Then Return ""
            ' A quote, a semicolon or "--" matches anywhere in the text. The keywords must stand
            ' as whole words in any case, so "SELECT" or a bare "and" empties the value, while
            ' "border" or "android" passes unchanged.
            If System.Text.RegularExpressions.Regex.IsMatch(s, "'|;|--|\b(exec|select|drop|alter|exists|union|and|or|xor|order|mid|asc|execute|xp_cmdshell|insert|update|delete|join|declare|char|sp_oacreate|wscript\.shell|xp_regwrite)\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then Return ""
            Return s
        End Function

        Public Function isNumComp(ByVal s As String) As Boolean
            ' The value must be 1 to 9 ASCII digits, so it always fits an Int32 (999999999 is the
            ' largest). "0012" passes; "-5", "" and Nothing fail.
            Return System.Text.RegularExpressions.Regex.IsMatch(If(s, ""), "^[0-9]{1,9}$")
        End Function

        Public Function CTypeInt32(ByVal o As Object) As Integer
            ' Nothing, DBNull and blank text all become 0. Anything else goes through
            ' Convert.ToInt32, which throws on text such as "abc" or on out-of-range values.
            If o Is Nothing OrElse IsDBNull(o) OrElse Trim(CStr(o)) = "" Then Return 0
            Return Convert.ToInt32(o)
        End Function

        Public Function CTypeDate(ByVal o As Object) As Date
            ' Nothing and DBNull become Date.MinValue. CDate throws on text it cannot read as a
            ' date.
            If o Is Nothing OrElse IsDBNull(o) Then Return Date.MinValue
            Return CDate(o)
        End Function

        '-- the protocol: MD5, the cipher, settings, the client
        Public Function MD5(ByVal s As String) As String
            Return CoreMD5(s)
        End Function

        ''' <summary>DES (CBC, PKCS7), key and IV the first 8 bytes of the key's UTF-8 text, UTF-8 plaintext, answer in base64.</summary>
        Public Function CodeEn(ByVal text As Object, ByVal key As String) As String
            ' Exactly the first 8 bytes of the key's UTF-8 form are used, and the same bytes serve
            ' as both key and IV. Array.Copy throws if the key has fewer than 8 bytes.
            Dim k(7) As Byte
            Array.Copy(Encoding.UTF8.GetBytes(key), k, 8)
            Using des As New System.Security.Cryptography.DESCryptoServiceProvider
                Dim plain As Byte() = Encoding.UTF8.GetBytes(If(text Is Nothing, "", CStr(text)))
                ' PKCS7 pads every input to the next multiple of 8 bytes. An empty or 3-byte text
                ' gives 8 bytes, or 12 base64 characters; an 8-byte text gives 16 bytes, or 24
                ' characters.
                Return Convert.ToBase64String(des.CreateEncryptor(k, k).TransformFinalBlock(plain, 0, plain.Length))
            End Using
        End Function

        Public Function sysReadParam(ByVal key As String) As String
            Return CoreSetting(key)
        End Function

        Public ReadOnly Property GetUserIP As String
            Get
                Return CoreClientIP()
            End Get
        End Property

        ''' <summary>The client programs' shared secret in their signatures: the setting yhcsmi.</summary>
        Public ReadOnly Property ClientHD As String
            Get
                ' The setting is read again on every access to the property.
                Return CoreSetting("yhcsmi")
            End Get
        End Property

        Public Function PostData(ByVal url As String, ByVal body As String) As String
            Return CorePost(url, body)
        End Function

        Public Sub AddLog(ByVal user As String, ByVal appCode As String, ByVal notes As String)
            CoreClientLog(user, appCode, notes)
        End Sub

        ''' <summary>This installation's proof for two values: MD5(user & mark & MD5(site path)(0..20) & signkey).</summary>
        Public Function ServerSignData(ByVal user As String, ByVal mark As String) As String
            ' Because MapPath("/") is the site's physical folder, moving the site changes every
            ' signature, as does changing signkey. The user and mark are simply concatenated, so
            ' "ab"+"c" signs the same as "a"+"bc".
            Return CoreMD5(user & mark & CoreMD5(HttpContext.Current.Server.MapPath("/")).Substring(0, 20) & CoreSetting("signkey"))
        End Function

        '---- the console pages' names
        '-- connection: create (step 1), open (step 2), close
        Public Sub SetConfigConn()
            ' SetConfigConn, GetCon, pridebex_dim_open, conn and connect all call CoreCreate.
            ' Pages call one of these and then one CoreOpen alias, such as connect then openall,
            ' or pridebex_dim_open then pridebex_cnn_open.
            CoreCreate()
        End Sub

        Public Sub GetCon()
            CoreCreate()
        End Sub

        Public Sub pridebex_dim_open()
            CoreCreate()
        End Sub

        Public Sub conn()
            CoreCreate()
        End Sub

        Public Sub connect()
            CoreCreate()
        End Sub

        ''' <summary>
        ''' InitConn, ConnAcc1, pridebex_cnn_open, connbegin and openall all call CoreOpen.
        ''' </summary>
        Public Sub InitConn()
            CoreOpen()
        End Sub

        Public Sub ConnAcc1()
            CoreOpen()
        End Sub

        Public Sub pridebex_cnn_open()
            CoreOpen()
        End Sub

        Public Sub connbegin()
            CoreOpen()
        End Sub

        Public Sub openall()
            CoreOpen()
        End Sub

        ''' <summary>
        ''' Each close alias calls CoreClose, so any of them ends a create/open pair.
        ''' </summary>
        Public Sub CloseConn()
            CoreClose()
        End Sub

        Public Sub CloseConn1()
            CoreClose()
        End Sub

        Public Sub pridebex_dim_close()
            CoreClose()
        End Sub

        Public Sub connend()
            CoreClose()
        End Sub

        Public Sub close()
            CoreClose()
        End Sub

        '-- transaction (conncommit: commit a pending one, if any)
        Public Sub conncommit()
            CoreCommit()
        End Sub

        '-- commands
        Public Function PridebexGetSqlExist(ByVal sql As String) As Boolean
            ' The existence-test aliases and the reader aliases below pass the SQL unchanged to
            ' CoreExists and CoreReader. Tryclass closes the reader it gets from getrs itself.
            Return CoreExists(sql)
        End Function

        Public Function readselect(ByVal sql As String) As Boolean
            Return CoreExists(sql)
        End Function

        Public Function GetReader(ByVal sql As String) As SqlClient.SqlDataReader
            Return CoreReader(sql)
        End Function

        Public Function GetRSdr(ByVal sql As String) As SqlClient.SqlDataReader
            Return CoreReader(sql)
        End Function

        Public Function PridebexGetSqlReader(ByVal sql As String) As SqlClient.SqlDataReader
            Return CoreReader(sql)
        End Function

        Public Function getsqldr(ByVal sql As String) As SqlClient.SqlDataReader
            Return CoreReader(sql)
        End Function

        Public Function getrs(ByVal sql As String) As SqlClient.SqlDataReader
            Return CoreReader(sql)
        End Function

        ''' <summary>
        ''' The DataSet aliases all return CoreDataSet. Tryclass returns a copy of the first table
        ''' from getds.
        ''' </summary>
        Public Function GetDataSet(ByVal sql As String) As DataSet
            Return CoreDataSet(sql)
        End Function

        Public Function GetSqlDs(ByVal sql As String) As DataSet
            Return CoreDataSet(sql)
        End Function

        Public Function pridebex_dim_read(ByVal sql As String) As DataSet
            Return CoreDataSet(sql)
        End Function

        Public Function getds(ByVal sql As String) As DataSet
            Return CoreDataSet(sql)
        End Function

        ''' <summary>
        ''' Unlike WriteDB, these four aliases do not catch SqlException, so a failing statement
        ''' reaches the page.
        ''' </summary>
        Public Function Execute(ByVal sql As String) As Integer
            Return CoreNonQuery(sql)
        End Function

        Public Function PridebexUpdateMysqlSREXuserE(ByVal sql As String) As Integer
            Return CoreNonQuery(sql)
        End Function

        Public Function runsql(ByVal sql As String) As Integer
            Return CoreNonQuery(sql)
        End Function

        Public Function delete(ByVal sql As String) As Integer
            Return CoreNonQuery(sql)
        End Function

        '-- SET list of an UPDATE
        Public Sub pridebex_svar_start()
            ' An UPDATE's SET list is built in three calls: pridebex_svar_start calls
            ' CoreSetClear, each pridebex_cmd_svar passes one field and value to CoreSetAdd, and
            ' pridebex_lvar returns CoreSetText.
            CoreSetClear()
        End Sub

        Public Sub pridebex_cmd_svar(ByVal field As String, ByVal value As String)
            CoreSetAdd(field, value)
        End Sub

        Public Function pridebex_lvar() As String
            Return CoreSetText()
        End Function

        '-- paging
        Public Function GetPageSql(ByVal table As String, ByVal where As String, ByVal key As String, ByVal pageSize As Integer, ByVal pageNo As Integer) As String
            ' All four paging aliases take the table, a condition without WHERE, the key column,
            ' then the page size and then the page number. Tryclass passes sqlcxData and "s_id" in
            ' this order.
            Return CorePageSql(table, where, key, pageSize, pageNo)
        End Function

        Public Function getTopNowPageRs(ByVal table As String, ByVal where As String, ByVal key As String, ByVal pageSize As Integer, ByVal pageNo As Integer) As String
            Return CorePageSql(table, where, key, pageSize, pageNo)
        End Function

        Public Function GetSFSQL(ByVal table As String, ByVal where As String, ByVal key As String, ByVal pageSize As Integer, ByVal pageNo As Integer) As String
            Return CorePageSql(table, where, key, pageSize, pageNo)
        End Function

        Public Function GetCommSql(ByVal table As String, ByVal where As String, ByVal key As String, ByVal pageSize As Integer, ByVal pageNo As Integer) As String
            Return CorePageSql(table, where, key, pageSize, pageNo)
        End Function

        ''' <summary>Page count: the callers pass records / pageSize.</summary>
        Public Function GetCeiling(ByVal x As Double) As Integer
            ' GetCeiling, NeiNumber and CheckPage all pass the quotient with 1 as CorePageCount's
            ' second argument.
            Return CorePageCount(x, 1)
        End Function

        Public Function NeiNumber(ByVal x As Double) As Integer
            Return CorePageCount(x, 1)
        End Function

        Public Function CheckPage(ByVal x As Double) As Integer
            Return CorePageCount(x, 1)
        End Function

        '-- settings
        Public Function PageSize(ByVal key As String) As String
            ' PageSize, GetMacConfig and GetConfigString all read a setting by key through
            ' CoreSetting.
            Return CoreSetting(key)
        End Function

        Public Function GetMacConfig(ByVal key As String) As String
            Return CoreSetting(key)
        End Function

        Public Function GetConfigString(ByVal key As String) As String
            Return CoreSetting(key)
        End Function

        '-- text
        Public Function CheckStr(ByVal s As Object) As String
            ' All five text aliases return CoreQuote. Tryclass and AddBlack pass values through
            ' CheckSql or PridebexNosqlString before using them.
            Return CoreQuote(s)
        End Function

        Public Function convt(ByVal s As Object) As String
            Return CoreQuote(s)
        End Function

        Public Function PridebexNosqlString(ByVal s As Object) As String
            Return CoreQuote(s)
        End Function

        Public Function noinject(ByVal s As Object) As String
            Return CoreQuote(s)
        End Function

        Public Function CheckSql(ByVal s As Object) As String
            Return CoreQuote(s)
        End Function

        ''' <summary>
        ''' These three take an Object and call CoreIsNumber. isNumComp, by contrast, applies its
        ''' own 1-to-9-digit pattern to a String.
        ''' </summary>
        Public Function IsNumber(ByVal s As Object) As Boolean
            Return CoreIsNumber(s)
        End Function

        Public Function Pridebex_isNumeric(ByVal s As Object) As Boolean
            Return CoreIsNumber(s)
        End Function

        Public Function noisnumeric(ByVal s As Object) As Boolean
            Return CoreIsNumber(s)
        End Function

        '-- cookie and the logged-in account
        Public Function GetCookie(ByVal page As Page, ByVal cookie As String, ByVal key As String) As String
            Return CoreCookie(page, cookie, key)
        End Function

        ''' <summary>
        ''' Four names return CoreAdminLogin. Dlname alone uses CoreAgentLogin.
        ''' </summary>
        Public Function CheckMMLogin(ByVal page As Page) As String
            Return CoreAdminLogin(page)
        End Function

        Public Function PridebexChecksoftone(ByVal page As Page) As String
            Return CoreAdminLogin(page)
        End Function

        Public Function getusers(ByVal page As Page) As String
            Return CoreAdminLogin(page)
        End Function

        Public Function CheckManagerCookies(ByVal page As Page) As String
            Return CoreAdminLogin(page)
        End Function

        Public Function Dlname(ByVal page As Page) As String
            Return CoreAgentLogin(page)
        End Function

        ''' <summary>The account may add agents (glb.g_tjzd).</summary>
        Public Function CanAddAgent() As Boolean
            Dim v As Object = CoreField("g_tjzd")
            ' A DBNull or empty g_tjzd gives False without calling CBool. Otherwise CBool decides,
            ' and it throws on text that is not a Boolean or a number.
            Return Not IsDBNull(v) AndAlso CStr(v) <> "" AndAlso CBool(v)
        End Function

        ''' <summary>
        ''' All four level aliases return CoreIsAdmin. The pages in this document compare the result
        ''' with 1.
        ''' </summary>
        Public Function GetLevel() As Integer
            Return CoreIsAdmin()
        End Function

        Public Function RejurdeLogin() As Integer
            Return CoreIsAdmin()
        End Function

        Public Function PridebexChecksoftlevel() As Integer
            Return CoreIsAdmin()
        End Function

        Public Function getogrouplevel() As Integer
            Return CoreIsAdmin()
        End Function

        ''' <summary>
        ''' These three return CoreSoftWhere for a column and a selected code. Tryclass calls
        ''' WhereSql both with the list's value and with "" in its deletes.
        ''' </summary>
        Public Function SSRjWhere(ByVal column As String, ByVal selected As String) As String
            Return CoreSoftWhere(column, selected)
        End Function

        Public Function PridebexGetClientSql(ByVal column As String, ByVal selected As String) As String
            Return CoreSoftWhere(column, selected)
        End Function

        Public Function WhereSql(ByVal column As String, ByVal selected As String) As String
            Return CoreSoftWhere(column, selected)
        End Function

        ''' <summary>
        ''' RjQuanxian and PridebexClientCheckpower return CoreMaySoft for a software code.
        ''' </summary>
        Public Function RjQuanxian(ByVal softCode As String) As Boolean
            Return CoreMaySoft(softCode)
        End Function

        Public Function PridebexClientCheckpower(ByVal softCode As String) As Boolean
            Return CoreMaySoft(softCode)
        End Function

        '-- admin log (adlog)
        Public Sub AdminsLog(ByVal user As String, ByVal softCode As String, ByVal text As String)
            ' Every log alias passes the user, the software code and the text to CoreAdminLog in
            ' that order. AddBlack passes rjquan as the user.
            CoreAdminLog(user, softCode, text)
        End Sub

        Public Sub PridebexWebsetDoing(ByVal user As String, ByVal softCode As String, ByVal text As String)
            CoreAdminLog(user, softCode, text)
        End Sub

        Public Sub writebooklog(ByVal user As String, ByVal softCode As String, ByVal text As String)
            CoreAdminLog(user, softCode, text)
        End Sub

        '-- alert, then the list page reloads (all callers are list pages)
        Public Sub showmsg(ByVal page As Page, ByVal message As String)
            ' showmsg and PridebexMessage both call CoreAlert; goback calls CoreReload.
            CoreAlert(page, message)
        End Sub

        Public Sub PridebexMessage(ByVal page As Page, ByVal message As String)
            CoreAlert(page, message)
        End Sub

        Public Sub goback(ByVal page As Page)
            CoreReload(page)
        End Sub

    End Class
End Namespace
