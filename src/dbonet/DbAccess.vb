Namespace dbonet
    ''' <summary>The names its pages call for the operations of DbCore.</summary>
    Public Class DbAccess
        Inherits DbCore

    End Class
End Namespace
