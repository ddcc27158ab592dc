Namespace dbonet
    ''' <summary>The names its pages call for the operations of DbCore.</summary>
    Public Class DbHelper
        Inherits DbCore

        '---- connection: create (step 1)
        Public Sub connectionsucai()
            ' Creates the connection object without opening it; a later command or open-step
            ' method opens it, and a call when one already exists changes nothing.
            CoreCreate()
        End Sub

        Public Sub dbstart()
            CoreCreate()
        End Sub

        Public Sub InitConnection()
            CoreCreate()
        End Sub

        Public Sub sqlcon()
            CoreCreate()
        End Sub

        Public Sub UseDatabase()
            CoreCreate()
        End Sub

        Public Sub Open_Connection()
            CoreCreate()
        End Sub

        Public Sub Fconopen()
            CoreCreate()
        End Sub

        '---- connection: open if closed (step 2, or create and open in one)
        Public Sub dbopensucai()
            ' Opens when not already Open, creating the connection first if needed, so the create
            ' step may be skipped.
            CoreOpen()
        End Sub

        Public Sub ConnectDatabase()
            CoreOpen()
        End Sub

        Public Sub sqllink()
            CoreOpen()
        End Sub

        Public Sub Open()
            CoreOpen()
        End Sub

        Public Sub SqlConnOpen()
            CoreOpen()
        End Sub

        Public Sub OpenTransaction()
            ' Opens the connection only; no transaction begins here, which takes one of the begin
            ' names in the next group.
            CoreOpen()
        End Sub

        Public Sub FconTransaction()
            ' Likewise only opens; statements run after it are not in any transaction.
            CoreOpen()
        End Sub

        Public Sub OpenDB()
            CoreOpen()
        End Sub

        Public Sub Open1()
            CoreOpen()
        End Sub

        Public Sub DbOpen()
            CoreOpen()
        End Sub

        '---- transaction
        Public Sub dbastarttransactionsucai()
            ' Later commands of this object join the transaction until a commit or rollback; a
            ' second begin keeps the same transaction instead of starting another.
            CoreBegin()
        End Sub

        Public Sub BeginTransaction()
            CoreBegin()
        End Sub

        Public Sub Begentrans()
            CoreBegin()
        End Sub

        Public Sub dbacommittransactionsucai()
            ' Commits and clears the transaction but keeps the connection open for more commands;
            ' with no transaction it only closes the last reader.
            CoreCommit()
        End Sub

        Public Sub CommitTransaction()
            CoreCommit()
        End Sub

        Public Sub Commtrans()
            CoreCommit()
        End Sub

        Public Sub dbarollbacksucai()
            ' Undoes every statement since the begin; with no transaction running it only releases
            ' the last reader.
            CoreRollback()
        End Sub

        Public Sub RollbackTransaction()
            CoreRollback()
        End Sub

        '---- close (idempotent, re-openable)
        Public Sub SqlConnClose()
            ' Each close name rolls back a transaction still pending, so a commit name must run
            ' first or the changes are lost.
            CoreClose()
        End Sub

        Public Sub sqlclose()
            CoreClose()
        End Sub

        Public Sub Close()
            CoreClose()
        End Sub

        Public Sub Close1()
            CoreClose()
        End Sub

        Public Sub CloseDB()
            CoreClose()
        End Sub

        Public Sub dbclose()
            CoreClose()
        End Sub

        Public Sub dbclosesucai()
            CoreClose()
        End Sub

        Public Sub closeconn()
            CoreClose()
        End Sub

        Public Sub close_transaction()
            ' Closes like the others, so a pending transaction here is rolled back rather than
            ' committed.
            CoreClose()
        End Sub

        Public Sub fcontransactionCommit()
            ' Also closes through CoreClose and so rolls back; only the commit names in the
            ' transaction group commit.
            CoreClose()
        End Sub

        Public Sub FcloseCon()
            CoreClose()
        End Sub

        '---- release the last reader, the connection stays open
        Public Sub Cancel()
            ' A pending transaction is left untouched; only the reader from the last reader call
            ' is closed.
            CoreCloseReader()
        End Sub

        Public Sub ClearCommand()
            CoreCloseReader()
        End Sub

        '---- commands
        Public Function SqlQueryReader(ByVal sql As String) As SqlClient.SqlDataReader
            ' Each reader name returns a reader that stays readable only until the next command,
            ' dataset, non-query, begin, commit, rollback or close on this object, since each of
            ' those closes it first.
            Return CoreReader(sql)
        End Function

        Public Function Select_Datareader(ByVal sql As String) As SqlClient.SqlDataReader
            Return CoreReader(sql)
        End Function

        Public Function sqlreader(ByVal sql As String) As SqlClient.SqlDataReader
            Return CoreReader(sql)
        End Function

        Public Function QueryText(ByVal sql As String) As SqlClient.SqlDataReader
            Return CoreReader(sql)
        End Function

        Public Function runsql(ByVal sql As String) As SqlClient.SqlDataReader
            Return CoreReader(sql)
        End Function

        Public Function DbExecuteForRecord(ByVal sql As String) As SqlClient.SqlDataReader
            Return CoreReader(sql)
        End Function

        Public Function Freader(ByVal sql As String) As SqlClient.SqlDataReader
            Return CoreReader(sql)
        End Function

        Public Function GetRs(ByVal sql As String) As SqlClient.SqlDataReader
            Return CoreReader(sql)
        End Function

        Public Function SqlQueryDataSet(ByVal sql As String) As DataSet
            ' Fills every result set of the SQL into the DataSet's tables, whose rows stay usable
            ' after the connection closes.
            Return CoreDataSet(sql)
        End Function

        Public Function Select_Dataset(ByVal sql As String) As DataSet
            Return CoreDataSet(sql)
        End Function

        Public Function sqldset(ByVal sql As String) As DataSet
            Return CoreDataSet(sql)
        End Function

        Public Function QueryDs(ByVal sql As String) As DataSet
            Return CoreDataSet(sql)
        End Function

        Public Function Fdataset(ByVal sql As String) As DataSet
            Return CoreDataSet(sql)
        End Function

        Public Function GetDs(ByVal sql As String) As DataSet
            Return CoreDataSet(sql)
        End Function

        Public Function SqlCommandNoQuery(ByVal sql As String) As Integer
            ' Returns the affected row count; inside a transaction the change stays pending until
            ' a commit name runs, and a close without one rolls it back.
            Return CoreNonQuery(sql)
        End Function

        Public Function Update_Tran(ByVal sql As String) As Integer
            Return CoreNonQuery(sql)
        End Function

        Public Function sqlnonquery(ByVal sql As String) As Integer
            Return CoreNonQuery(sql)
        End Function

        Public Function Execute(ByVal sql As String) As Integer
            Return CoreNonQuery(sql)
        End Function

        Public Function ExecuteSql(ByVal sql As String) As Integer
            Return CoreNonQuery(sql)
        End Function

        Public Function SqlExecute(ByVal sql As String) As Integer
            Return CoreNonQuery(sql)
        End Function

        Public Function fExecute(ByVal sql As String) As Integer
            Return CoreNonQuery(sql)
        End Function

        Public Function Update(ByVal sql As String) As Integer
            Return CoreNonQuery(sql)
        End Function

        Public Function ExecSql(ByVal sql As String) As Integer
            Return CoreNonQuery(sql)
        End Function

        Public Function GetOneResult(ByVal sql As String) As Boolean
            ' True when the query gives at least one row; a connection that was closed beforehand
            ' is closed again afterwards, while an open one stays open.
            Return CoreExists(sql)
        End Function

        Public Function IsExist(ByVal sql As String) As Boolean
            Return CoreExists(sql)
        End Function

        Public Function checkdata(ByVal sql As String) As Boolean
            Return CoreExists(sql)
        End Function

        Public Function DbExecuteForRecordExist(ByVal sql As String) As Boolean
            Return CoreExists(sql)
        End Function

        '---- SQL text
        Public Function SqlMyPage(ByVal table As String, ByVal where As String, ByVal key As String, ByVal pageSize As Integer, ByVal pageNo As Integer) As String
            ' Builds SQL text only; pass it to a reader or dataset name to run it. Without an
            ' orderBy the rows come by key descending.
            Return CorePageSql(table, where, key, pageSize, pageNo)
        End Function

        Public Function GetPageSql(ByVal table As String, ByVal where As String, ByVal key As String, ByVal pageSize As Integer, ByVal pageNo As Integer) As String
            Return CorePageSql(table, where, key, pageSize, pageNo)
        End Function

        Public Function GetRecordFromPage(ByVal table As String, ByVal where As String, ByVal key As String, ByVal pageSize As Integer, ByVal pageNo As Integer) As String
            Return CorePageSql(table, where, key, pageSize, pageNo)
        End Function

        Public Function PagerQuery(ByVal table As String, ByVal where As String, ByVal key As String, ByVal pageSize As Integer, ByVal pageNo As Integer) As String
            Return CorePageSql(table, where, key, pageSize, pageNo)
        End Function

        Public Function GetSql(ByVal table As String, ByVal where As String, ByVal key As String, ByVal pageSize As Integer, ByVal pageNo As Integer, ByVal orderBy As String) As String
            ' The only SQL-text name taking orderBy; key desc is added after it when orderBy does
            ' not already contain the key's text.
            Return CorePageSql(table, where, key, pageSize, pageNo, orderBy)
        End Function

        Public Function SqlWhereString(ByVal column As String, ByVal selected As String) As String
            ' The condition has no where or and of its own, so the caller joins it, e.g. "where "
            ' & cond or " and " & cond.
            Return CoreSoftWhere(column, selected)
        End Function

        Public Function dengluquanxianstr(ByVal column As String, ByVal selected As String) As String
            Return CoreSoftWhere(column, selected)
        End Function

        ''' <summary>An empty column means y_ssrj (Userclass).</summary>
        Public Function AllowRjList(ByVal column As String, ByVal selected As String) As String
            ' Example: AllowRjList("", "") limits y_ssrj to every code of the logged-in account;
            ' AllowRjList("", "b") limits it to code b if the account has it.
            Return CoreSoftWhere(If(column = "", "y_ssrj", column), selected)
        End Function

        '---- text
        Public Function CheckStr(ByVal s As Object) As String
            ' Every name in this group trims and doubles apostrophes, and Nothing or DBNull give
            ' "": " it's " becomes it''s.
            Return CoreQuote(s)
        End Function

        Public Function Nstr(ByVal s As Object) As String
            Return CoreQuote(s)
        End Function

        Public Function SqlFilter(ByVal s As Object) As String
            Return CoreQuote(s)
        End Function

        Public Function SqlEncode(ByVal s As Object) As String
            Return CoreQuote(s)
        End Function

        Public Function Sqlinput(ByVal s As Object) As String
            Return CoreQuote(s)
        End Function

        Public Function Safe(ByVal s As Object) As String
            Return CoreQuote(s)
        End Function

        Public Function GetTrueStr(ByVal s As Object) As String
            Return CoreQuote(s)
        End Function

        Public Function psc(ByVal s As Object) As String
            Return CoreQuote(s)
        End Function

        Public Function Freplace1(ByVal s As Object) As String
            Return CoreQuote(s)
        End Function

        ''' <summary>Trim only: the caller escapes the result itself.</summary>
        Public Function Trimss(ByVal s As Object) As String
            If s Is Nothing OrElse IsDBNull(s) Then Return ""
            ' Example: " it's " gives it's, with the apostrophe left single.
            Return Trim(CStr(s))
        End Function

        Public Sub ClearData()
            ' Empties the list AddData fills; without it, columns added for an earlier update on
            ' this object stay in UpdateData's text.
            CoreSetClear()
        End Sub

        Public Sub AddData(ByVal column As String, ByVal value As String)
            ' The value is put between quotes as given; an apostrophe in it is not doubled here.
            CoreSetAdd(column, value)
        End Sub

        Public Function UpdateData() As String
            ' Gives the list without the SET keyword, e.g. a='1',b='2', or "" when nothing was
            ' added.
            Return CoreSetText()
        End Function

        Public Function IsInt(ByVal s As Object) As Boolean
            ' Whole numbers in Long range only: " -7 " passes, while 7.0 and blank text do not.
            Return CoreIsInteger(s)
        End Function

        Public Function IsInteger(ByVal s As Object) As Boolean
            Return CoreIsInteger(s)
        End Function

        Public Function ischeckno(ByVal s As Object) As Boolean
            ' Accepts anything IsNumeric takes, decimals included, so 7.0 passes here though not
            ' in IsInt; blank text fails.
            Return CoreIsNumber(s)
        End Function

        Public Function Checkmun(ByVal s As Object) As Boolean
            Return CoreIsNumber(s)
        End Function

        Public Function CounterSrnumber1(ByVal s As Object) As Boolean
            Return CoreIsNumber(s)
        End Function

        Public Function GetMD5(ByVal s As String) As String
            ' Hashes the UTF-8 bytes, so text with non-ASCII characters gets a different hash than
            ' its bytes in another encoding would.
            Return CoreMD5(s)
        End Function

        Public Function Md5Hash(ByVal s As String) As String
            Return CoreMD5(s)
        End Function

        Public Function PageCeiling(ByVal pages As Double) As Integer
            ' With a page size of 1 this rounds up: 2.1 gives 3, while 2 stays 2 and 0 stays 0.
            Return CorePageCount(pages, 1)
        End Function

        Public Function ToPageInt(ByVal pages As Double) As Integer
            Return CorePageCount(pages, 1)
        End Function

        Public Function GetBack(ByVal pages As Double) As Integer
            Return CorePageCount(pages, 1)
        End Function

        '---- settings
        Public Function GetConfig(ByVal key As String) As String
            ' A missing key gives "", never Nothing.
            Return CoreSetting(key)
        End Function

        Public Function SystemReturn(ByVal key As String) As String
            Return CoreSetting(key)
        End Function

        Public Function GetConfigure(ByVal key As String) As String
            Return CoreSetting(key)
        End Function

        '---- the logged-in account
        ''' <summary>With the Page alone: the admin-side login; else one value of a cookie.</summary>
        Public Function CookieValue(ByVal page As Page, Optional ByVal name As String = "", Optional ByVal key As String = "") As String
            ' With no cookie name this is the admin login check, which may redirect; name "Admin"
            ' with key "leix" instead reads that cookie value, URL-decoded.
            If name = "" Then Return CoreAdminLogin(page)
            ' An empty key reads the cookie's whole value.
            Return CoreCookie(page, name, key)
        End Function

        Public Function CheckUserLimit(ByVal page As Page) As String
            ' The admin-side names: the cookie's leix must be "1" and the account's g_lx not 0,
            ' else the browser goes to ../Login.aspx and "" comes back.
            Return CoreAdminLogin(page)
        End Function

        Public Function GetCook(ByVal page As Page) As String
            Return CoreAdminLogin(page)
        End Function

        Public Function daililoginsmic(ByVal page As Page) As String
            Return CoreAdminLogin(page)
        End Function

        Public Function GetAdminZz(ByVal page As Page) As String
            Return CoreAdminLogin(page)
        End Function

        Public Function GetLogin(ByVal page As Page) As String
            ' The agent-side names: the cookie's leix must be "2" and the account's g_lx 0; a
            ' failed check redirects the same way.
            Return CoreAgentLogin(page)
        End Function

        Public Function GetZH(ByVal page As Page) As String
            Return CoreAgentLogin(page)
        End Function

        Public Function CheckLogin(ByVal page As Page) As String
            Return CoreAgentLogin(page)
        End Function

        Public Function CheckUserGrade() As Integer
            ' 1 only for g_lx 1, else 0; without an earlier login call it logs in from the
            ' cookie's own leix, which can redirect.
            Return CoreIsAdmin()
        End Function

        Public Function CheckISAdmin() As Integer
            Return CoreIsAdmin()
        End Function

        Public Function function_qx() As Integer
            Return CoreIsAdmin()
        End Function

        Public Function dengluquanxian() As Integer
            Return CoreIsAdmin()
        End Function

        Public Function sqlguanliyuan() As Integer
            Return CoreIsAdmin()
        End Function

        Public Function GetAdminDj() As Integer
            Return CoreIsAdmin()
        End Function

        Public Function GetSoftWord(ByVal softCode As String) As Boolean
            ' True for any code when the account's g_lx is 1; otherwise the trimmed code must
            ' appear in the account's list, case ignored.
            Return CoreMaySoft(softCode)
        End Function

        Public Function readsqljurisdiction(ByVal softCode As String) As Boolean
            Return CoreMaySoft(softCode)
        End Function

        Public Function AllowRj(ByVal softCode As String) As Boolean
            Return CoreMaySoft(softCode)
        End Function

        Public Function GetKzSsrjDl() As String
            ' The g_ssrj text of the cached account row, unsplit and untrimmed; "" with no
            ' account.
            Return CoreField("g_ssrj").ToString()
        End Function

        Public Function GetDLRJ() As String
            Return CoreField("g_ssrj").ToString()
        End Function

        Public Function Fapplication() As String
            Return CoreField("g_ssrj").ToString()
        End Function

        Public Function GetYue() As Double
            ' Converts the cached row's g_yue; with no account CoreField gives "", and CDbl of ""
            ' throws an InvalidCastException.
            Return CDbl(CoreField("g_yue"))
        End Function

        Public Function GetREMaiManYu() As Double
            Return CDbl(CoreField("g_yue"))
        End Function

        Public Function GetDaili() As Double
            Return CDbl(CoreField("g_dj"))
        End Function

        Public Function Djmun() As Double
            Return CDbl(CoreField("g_dj"))
        End Function

        Public Function GetYxf() As Double
            Return CDbl(CoreField("g_yxf"))
        End Function

        Public Function GetUid() As Integer
            ' CInt of g_id from the cached row, so it reflects the account as read at login, not
            ' later changes.
            Return CInt(CoreField("g_id"))
        End Function

        Public Function GetPurview() As Boolean
            ' Read from the row cached at login, so an update to g_tjzd in the same request isn't
            ' seen here.
            Return CBool(CoreField("g_tjzd"))
        End Function

        Public Function checklevel() As Boolean
            Return CBool(CoreField("g_tjzd"))
        End Function

        '---- management log
        Public Sub AddLog(ByVal user As String, ByVal softCode As String, ByVal text As String)
            ' Each log name inserts one adlog row with the server's time and the client's IP; an
            ' empty softCode is stored under the fixed code CoreAdminLog substitutes.
            CoreAdminLog(user, softCode, text)
        End Sub

        Public Sub TbAddLogs(ByVal user As String, ByVal softCode As String, ByVal text As String)
            CoreAdminLog(user, softCode, text)
        End Sub

        Public Sub Adminmesc(ByVal user As String, ByVal softCode As String, ByVal text As String)
            CoreAdminLog(user, softCode, text)
        End Sub

        Public Sub CreateLog(ByVal user As String, ByVal softCode As String, ByVal text As String)
            CoreAdminLog(user, softCode, text)
        End Sub

        Public Sub Log(ByVal user As String, ByVal softCode As String, ByVal text As String)
            CoreAdminLog(user, softCode, text)
        End Sub

        Public Sub Savelog(ByVal user As String, ByVal softCode As String, ByVal text As String)
            CoreAdminLog(user, softCode, text)
        End Sub

        Public Sub AddLogs(ByVal user As String, ByVal softCode As String, ByVal text As String)
            CoreAdminLog(user, softCode, text)
        End Sub

        Public Sub AddRiZhi(ByVal user As String, ByVal softCode As String, ByVal text As String)
            CoreAdminLog(user, softCode, text)
        End Sub

        Public Sub WriteUserLogs(ByVal user As String, ByVal softCode As String, ByVal text As String)
            ' Writes to adlog, not jdlog, like every other name in this group.
            CoreAdminLog(user, softCode, text)
        End Sub

        '---- scripts: an alert (the page goes on), the list page reloaded
        Public Sub ShowMessage(ByVal page As Page, ByVal message As String)
            ' The alert runs in the browser once the page loads, so it shows only when this
            ' response is rendered; each call gets its own script key, so several alerts all show.
            CoreAlert(page, message)
        End Sub

        Public Sub Alert(ByVal page As Page, ByVal message As String)
            CoreAlert(page, message)
        End Sub

        Public Sub ResponseTips(ByVal page As Page, ByVal message As String)
            CoreAlert(page, message)
        End Sub

        Public Sub LogoAlert(ByVal page As Page, ByVal message As String)
            CoreAlert(page, message)
        End Sub

        Public Sub MsgBox(ByVal page As Page, ByVal message As String)
            CoreAlert(page, message)
        End Sub

        Public Sub JsTips(ByVal page As Page, ByVal message As String)
            CoreAlert(page, message)
        End Sub

        Public Sub SubMessagebox(ByVal page As Page, ByVal message As String)
            CoreAlert(page, message)
        End Sub

        Public Sub FShowMsg(ByVal page As Page, ByVal message As String)
            CoreAlert(page, message)
        End Sub

        Public Sub JS_Alert(ByVal page As Page, ByVal message As String)
            CoreAlert(page, message)
        End Sub

        Public Sub jsmuen(ByVal page As Page)
            ' Registers a client-side move to the page's own path; the server still finishes this
            ' request before the browser follows it.
            CoreReload(page)
        End Sub

        Public Sub SetPageHref(ByVal page As Page)
            CoreReload(page)
        End Sub

        Public Sub RegBack(ByVal page As Page)
            CoreReload(page)
        End Sub

        Public Sub LogoBack(ByVal page As Page)
            ' Same reload as jsmuen; the four reload names differ only in name.
            CoreReload(page)
        End Sub

    End Class
End Namespace
