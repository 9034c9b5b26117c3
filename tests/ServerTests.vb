''' <summary>
''' Starts the Astrometry.net stand-in (stubs/AstrometryNetServer) on a free loopback port, with
''' the API key "testkey".
''' </summary>
Public Class ServerFixture
    Implements IDisposable
    ''' <summary>
    ''' The port is found by binding a listener to port 0, so the system picks a free loopback port,
    ''' and then releasing it for the server to take.
    ''' </summary>
    Public ReadOnly Port As Integer
    Private server As Process

    Public Sub New()
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Start()
    End Sub

    ''' <summary>
    ''' Starts the server anew, so that it knows no session or submission.
    ''' </summary>
    Public Sub Start()
        Dispose()
        server = Process.Start(New ProcessStartInfo("mono", $"""{ServerTests.Here("AstrometryNetServer.exe")}"" {Port} testkey") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        ' The server prints one line once its listener has started, so reading it waits until
        ' requests can be taken. A null line means its output ended before that.
        If server.StandardOutput.ReadLine() Is Nothing Then Throw New InvalidOperationException("The stand-in server did not start")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If server IsNot Nothing AndAlso Not server.HasExited Then server.Kill()
        If server IsNot Nothing Then server.WaitForExit()
    End Sub
End Class

''' <summary>
''' SEND, STAT, GETR and ABOR through the driver, against the stand-in server.
''' </summary>
Public Class ServerTests
    Implements IClassFixture(Of ServerFixture)
    ''' <summary>
    ''' One ServerFixture serves every test in this class, so each test may meet a server that
    ''' earlier tests used or restarted.
    ''' </summary>
    Private ReadOnly fixture As ServerFixture
    Private ReadOnly url As String

    Public Sub New(ByVal fixture As ServerFixture)
        Me.fixture = fixture
        url = "http://127.0.0.1:" & fixture.Port
    End Sub

    Friend Shared Function Here(ByVal name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name)
    End Function

    Private Function Connect(Optional ByVal key As String = "testkey") As Switch
        Dim driver As Switch = DriverTests.Connect()
        driver.Action("AstrometryNet:DATA", key & "|" & url & "|30|2|2")
        Return driver
    End Function

    ''' <summary>
    ''' Asks STAT until the answer is no longer ENROUTE (two minutes at most).
    ''' </summary>
    Private Shared Function Stat(ByVal driver As Switch) As String
        ' Polls every 500 ms for at most 240 tries, so it gives up after about 120 seconds and
        ' returns the last answer, ENROUTE included.
        Dim answer As String = driver.Action("AstrometryNet:STAT", "")
        For tries As Integer = 1 To 240
            If Not answer.StartsWith("ENROUTE") Then Exit For
            Threading.Thread.Sleep(500)
            answer = driver.Action("AstrometryNet:STAT", "")
        Next
        Return answer
    End Function

    <Fact>
    Public Sub SendUploadsAnImageAndRefusesAWrongExtension()
        Dim driver As Switch = Connect()
        Dim first As String = driver.Action("AstrometryNet:SEND", Here("data/pleiades.jpg"))
        Assert.Matches("^[0-9a-f]{32}\|[0-9]+$", first)
        Dim text As String = Path.ChangeExtension(Path.GetTempFileName(), "txt")
        File.WriteAllText(text, "no image")
        ' A file ending in .txt is refused with ERA001.
        Assert.Equal("ERA001", driver.Action("AstrometryNet:SEND", text))
        Dim again As String = driver.Action("AstrometryNet:SEND", Here("data/pleiades.jpg"))
        ' The second SEND keeps the same session but gets a new submission id.
        Assert.Equal(first.Split("|"c)(0), again.Split("|"c)(0))
        Assert.NotEqual(first, again)
        fixture.Start()
        ' After the restart the old session is unknown, so SEND answers ERA005. The next SEND
        ' succeeds, so the driver does not reuse the refused session.
        Assert.Equal("ERA005", driver.Action("AstrometryNet:SEND", Here("data/pleiades.jpg")))
        Assert.Matches("^[0-9a-f]{32}\|[0-9]+$", driver.Action("AstrometryNet:SEND", Here("data/pleiades.jpg")))
    End Sub

    <Fact>
    Public Sub SendWithARefusedApiKeyAnswersEra003()
        Assert.StartsWith("ERA003|", Connect("wrongkey").Action("AstrometryNet:SEND", Here("data/pleiades.jpg")))
    End Sub

    <Fact>
    Public Sub StatSolvesAStarFieldAndGetrGivesItsUrls()
        Dim driver As Switch = Connect()
        driver.Action("AstrometryNet:SEND", Here("data/pleiades.jpg"))
        ' The URLs are built on the solver URL given by DATA, and the job id in them has six
        ' digits.
        Dim solved As Match = Regex.Match(Stat(driver), "^SOLVED\|" & url & "/wcs_file/([0-9]{6})\|n/a\|n/a$")
        Assert.True(solved.Success)
        Dim job As String = solved.Groups(1).Value
        Assert.Equal(url & "/wcs_file/" & job, driver.Action("AstrometryNet:GETR", "1"))
        Assert.Equal(url & "/annotated_full/" & job, driver.Action("AstrometryNet:GETR", "2"))
        ' GETR 1 gives the WCS file URL, 2 gives the annotated image URL, and any other number
        ' gives this error text.
        Assert.Equal("erreur AstrometryNet:GETR 3", driver.Action("AstrometryNet:GETR", "3"))
    End Sub

    <Fact>
    Public Sub StatOfAnImageWithoutStarsEndsFailed()
        Dim driver As Switch = Connect()
        driver.Action("AstrometryNet:SEND", Here("data/blank.png"))
        Assert.Equal("FAILED", Stat(driver))
    End Sub

    <Fact>
    Public Sub StatOfASubmissionTheServerDoesNotKnowAnswersErr01()
        Dim driver As Switch = Connect()
        driver.Action("AstrometryNet:SEND", Here("data/blank.png"))
        fixture.Start()
        ' The restarted server does not know the submission and answers an error, which STAT turns
        ' into ERR01 followed by more text.
        Assert.StartsWith("ERR01|", driver.Action("AstrometryNet:STAT", ""))
    End Sub

    <Fact>
    Public Sub AborAsksTheServerToCancelAndALaterSendLogsInAgain()
        Dim driver As Switch = Connect()
        driver.Action("AstrometryNet:SEND", Here("data/pleiades.jpg"))
        Assert.Equal("ABORT Requested", driver.Action("AstrometryNet:ABOR", ""))
        Assert.Equal("FAILED", Stat(driver))
        Assert.Matches("^[0-9a-f]{32}\|[0-9]+$", driver.Action("AstrometryNet:SEND", Here("data/pleiades.jpg")))
    End Sub
End Class
