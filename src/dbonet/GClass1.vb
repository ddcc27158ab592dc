Namespace dbonet
    ''' <summary>The names its pages call for the operations of DbCore.</summary>
    Public Class GClass1
        Inherits DbCore

    End Class
End Namespace
