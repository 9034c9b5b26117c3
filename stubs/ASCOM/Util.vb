' Stand-in for the ASCOM Platform: the helper objects that src/Switch.vb creates and disposes.
Namespace ASCOM.Utilities
    Public Class Util
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace ASCOM.Astrometry.AstroUtils
    Public Class AstroUtils
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
