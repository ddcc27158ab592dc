Namespace dbonet
    ''' <summary>The names its pages call for the operations of DbCore.</summary>
    Public Class ClDbo
        Inherits DbCore

        ''' <summary>
        ''' GetAuthority returns CoreAdminLogin's result and GetLevel returns CoreIsAdmin's result.
        ''' The pages in this document treat level 1 as unrestricted.
        ''' </summary>
        Public Function GetAuthority(ByVal page As Page) As String
            Return CoreAdminLogin(page)
        End Function

        Public Function GetLevel() As Integer
            Return CoreIsAdmin()
        End Function

        ''' <summary>
        ''' The rights check on a software code is passed to CoreMaySoft, the same check that
        ''' RjQuanxian and PridebexClientCheckpower call in CommonClass.
        ''' </summary>
        Public Function checkAuthority(ByVal softCode As String) As Boolean
            Return CoreMaySoft(softCode)
        End Function

        ''' <summary>
        ''' GetStringNumber returns CoreQuote of the text, the same call that CheckSql makes.
        ''' </summary>
        Public Function GetStringNumber(ByVal s As String) As String
            Return CoreQuote(s)
        End Function

        Public Function isNumeric(ByVal s As String) As Boolean
            Return CoreIsNumber(s)
        End Function

        Public Sub MsgBox(ByVal page As Page, ByVal message As String)
            CoreAlert(page, message)
        End Sub

        ''' <summary>
        ''' ModeOpen calls CoreCreate and ConOpen calls CoreOpen, in the same create-then-open order
        ''' the pages use.
        ''' </summary>
        Public Sub ModeOpen()
            CoreCreate()
        End Sub

        Public Sub ConOpen()
            CoreOpen()
        End Sub

        Public Function GetDataSet(ByVal sql As String) As DataSet
            Return CoreDataSet(sql)
        End Function

        Public Function GetRow(ByVal sql As String) As Boolean
            Return CoreExists(sql)
        End Function

        Public Function SqlExecuteNum(ByVal sql As String) As Integer
            Return CoreNonQuery(sql)
        End Function

        Public Sub MyLog(ByVal user As String, ByVal softCode As String, ByVal mark As String)
            CoreAdminLog(user, softCode, mark)
        End Sub

        ''' <summary>
        ''' ModeClose closes the reader through CoreCloseReader, while ConClose closes the
        ''' connection through CoreClose.
        ''' </summary>
        Public Sub ModeClose()
            CoreCloseReader()
        End Sub

        Public Sub ConClose()
            CoreClose()
        End Sub
    End Class
End Namespace
