Namespace dbonet
    ''' <summary>The names its pages call for the operations of DbCore.</summary>
    Public Class iface
        Inherits DbCore

        Public Function GetMyname(ByVal page As Page) As String
            ' This calls CoreAdminLogin, while the login getters of GClass and GFunction call
            ' CoreAgentLogin.
            Return CoreAdminLogin(page)
        End Function

        Public Function myRemark() As Integer
            Return CoreIsAdmin()
        End Function

        Public Function SqlRjlist(ByVal column As String, ByVal softCode As String) As String
            Return CoreSoftWhere(column, softCode)
        End Function

        Public Function PanduanRjist(ByVal softCode As String) As Boolean
            Return CoreMaySoft(softCode)
        End Function

        Public Function SqlString(ByVal s As String) As String
            ' This is the same CoreQuote call as GClass.EncodeSQL and GFunction.Pikstr.
            Return CoreQuote(s)
        End Function

        Public Function IsNumber(ByVal s As String) As Boolean
            Return CoreIsNumber(s)
        End Function

        Public Sub JsAlert(ByVal page As Page, ByVal message As String)
            CoreAlert(page, message)
        End Sub

        Public Sub InitConnection()
            CoreCreate()
        End Sub

        Public Sub OpenConnection()
            CoreOpen()
        End Sub

        Public Function ExecuteReader(ByVal sql As String) As SqlClient.SqlDataReader
            Return CoreReader(sql)
        End Function

        Public Sub CloseConnection()
            CoreClose()
        End Sub

        Public Function GetDataSet(ByVal sql As String) As DataSet
            Return CoreDataSet(sql)
        End Function

        Public Function OpenString(ByVal key As String) As String
            Return CoreSetting(key)
        End Function

        ''' <summary>The text of an HTTP GET (charset "" = UTF-8); "" when the service can't be reached.</summary>
        Public Function WebClient(ByVal url As String, ByVal charset As String) As String
            Try
                ' A new System.Net.WebClient is created for each call, and Using disposes of it
                ' even when the download throws.
                Using wc As New System.Net.WebClient
                    ' An empty charset selects UTF-8. Any other name goes to Encoding.GetEncoding,
                    ' which throws for an unknown name, so a bad charset also ends in the empty
                    ' string returned below.
                    wc.Encoding = If(charset = "", Encoding.UTF8, Encoding.GetEncoding(charset))
                    Return wc.DownloadString(url)
                End Using
            Catch ex As Exception
                ' Every exception ends as an empty string, whether it comes from a bad URL, a bad
                ' charset or a network failure, so callers cannot tell a failure from an empty
                ' response body.
                Return ""
            End Try
        End Function

        Public Function IsExists(ByVal sql As String) As Boolean
            ' IsExists and GFunction.ExeScalar both reach CoreExists.
            Return CoreExists(sql)
        End Function

        Public Sub Qian()
            ' Qian, Jia and Sqlstr are the only wrappers, in any of the three classes, of
            ' CoreSetClear, CoreSetAdd and CoreSetText.
            CoreSetClear()
        End Sub

        Public Sub Jia(ByVal column As String, ByVal value As String)
            CoreSetAdd(column, value)
        End Sub

        Public Function Sqlstr() As String
            Return CoreSetText()
        End Function

        Public Function ExecuteNonQuery(ByVal sql As String) As Integer
            Return CoreNonQuery(sql)
        End Function

        Public Sub AddBeizhu(ByVal user As String, ByVal softCode As String, ByVal mark As String)
            CoreAdminLog(user, softCode, mark)
        End Sub
    End Class
End Namespace
