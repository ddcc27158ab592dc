Namespace dbonet
    ''' <summary>The names its pages call for the operations of DbCore.</summary>
    Public Class GClass
        Inherits DbCore

        Public Function GetWebConfig(ByVal key As String) As String
            Return CoreSetting(key)
        End Function

        Public Function GetLoginID(ByVal page As Page) As String
            Return CoreAgentLogin(page)
        End Function

        Public Function GetQxRjNow() As String
            ' Joins the entries of CoreSoftList with a comma and a space: a list of "A" and "B"
            ' gives "A, B", a single entry comes back unchanged, and an empty list gives an empty
            ' string.
            Return String.Join(", ", CoreSoftList().ToArray())
        End Function

        Public Function GetPageCount(ByVal x As Double) As Integer
            ' The second argument of CorePageCount is fixed at 1, so callers cannot choose it
            ' through this method.
            Return CorePageCount(x, 1)
        End Function

        Public Function EncodeSQL(ByVal s As String) As String
            Return CoreQuote(s)
        End Function

        Public Function GetPageSQL(ByVal table As String, ByVal where As String, ByVal key As String, ByVal pageSize As Integer, ByVal pageNo As Integer, ByVal orderBy As String) As String
            ' Every argument goes through in order, orderBy included; GFunction.GetTablePage makes
            ' the same call without an order-by argument.
            Return CorePageSql(table, where, key, pageSize, pageNo, orderBy)
        End Function

        Public Sub Clear()
            ' Despite its name, it calls CoreCreate, the same call that DbConn and InitConnection
            ' make in the other two classes.
            CoreCreate()
        End Sub

        Public Sub Open()
            CoreOpen()
        End Sub

        Public Function Getrs(ByVal sql As String) As SqlClient.SqlDataReader
            Return CoreReader(sql)
        End Function

        Public Function GetDS(ByVal sql As String) As DataSet
            Return CoreDataSet(sql)
        End Function

        Public Function Execute(ByVal sql As String) As Integer
            Return CoreNonQuery(sql)
        End Function

        Public Sub Close()
            CoreClose()
        End Sub

        Public Sub LogSave(ByVal user As String, ByVal softCode As String, ByVal mark As String)
            CoreAdminLog(user, softCode, mark)
        End Sub

        Public Sub MsgTop(ByVal page As Page, ByVal message As String)
            CoreAlert(page, message)
        End Sub

        Public Sub Redirect(ByVal page As Page)
            ' Only the page is forwarded to CoreReload; no target URL is passed.
            CoreReload(page)
        End Sub
    End Class
End Namespace
