Namespace dbonet
    ''' <summary>The names its pages call for the operations of DbCore.</summary>
    Public Class DBClass
        Inherits DbCore

        ''' <summary>
        ''' f_user returns CoreAdminLogin and f_dljb returns CoreIsAdmin, the same login and level
        ''' that CommonClass serves under other names.
        ''' </summary>
        Public Function f_user(ByVal page As Page) As String
            Return CoreAdminLogin(page)
        End Function

        Public Function f_dljb() As Integer
            Return CoreIsAdmin()
        End Function

        ''' <summary>
        ''' f_wid reads the account's g_id through CoreField, the accessor CanAddAgent in
        ''' CommonClass uses for g_tjzd.
        ''' </summary>
        Public Function f_wid() As String
            Return CoreField("g_id")
        End Function

        Public Function inputtext(ByVal s As String) As String
            Return CoreQuote(s)
        End Function

        Public Function is_int(ByVal s As String) As Boolean
            Return CoreIsNumber(s)
        End Function

        Public Sub msgbox(ByVal page As Page, ByVal message As String)
            CoreAlert(page, message)
        End Sub

        ''' <summary>
        ''' The order is xconn (CoreCreate), then ResetIt (CoreOpen), then queries.
        ''' </summary>
        Public Sub xconn()
            CoreCreate()
        End Sub

        Public Sub ResetIt()
            CoreOpen()
        End Sub

        Public Function ReadDB(ByVal sql As String) As SqlClient.SqlDataReader
            Return CoreReader(sql)
        End Function

        Public Function yesrec(ByVal sql As String) As Boolean
            Return CoreExists(sql)
        End Function

        Public Function f_md5(ByVal s As String) As String
            Return CoreMD5(s)
        End Function

        Public Function RunSql(ByVal sql As String) As Integer
            Return CoreNonQuery(sql)
        End Function

        Public Sub logwrite(ByVal user As String, ByVal softCode As String, ByVal mark As String)
            CoreAdminLog(user, softCode, mark)
        End Sub

        ''' <summary>
        ''' exit0 closes the reader through CoreCloseReader, while ExitDBNet closes the connection
        ''' through CoreClose.
        ''' </summary>
        Public Sub exit0()
            CoreCloseReader()
        End Sub

        Public Sub ExitDBNet()
            CoreClose()
        End Sub
    End Class
End Namespace
