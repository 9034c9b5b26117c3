''' <summary>
''' Stand-in for the Astrometry.net web API, for the driver's tests and example. Run as
''' "AstrometryNetServer.exe PORT APIKEY": it listens on http://127.0.0.1:PORT/ and answers only
''' the calls that the driver makes (login, upload, submission and job status, cancel), in the
''' JSON shapes that src/Defclass.vb reads. Each upload is handed to Debian's solve-field, so a
''' job succeeds or fails on what the image holds.
''' </summary>
Module Server
    Private Class Job
        Public Solver As Process
        Public SolvedFile As String
        Public Cancelled As Boolean
    End Class

    Private apiKey As String
    Private ReadOnly sessions As New HashSet(Of String)
    Private ReadOnly submissions As New Dictionary(Of String, List(Of Integer))
    Private ReadOnly jobs As New Dictionary(Of String, Job)
    Private ReadOnly json As New JavaScriptSerializer()
    Private ReadOnly uploads As String = Path.Combine(Path.GetTempPath(), "AstrometryNetServer." & Process.GetCurrentProcess().Id)

    Sub Main(ByVal args As String())
        apiKey = args(1)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Listening on http://127.0.0.1:" & args(0) & "/")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim answer As Dictionary(Of String, Object)
            Try
                answer = Reply(context.Request)
            Catch ex As Exception
                answer = Failure(ex.Message)
            End Try
            If answer Is Nothing Then
                context.Response.StatusCode = 404
            Else
                Dim body As Byte() = Encoding.UTF8.GetBytes(json.Serialize(answer))
                context.Response.ContentType = "application/json"
                context.Response.OutputStream.Write(body, 0, body.Length)
            End If
            context.Response.Close()
        Loop
    End Sub

    Private Function Failure(ByVal message As String) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"status", "error"}, {"error_message", message}}
    End Function

    Private Function Success(ByVal name As String, ByVal value As Object) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"status", "success"}, {name, value}}
    End Function

    Private Function Reply(ByVal request As HttpListenerRequest) As Dictionary(Of String, Object)
        Dim body As Byte()
        Using buffer As New MemoryStream()
            request.InputStream.CopyTo(buffer)
            body = buffer.ToArray()
        End Using
        Dim route As String() = request.Url.AbsolutePath.Trim("/"c).Split("/"c)
        Select Case String.Join("/", route.Take(2))
            Case "api/login"
                Dim form As Dictionary(Of String, Object) = FormJson(body)
                If CStr(form("apikey")) <> apiKey Then Return Failure("bad apikey")
                Dim session As String = Guid.NewGuid().ToString("N")
                sessions.Add(session)
                Return Success("session", session)
            Case "api/upload"
                Return Upload(request.ContentType, body)
            Case "api/submissions"
                If Not submissions.ContainsKey(route(2)) Then Return Failure("no submission " & route(2))
                Return New Dictionary(Of String, Object) From {{"jobs", submissions(route(2))}}
            Case "api/jobs"
                If Not jobs.ContainsKey(route(2)) Then Return Failure("no job " & route(2))
                Return New Dictionary(Of String, Object) From {{"status", JobStatus(jobs(route(2)))}}
            Case "api/cancel"
                For Each running As Job In jobs.Values.Where(Function(j) Not j.Solver.HasExited)
                    running.Cancelled = True
                    ' solve-field runs in a process group of its own (setsid), so this ends it
                    ' and the engine it started.
                    Process.Start("kill", "-s KILL -- -" & running.Solver.Id).WaitForExit()
                Next
                Return New Dictionary(Of String, Object) From {{"status", "success"}}
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the request-json field of a form body.
    ''' </summary>
    Private Function FormJson(ByVal body As Byte()) As Dictionary(Of String, Object)
        Dim form As Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(Encoding.UTF8.GetString(body))
        Return json.Deserialize(Of Dictionary(Of String, Object))(form("request-json"))
    End Function

    Private Function JobStatus(ByVal job As Job) As String
        If Not job.Solver.HasExited Then Return "solving"
        Return If(Not job.Cancelled AndAlso File.Exists(job.SolvedFile), "success", "failure")
    End Function

    ''' <summary>
    ''' Takes a multipart upload (parts request-json and file), stores the file, makes a
    ''' submission with one job and starts solve-field on it.
    ''' </summary>
    Private Function Upload(ByVal contentType As String, ByVal body As Byte()) As Dictionary(Of String, Object)
        ' Latin-1 maps each byte to one character, so the parts can be cut as text and the file
        ' turned back into the same bytes.
        Dim latin1 As Encoding = Encoding.GetEncoding(28591)
        Dim boundary As String = Regex.Match(contentType, "boundary=(.+)$").Groups(1).Value
        Dim options As Dictionary(Of String, Object) = Nothing
        Dim fileName As String = Nothing
        Dim fileBytes As Byte() = Nothing
        For Each part As String In latin1.GetString(body).Split({"--" & boundary}, StringSplitOptions.None)
            Dim headerEnd As Integer = part.IndexOf(vbCrLf & vbCrLf)
            If headerEnd < 0 Then Continue For
            Dim header As String = part.Substring(0, headerEnd)
            Dim content As String = part.Substring(headerEnd + 4)
            If content.EndsWith(vbCrLf) Then content = content.Substring(0, content.Length - 2)
            Select Case Regex.Match(header, "[; ]name=""([^""]*)""", RegexOptions.IgnoreCase).Groups(1).Value
                Case "request-json"
                    options = json.Deserialize(Of Dictionary(Of String, Object))(Encoding.UTF8.GetString(latin1.GetBytes(content)))
                Case "file"
                    fileName = Path.GetFileName(Regex.Match(header, "filename=""([^""]*)""", RegexOptions.IgnoreCase).Groups(1).Value)
                    fileBytes = latin1.GetBytes(content)
            End Select
        Next
        If options Is Nothing OrElse Not options.ContainsKey("session") OrElse Not sessions.Contains(CStr(options("session"))) Then
            Return Failure("no session")
        End If
        If fileBytes Is Nothing OrElse fileName = "" Then Return Failure("no file")

        Dim subid As String = (submissions.Count + 1).ToString()
        Dim jobid As String = (jobs.Count + 1).ToString()
        Dim folder As String = Path.Combine(uploads, subid)
        Directory.CreateDirectory(folder)
        File.WriteAllBytes(Path.Combine(folder, fileName), fileBytes)
        submissions(subid) = New List(Of Integer)

        Dim arguments As String = "solve-field --overwrite --no-plots --dir """ & folder & """"
        If options.ContainsKey("positional_error") Then
            arguments &= " --pixel-error " & Convert.ToString(options("positional_error"), Globalization.CultureInfo.InvariantCulture)
        End If
        If options.ContainsKey("crpix_center") AndAlso CStr(options("crpix_center")).ToLower() = "true" Then
            arguments &= " --crpix-center"
        End If
        Dim solver As New ProcessStartInfo("setsid", arguments & " """ & fileName & """") With {
            .WorkingDirectory = folder, .UseShellExecute = False,
            .RedirectStandardOutput = True, .RedirectStandardError = True}
        Dim job As New Job With {.Solver = Process.Start(solver),
            .SolvedFile = Path.Combine(folder, Path.GetFileNameWithoutExtension(fileName) & ".solved")}
        ' The solver's output is read and dropped, so that a full pipe never stops it.
        job.Solver.BeginOutputReadLine()
        job.Solver.BeginErrorReadLine()
        jobs(jobid) = job
        submissions(subid).Add(CInt(jobid))
        Return Success("subid", CInt(subid))
    End Function
End Module
