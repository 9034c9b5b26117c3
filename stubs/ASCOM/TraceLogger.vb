' Stand-in for the ASCOM Platform: a trace log that writes its lines to a file while Enabled,
' under ~/ASCOM/Logs yyyy-MM-dd/ (the file is named after the log type when no name is given).
Namespace ASCOM.Utilities
    Public Class TraceLogger
        Implements IDisposable
        Private ReadOnly logName As String
        Private writer As StreamWriter
        Public Property Enabled As Boolean

        Public Sub New(ByVal logFileName As String, ByVal logFileType As String)
            logName = If(logFileName <> "", logFileName, Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.Personal), "ASCOM",
                "Logs " & Date.Now.ToString("yyyy-MM-dd"), "ASCOM." & logFileType & "." & Date.Now.ToString("HHmmss.fff") & ".txt"))
        End Sub

        Public Sub LogMessage(ByVal identifier As String, ByVal message As String)
            If Not Enabled Then Return
            If writer Is Nothing Then
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(logName)))
                writer = New StreamWriter(logName, True) With {.AutoFlush = True}
            End If
            writer.WriteLine(Date.Now.ToString("HH:mm:ss.fff") & " " & identifier.PadRight(25) & " " & message)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If writer IsNot Nothing Then writer.Dispose()
            writer = Nothing
        End Sub
    End Class
End Namespace
