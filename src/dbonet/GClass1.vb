Namespace dbonet
    ''' <summary>The names its pages call for the operations of DbCore.</summary>
    Public Class GClass1
        Inherits DbCore

        '---- the client API's names (UserApi)

        '---- the console pages' names

    End Class
End Namespace
