Namespace dbonet
    ''' <summary>The names its pages call for the operations of DbCore.</summary>
    Public Class GFunction
        Inherits DbCore

        Public Function GetAppSetting(ByVal key As String) As String
            Return CoreSetting(key)
        End Function

        Public Function Login_Compartence(ByVal page As Page) As String
            Return CoreAgentLogin(page)
        End Function

        Public Function Login_sxrjlb() As String
            ' This is the same join as GClass.GetQxRjNow: the entries of CoreSoftList are
            ' separated by ", ", and an empty list gives an empty string.
            Return String.Join(", ", CoreSoftList().ToArray())
        End Function

        Public Function ZheZheng(ByVal x As Double) As Integer
            ' The second argument to CorePageCount is fixed at 1.
            Return CorePageCount(x, 1)
        End Function

        Public Function Pikstr(ByVal s As String) As String
            Return CoreQuote(s)
        End Function

        Public Sub DbConn()
            ' DbConn only calls CoreCreate; OpenDB is the separate call that reaches CoreOpen.
            CoreCreate()
        End Sub

        Public Sub OpenDB()
            CoreOpen()
        End Sub

        Public Function ExeReader(ByVal sql As String) As SqlClient.SqlDataReader
            Return CoreReader(sql)
        End Function

        Public Function ExeDataSet(ByVal sql As String) As DataSet
            Return CoreDataSet(sql)
        End Function

        Public Function GetTablePage(ByVal table As String, ByVal where As String, ByVal key As String, ByVal pageSize As Integer, ByVal pageNo As Integer) As String
            ' CorePageSql is reached with five arguments and no order-by, unlike
            ' GClass.GetPageSQL, which passes one.
            Return CorePageSql(table, where, key, pageSize, pageNo)
        End Function

        Public Function ExeScalar(ByVal sql As String) As Boolean
            ' Whatever the name suggests, this returns the Boolean from CoreExists, not a scalar
            ' value.
            Return CoreExists(sql)
        End Function

        Public Function ExeNonQuery(ByVal sql As String) As Integer
            Return CoreNonQuery(sql)
        End Function

        Public Sub CloseRs()
            ' Of the three wrapper classes, this is the only method that calls CoreCloseReader;
            ' CloseDB calls CoreClose instead.
            CoreCloseReader()
        End Sub

        Public Sub CloseDB()
            CoreClose()
        End Sub

        Public Sub WriteJilu(ByVal user As String, ByVal softCode As String, ByVal mark As String)
            ' Arguments go in the order user, softCode, mark, the same order as GClass.LogSave and
            ' iface.AddBeizhu.
            CoreAdminLog(user, softCode, mark)
        End Sub

        Public Sub showmsg(ByVal page As Page, ByVal message As String)
            CoreAlert(page, message)
        End Sub
    End Class
End Namespace
