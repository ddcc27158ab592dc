Namespace dbonet
    ''' <summary>The names its pages call for the operations of DbCore.</summary>
    Public Class DBClass
        Inherits DbCore

    End Class
End Namespace
