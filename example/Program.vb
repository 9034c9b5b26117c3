''' <summary>
''' Does an ASCOM client's part: creates the driver, then either opens its setup dialog
''' (Example.exe SETUP) or connects and runs each "VERB PARAMETERS" pair through Action.
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim driver As New Switch()
        If args.Length = 1 AndAlso args(0) = "SETUP" Then
            driver.SetupDialog()
        Else
            driver.Connected = True
            Console.WriteLine("Name: " & driver.Name)
            Console.WriteLine("Description: " & driver.Description)
            Console.WriteLine("DriverVersion: " & driver.DriverVersion)
            For i As Integer = 0 To args.Length - 2 Step 2
                Console.WriteLine(args(i) & ": " & Ask(driver, args(i), args(i + 1)))
            Next
            driver.Connected = False
        End If
        driver.Dispose()
    End Sub

    ''' <summary>
    ''' Calls one verb; STAT is asked again each second (ten minutes at most) while it answers
    ''' ENROUTE.
    ''' </summary>
    Private Function Ask(ByVal driver As Switch, ByVal verb As String, ByVal parameters As String) As String
        Try
            Dim answer As String = driver.Action("AstrometryNet:" & verb, parameters)
            For tries As Integer = 1 To 600
                If verb <> "STAT" OrElse Not answer.StartsWith("ENROUTE") Then Exit For
                Thread.Sleep(1000)
                answer = driver.Action("AstrometryNet:" & verb, parameters)
            Next
            Return answer
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Module
