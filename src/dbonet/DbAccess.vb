Namespace dbonet
    ''' <summary>The names its pages call for the operations of DbCore.</summary>
    Public Class DbAccess
        Inherits DbCore

        Public Function get_xtbz(ByVal key As String) As String
            ' AppSettings gives Nothing for a missing key, and CoreSetting turns that into "", so
            ' callers can compare the result directly.
            Return CoreSetting(key)
        End Function

        Public Function GetConfig(ByVal key As String) As String
            Return CoreSetting(key)
        End Function

        Public Function GetPageName(ByVal page As Page) As String
            ' Runs the admin-side login check and returns the account name; on a failed check the
            ' browser is sent to ../Login.aspx and "" comes back.
            Return CoreAdminLogin(page)
        End Function

        Public Function GetAgent(ByVal page As Page) As String
            Return CoreAgentLogin(page)
        End Function

        Public Function pdzt() As Integer
            Return CoreIsAdmin()
        End Function

        Public Function idRole(ByVal column As String, ByVal softCode As String) As String
            ' An empty softCode keeps all of the account's codes, e.g. (col in ('A','B')); a code
            ' the account lacks gives a condition that matches no row.
            Return CoreSoftWhere(column, softCode)
        End Function

        Public Function pdRjqx(ByVal softCode As String) As Boolean
            Return CoreMaySoft(softCode)
        End Function

        Public Function strTrat() As String
            ' Codes are joined with ", " and not quoted; with no account or no codes the result is
            ' "".
            Return String.Join(", ", CoreSoftList().ToArray())
        End Function

        Public Function sqlit(ByVal s As String) As String
            Return CoreQuote(s)
        End Function

        Public Function QueStr(ByVal s As String) As String
            Return CoreQuote(s)
        End Function

        Public Function Ints(ByVal x As Double) As Integer
            ' With a page size of 1 this rounds up: 3.2 gives 4, while 3.0 stays 3.
            Return CorePageCount(x, 1)
        End Function

        Public Function CeilToInt(ByVal x As Double) As Integer
            Return CorePageCount(x, 1)
        End Function

        Public Sub Open()
            ' Creates the connection object only; it opens on the first command or on
            ' ConnectionSX.
            CoreCreate()
        End Sub

        Public Sub StartTransaction()
            CoreBegin()
        End Sub

        Public Sub ConnectionSX()
            CoreOpen()
        End Sub

        ''' <summary>Commits what StartTransaction began (no caller commits), then closes.</summary>
        Public Sub Close()
            ' The commit has to run before CoreClose, since CoreClose rolls back any transaction
            ' still pending; with no transaction begun, this only closes.
            CoreCommit()
            CoreClose()
        End Sub

        Public Function get_Reader(ByVal sql As String) As SqlClient.SqlDataReader
            ' The reader stays readable only until the next command on this object, which closes
            ' it.
            Return CoreReader(sql)
        End Function

        Public Function ExecuteReader(ByVal sql As String) As SqlClient.SqlDataReader
            Return CoreReader(sql)
        End Function

        Public Function Gds(ByVal sql As String) As DataSet
            Return CoreDataSet(sql)
        End Function

        Public Function Query(ByVal sql As String) As DataSet
            Return CoreDataSet(sql)
        End Function

        Public Function Exec_SqlOrOledbCommand(ByVal sql As String) As Integer
            Return CoreNonQuery(sql)
        End Function

        Public Function SqlPaging(ByVal table As String, ByVal where As String, ByVal key As String, ByVal pageSize As Integer, ByVal pageNo As Integer) As String
            ' Only builds the SQL text; where is inserted after " where " as written, and rows
            ' come ordered by key descending.
            Return CorePageSql(table, where, key, pageSize, pageNo)
        End Function

        Public Function SqlPage(ByVal table As String, ByVal where As String, ByVal key As String, ByVal pageSize As Integer, ByVal pageNo As Integer) As String
            Return CorePageSql(table, where, key, pageSize, pageNo)
        End Function

        Public Sub AdminOPlog(ByVal user As String, ByVal softCode As String, ByVal mark As String)
            CoreAdminLog(user, softCode, mark)
        End Sub

        Public Sub Alert(ByVal page As Page, ByVal message As String)
            CoreAlert(page, message)
        End Sub

        Public Sub Reload(ByVal page As Page)
            CoreReload(page)
        End Sub
    End Class
End Namespace
