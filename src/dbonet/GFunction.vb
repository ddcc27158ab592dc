Namespace dbonet
    ''' <summary>The names its pages call for the operations of DbCore.</summary>
    Public Class GFunction
        Inherits DbCore

    End Class
End Namespace
