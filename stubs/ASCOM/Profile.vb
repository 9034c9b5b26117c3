' Stand-in for the ASCOM Platform: the profile store. Each driver's values live in one text file,
' <ApplicationData>/ASCOM/Profile/<DeviceType>/<driver id>.txt, a "name<TAB>value" line each, so
' they survive from one process to the next. The line with an empty name holds the description
' that Register wrote.
Namespace ASCOM.Utilities
    Public Class Profile
        Implements IDisposable
        Public Property DeviceType As String = ""

        Private Function StoreFile(ByVal driverId As String) As String
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                                "ASCOM", "Profile", DeviceType, driverId & ".txt")
        End Function

        Private Function Load(ByVal driverId As String) As Dictionary(Of String, String)
            Dim values As New Dictionary(Of String, String)
            If File.Exists(StoreFile(driverId)) Then
                For Each line As String In File.ReadAllLines(StoreFile(driverId))
                    Dim cut As Integer = line.IndexOf(vbTab)
                    If cut >= 0 Then values(line.Substring(0, cut)) = line.Substring(cut + 1)
                Next
            End If
            Return values
        End Function

        Private Sub Save(ByVal driverId As String, ByVal values As Dictionary(Of String, String))
            Directory.CreateDirectory(Path.GetDirectoryName(StoreFile(driverId)))
            File.WriteAllLines(StoreFile(driverId), values.Select(Function(v) v.Key & vbTab & v.Value))
        End Sub

        Public Function IsRegistered(ByVal driverId As String) As Boolean
            Return Load(driverId).ContainsKey("")
        End Function

        Public Sub Register(ByVal driverId As String, ByVal description As String)
            WriteValue(driverId, "", description)
        End Sub

        Public Sub Unregister(ByVal driverId As String)
            File.Delete(StoreFile(driverId))
        End Sub

        Public Function GetValue(ByVal driverId As String, ByVal name As String, ByVal subKey As String, ByVal defaultValue As String) As String
            Dim value As String = Nothing
            ' The driver reads only its own key (subKey is always empty).
            If Load(driverId).TryGetValue(name, value) Then Return value
            Return defaultValue
        End Function

        Public Sub WriteValue(ByVal driverId As String, ByVal name As String, ByVal value As String)
            Dim values As Dictionary(Of String, String) = Load(driverId)
            values(name) = value
            Save(driverId, values)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
