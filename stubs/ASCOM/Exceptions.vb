' Stand-in for the ASCOM Platform: the exceptions that src/Switch.vb throws.
Namespace ASCOM
    ''' <summary>
    ''' These four derive from Exception. ASCOM's own exceptions derive from DriverException and
    ''' carry an error number.
    ''' </summary>
    Public Class ActionNotImplementedException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class MethodNotImplementedException
        Inherits Exception
        Public Sub New(ByVal method As String)
            MyBase.New(method & " is not implemented")
        End Sub
    End Class

    Public Class InvalidValueException
        Inherits Exception
        Public Sub New(ByVal propertyOrMethod As String, ByVal value As String, ByVal range As String)
            MyBase.New(propertyOrMethod & ": value " & value & " is outside the range " & range)
        End Sub
    End Class

    Public Class NotConnectedException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message & ": not connected")
        End Sub
    End Class
End Namespace
