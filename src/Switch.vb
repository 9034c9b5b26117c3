' Implements an ASCOM Switch driver that exposes no switches and instead uses Action verbs to
' drive a plate-solving web service through the astrometry.net HTTP API. DATA stores the API key
' and solver settings, SEND logs in and uploads an image, STAT polls the submission and its job,
' GETR builds result URLs and ABOR cancels. Settings, session and job id live in shared fields and
' are persisted in the ASCOM Profile. A client must set Connected before any Action, run SEND
' before STAT, and run STAT before GETR. Each HTTP helper leaves the raw body in rawresp and the
' parsed reply in result, which its caller reads next.
Imports ASCOM
Imports ASCOM.Astrometry
Imports ASCOM.Astrometry.AstroUtils
Imports ASCOM.Utilities
Imports ASCOM.DeviceInterface
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Threading
Imports System.Runtime.CompilerServices
Imports System.IO
Imports System.Net

<Guid("86152803-9cd6-4faa-9a2d-c321b96d43c5")>
<ClassInterface(ClassInterfaceType.None)>
Public Class Switch
    Implements ISwitchV2

    ' The Guid attribute sets the CLSID for ASCOM.AstrometryNet.Switch
    ' The ClassInterface/None attribute prevents an empty interface called
    ' _Switch from being created and used as the [default] interface

    Friend Shared driverID As String = "ASCOM.AstrometryNet.Switch"
    ''' <summary>
    ''' Passed to Profile.Register when the assembly is COM-registered, and returned unchanged by
    ''' Description.
    ''' </summary>
    Private Shared driverDescription As String = "AstrometryNet by Ascom"
    ''' <summary>
    ''' Profile key names, each paired with a default below. ReadProfile falls back to the matching
    ''' default whenever a key is absent, and WriteProfile stores every key back under driverID.
    ''' </summary>
    Friend Shared comPortProfileName As String = "COM Port" 'Constants used for Profile persistence
    Friend Shared traceStateProfileName As String = "Trace Level"
    Friend Shared ApiKeyProfileName As String = "Api Key"
    Friend Shared AdrSolvProfileName As String = "Url Solver"
    Friend Shared ImgFldProfileName As String = "Img Field"
    Friend Shared ErrPosProfileName As String = "Err POs"
    Friend Shared ArcsecperpxProfileName As String = "Arcsecperpx"
    Friend Shared SessionProfileName As String = "Session"
    ''' <summary>
    ''' The job id is persisted under this key, so a later GETR, or a new instance, can still build
    ''' result URLs from the last job seen by STAT.
    ''' </summary>
    Friend Shared JobIdProfileName As String = "JobId"
    Friend Shared comPortDefault As String = "COM1"
    Friend Shared traceStateDefault As String = "False"
    ''' <summary>
    ''' Also serves as a marker: valid_apikey rejects a SEND while the stored ApiKey still equals
    ''' this text.
    ''' </summary>
    Friend Shared ApiKeyDefault As String = "Need Apikey"
    Friend Shared AdrSolvDefault As String = "http://nova.astrometry.net"
    Friend Shared ImgFldDefault As String = "30"
    Friend Shared ErrPosDefault As String = "2"
    Friend Shared ArcsecperpxDefault As String = "2"
    Friend Shared sessionDefault As String = ""
    Friend Shared JobIdDefault As String = ""
    ''' <summary>
    ''' Only read, written and logged; no port is opened anywhere in this class.
    ''' </summary>
    Friend Shared comPort As String
    ' Variables to hold the current values...................................
    Friend Shared traceState As Boolean
    ''' <summary>
    ''' Shared fields are common to every instance in the process. ReadProfile overwrites them from
    ''' the store at the start of the SEND, STAT, GETR and ABOR verbs.
    ''' </summary>
    Friend Shared ApiKey As String
    Friend Shared AdrSolv As String
    Friend Shared ImgFld As String
    Friend Shared ErrPos As String
    Friend Shared Arcsecperpx As String
    Friend Shared session As String = "" ' To maintain the link
    ''' <summary>
    ''' Submission id from the last successful upload. Unlike session and jobid it is not kept in
    ''' the Profile, so STAT sees it only in the process that ran SEND.
    ''' </summary>
    Friend Shared subid As String = ""
    Friend Shared jobid As String = ""
    ''' <summary>
    ''' Set by SEND from the solver address. It is not persisted, so it is False in a process that
    ''' has not run SEND.
    ''' </summary>
    Friend Shared url_is_local As Boolean = False
    Private connectedState As Boolean ' Local server's connected state
    Private utilities As Util 'Sets up local util object
    ''' <summary>
    ''' Separates fields both in DATA parameters and in the SEND, STAT and error replies; get_url
    ''' also cuts the base address at its first occurrence.
    ''' </summary>
    Public Const psep As String = "|" 'comm separator
    Public Const Current_version As String = "6.7" 'current version of drive

    Private astroUtilities As AstroUtils 'Sets up local AstroUtils object
    Friend TL As TraceLogger 'Sets up local TraceLogger object
    ''' <summary>
    ''' Largest file upload_file accepts, in bytes: 262144000 / 1048576 = 250 MiB.
    ''' </summary>
    Const taillemax As Integer = 262144000
    Dim opt As New Defclass.request_upload
    Const failed As String = "failed"
    Const success As String = "success"
    ''' <summary>
    ''' Last parsed server reply. Every HTTP helper overwrites it through deserialize_reply, so a
    ''' caller must read it before the next request.
    ''' </summary>
    Dim result As Defclass.astro_reponse
    Dim sav_result As Defclass.astro_reponse
    ''' <summary>
    ''' Copy of the last job-status reply, set by getjobstatus.
    ''' </summary>
    Dim solve_result As Defclass.astro_reponse
    Dim cali_result As Defclass.astro_reponse
    Dim anno_result As Defclass.astro_reponse
    Dim info_result As Defclass.astro_info
    Dim processing_url As Boolean = False
    Dim stop_requested As Boolean
    ''' <summary>
    ''' When True, SEND adds the fixed upload options and the positional error through
    ''' getuploadargs.
    ''' </summary>
    Dim Parameters_Enabled As Boolean = True
    Const cancelfile As String = "cancel.txt"
    Dim fnamx As String = ""
    ''' <summary>
    ''' Base address for get_url. SEND sets it from the configured solver address before any
    ''' request, and STAT, GETR and ABOR set it from the stored address.
    ''' </summary>
    Dim urlser As String = AdrSolvDefault
    Dim datajson As String = ""
    Dim status As String = ""
    ''' <summary>
    ''' Body of the last HTTP response, or the failed marker after a transport error in postjson,
    ''' which deserialize_reply turns into a failed result.
    ''' </summary>
    Dim rawresp As String = ""
    ''' <summary>
    ''' Short reason appended to ERA003 and ERA004 replies.
    ''' </summary>
    Dim errcmp As String = ""
    Dim user_img As String = ""
    Dim return_path_annotated As String = ""
    ''' <summary>
    ''' Extensions valid_path accepts, compared in lower case without the dot.
    ''' </summary>
    Dim extensions As String() = {"jpg", "png", "bmp", "ppm", "pgm", "fits"}
    ''' <summary>
    ''' Builds the instance from the Profile and starts tracing. ReadProfile runs first because it
    ''' sets traceState, which decides TL.Enabled; while TL is still Nothing, tlogprofile skips its
    ''' logging instead of failing.
    ''' </summary>
    Public Sub New()

        ReadProfile() 'Read device configuration from the ASCOM Profile store
        TL = New TraceLogger("", "AstrometryNet")
        TL.Enabled = traceState
        TL.LogMessage("Switch", "Starting initialisation")
        connectedState = False ' Initialise connected to false
        utilities = New Util() 'Initialise util object
        astroUtilities = New AstroUtils 'Initialise new astro utiliites object
        ' The session read from the Profile is discarded, so the first SEND of each new instance
        ' logs in again through valid_session.
        session = sessionDefault
        TL.LogMessage("Switch", "Completed initialisation")
        tlogprofile("INIT")

    End Sub

    '
    ' PUBLIC COM INTERFACE ISwitchV2 IMPLEMENTATION
    '

#Region "Common properties and methods"
    ''' <summary>
    ''' Displays the Setup Dialog form.
    ''' If the user clicks the OK button to dismiss the form, then
    ''' the new settings are saved, otherwise the old values are reloaded.
    ''' THIS IS THE ONLY PLACE WHERE SHOWING USER INTERFACE IS ALLOWED!
    ''' </summary>
    Public Sub SetupDialog() Implements ISwitchV2.SetupDialog
        ' consider only showing the setup dialog if not connected
        ' or call a different dialog if connected
        If Me.IsConnected Then
            ' Settings are edited only while disconnected; when connected the dialog is not shown
            ' and nothing is written.
            System.Windows.Forms.MessageBox.Show("Already connected, just press OK")
            Return
        End If
        Using F As SetupDialogForm = New SetupDialogForm()
            Dim result As System.Windows.Forms.DialogResult = F.ShowDialog()
            ' Only OK persists: WriteProfile stores the current values of the shared fields, while
            ' Cancel leaves the Profile as it was.
            If result = System.Windows.Forms.DialogResult.OK Then
                Me.WriteProfile()
            End If
        End Using
    End Sub

    Public ReadOnly Property SupportedActions() As ArrayList Implements ISwitchV2.SupportedActions
        Get
            TL.LogMessage("SupportedActions Get", "Returning empty arraylist")
            ' A new list with the same eight names is built on every call.
            Dim actions As New ArrayList()
            actions.Clear()
            actions.Add("Connected()")
            actions.Add("Action()")
            actions.Add("Description")
            actions.Add("DriverInfo")
            actions.Add("DriverVersion()")
            actions.Add("InterfaceVersion()")
            actions.Add("Name")
            actions.Add("Dispose()")
            Return actions
        End Get
    End Property

    ''' <summary>
    ''' Entry point for all solver work; the verb after the first colon of ActionName selects the
    ''' case. Service errors come back as reply codes such as ERA004 rather than as exceptions,
    ''' while an unknown verb raises ActionNotImplementedException.
    ''' </summary>
    Public Function Action(ByVal ActionName As String, ByVal ActionParameters As String) As String Implements ISwitchV2.Action
        ' Connected must have been set True first; otherwise NotConnectedException is thrown
        ' before any work.
        CheckConnected("Action")
        Dim driver As New Profile()
        driver.DeviceType = "Switch"
        ' The driver registers itself under driverID on any call where it is missing, so the
        ' Profile reads and writes below find a registered device.
        If Not driver.IsRegistered(driverID) Then
            driver.Register(driverID, "Switchtype driver for access Astrometry.net")
        End If
        ' Appending ":" guarantees at least two elements, so actionParts(1) always exists. The
        ' verb is the text after the first colon: "X:SEND" dispatches to SEND, while a name
        ' with no colon yields "" and reaches Case Else.
        Dim actionParts As String() = Split(ActionName & ":", ":")
        ' DATA parameters carry the API key, so they are masked in the trace.
        TL.LogMessage("Action recv", ActionName & psep & If(actionParts(1) = "DATA", "****", ActionParameters))
        Select Case actionParts(1)
            '*************************************'
            Case "DATA"
                tlogprofile("DATA_Before")
                Dim prms As String() = Split(ActionParameters & psep & psep & psep & psep & psep & psep, psep)
                ApiKey = prms(0)
                AdrSolv = prms(1)
                ImgFld = prms(2)
                ErrPos = prms(3)
                Arcsecperpx = prms(4)
                ' DATA does not reload the Profile first, so WriteProfile persists the new fields
                ' together with the session and jobid already held in memory.
                WriteProfile()
                Action = "OKDATA"
                Exit Select
            Case "SEND"
                ' Reloads the key and solver address stored by DATA, and the session persisted by
                ' earlier calls.
                ReadProfile()
                Action = send_to_astrometry(ActionParameters, ApiKey, AdrSolv, ImgFld, ErrPos)
                ' A successful SEND reply has the form "session|subid". send_to_astrometry has
                ' already set session and subid; an error reply is returned as it is.
                WriteProfile()
                Exit Select
            '***************************************'
            Case "STAT"
                ReadProfile()
                ' A single poll. The reply is ENROUTE1, ENROUTE2 or ERR01|message while no job id
                ' is known; ENROUTE3 or FAILED while the job runs or after it fails;
                ' SOLVED|wcs|annotated|newfits when done; or xx if the poll threw.
                Action = get_status_from_astrometry(ApiKey, AdrSolv, session)
                ' process_this_sub leaves ENROUTE and ERR codes in jobid. Clearing them keeps a
                ' non-numeric id out of the Profile and out of later GETR URLs.
                If jobid.StartsWith("E") Then
                    jobid = JobIdDefault
                End If
                ' Using disposes this Profile object at the end of the block; jobid is then
                ' written again by WriteProfile along with the other settings.
                Using driver
                    Try
                        driver.WriteValue(driverID, JobIdProfileName, jobid)
                        WriteProfile()
                    Catch ex As Exception
                        Throw New ActionNotImplementedException("Profile write error")
                    End Try
                End Using
                Exit Select
            '*************************************'
            Case "GETR"
                ReadProfile()
                ' GETR only builds a URL from the stored jobid and returns it; nothing is
                ' downloaded. For example, jobid 123 with parameter 1 gives the solver base
                ' followed by /wcs_file/123.
                urlser = AdrSolv
                Select Case ActionParameters
                    Case "1"
                        Action = get_url("/wcs_file/" & jobid)
                    Case "2"
                        Action = get_url("/annotated_full/" & jobid)
                    Case Else
                        ' Any other parameter returns an error text instead of throwing.
                        Action = "erreur " & ActionName & " " & ActionParameters
                End Select
                Exit Select
            '*************************************'
            Case "VERS"
                ' Returns the Current_version constant, which does not depend on the assembly
                ' version that DriverVersion reports.
                Action = Current_version
            Case "ABOR"
                ReadProfile()
                urlser = AdrSolv
                ' The cancel reply is not read. The stored session is cleared whatever the
                ' server answered, so the next SEND logs in again.
                postjson(get_url("/api/cancel"), "dummy")
                session = sessionDefault
                WriteProfile()
                Action = "ABORT Requested"
                Exit Select
            ' Unknown verbs, and names without a colon, end here.
            Case Else
                Throw New ActionNotImplementedException("Action " & ActionName & " is not supported by this driver")
        End Select
        driver.Dispose()
        Return Action
    End Function

    ''' <summary>
    ''' Raw commands are not supported: each Command member checks the connection and then throws
    ''' MethodNotImplementedException.
    ''' </summary>
    Public Sub CommandBlind(ByVal Command As String, Optional ByVal Raw As Boolean = False) Implements ISwitchV2.CommandBlind
        CheckConnected("CommandBlind")
        Throw New MethodNotImplementedException("CommandBlind")
    End Sub

    Public Function CommandBool(ByVal Command As String, Optional ByVal Raw As Boolean = False) As Boolean Implements ISwitchV2.CommandBool
        CheckConnected("CommandBool")
        Dim ret As String = Me.CommandString(Command, Raw)
        Throw New MethodNotImplementedException("CommandBool")
    End Function

    Public Function CommandString(ByVal Command As String, Optional ByVal Raw As Boolean = False) As String Implements ISwitchV2.CommandString
        CheckConnected("CommandString")
        ' it's a good idea to put all the low level communication with the device here,
        ' then all communication calls this function
        ' you need something to ensure that only one command is in progress at a time
        Throw New MethodNotImplementedException("CommandString")
    End Function

    ''' <summary>
    ''' Connecting only flips connectedState; no network connection or port is opened, and the
    ''' solver is contacted only inside Action.
    ''' </summary>
    Public Property Connected() As Boolean Implements ISwitchV2.Connected
        Get
            TL.LogMessage("Connected Get", IsConnected.ToString())
            Return IsConnected
        End Get
        Set(ByVal value As Boolean)
            TL.LogMessage("Connected Set", value.ToString())
            ' Setting the current value again returns without logging a state change.
            If value = IsConnected Then
                Return
            End If
            If value Then
                connectedState = True
                TL.LogMessage("Connected Set", "Connecting to port " + comPort)
            Else
                connectedState = False
                TL.LogMessage("Connected Set", "Disconnecting from port " + comPort)
            End If
        End Set
    End Property

    Public ReadOnly Property Description As String Implements ISwitchV2.Description
        Get
            ' this pattern seems to be needed to allow a public property to return a private field
            Dim d As String = driverDescription
            TL.LogMessage("Description Get", d)
            Return d
        End Get
    End Property

    Public ReadOnly Property DriverInfo As String Implements ISwitchV2.DriverInfo
        Get
            Dim m_version As Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
            Dim s_driverInfo As String = "Information about the driver itself. Version: " + m_version.Major.ToString() + "." + m_version.Minor.ToString()
            TL.LogMessage("DriverInfo Get", s_driverInfo)
            Return s_driverInfo
        End Get
    End Property

    Public ReadOnly Property DriverVersion() As String Implements ISwitchV2.DriverVersion
        Get
            ' Get our own assembly and report its version number
            TL.LogMessage("DriverVersion Get", System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(2))
            ' Version.ToString(2) keeps the first two fields, matching the numbers shown by
            ' DriverInfo.
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(2)
        End Get
    End Property

    Public ReadOnly Property InterfaceVersion() As Short Implements ISwitchV2.InterfaceVersion
        Get
            TL.LogMessage("InterfaceVersion Get", "2")
            Return CShort(2)
        End Get
    End Property

    Public ReadOnly Property Name As String Implements ISwitchV2.Name
        Get
            Dim s_name As String = "AstrometryNet"
            TL.LogMessage("Name Get", s_name)
            Return s_name
        End Get
    End Property

    ''' <summary>
    ''' Disposes TL, utilities and astroUtilities and sets them to Nothing. The instance should not
    ''' be used afterwards, since members that call TL.LogMessage directly would meet a Nothing
    ''' reference; only tlogprofile checks for it.
    ''' </summary>
    Public Sub Dispose() Implements ISwitchV2.Dispose
        ' Clean up the tracelogger and util objects
        TL.Enabled = False
        TL.Dispose()
        TL = Nothing
        utilities.Dispose()
        utilities = Nothing
        astroUtilities.Dispose()
        astroUtilities = Nothing
    End Sub

#End Region

#Region "ISwitchV2 Implementation"
    ''' <summary>
    ''' With zero switches, Validate rejects every id: id 0 fails the test 0 &gt;= 0. Each
    ''' per-switch member below therefore throws InvalidValueException, with the range text "0 to
    ''' -1", before its own body runs.
    ''' </summary>
    Private numSwitches As Short = 0

    ''' <summary>
    ''' Reports numSwitches, which is never changed from 0, so clients see a Switch device with no
    ''' switches.
    ''' </summary>
    Public ReadOnly Property MaxSwitch() As Short Implements ISwitchV2.MaxSwitch
        Get
            TL.LogMessage("MaxSwitch Get", numSwitches.ToString())
            Return Me.numSwitches
        End Get
    End Property

    Public Function GetSwitchName(ByVal id As Short) As String Implements ISwitchV2.GetSwitchName
        Me.Validate("GetSwitchName", id)
        TL.LogMessage("GetSwitchName", "Not Implemented")
        Throw New MethodNotImplementedException("GetSwitchName")
    End Function

    Public Sub SetSwitchName(ByVal id As Short, ByVal name As String) Implements ISwitchV2.SetSwitchName
        Me.Validate("SetSwitchName", id)
        TL.LogMessage("SetSwitchName", "Not Implemented")
        Throw New MethodNotImplementedException("SetSwitchName")
    End Sub

    Public Function GetSwitchDescription(ByVal id As Short) As String Implements ISwitchV2.GetSwitchDescription
        Me.Validate("GetSwitchDescription", id)
        TL.LogMessage("GetSwitchDescription", "Not Implemented")
        Throw New MethodNotImplementedException("GetSwitchDescription")
    End Function

    Public Function CanWrite(ByVal id As Short) As Boolean Implements ISwitchV2.CanWrite
        Me.Validate("CanWrite", id)
        TL.LogMessage("CanWrite", "Default true")
        Return True
    End Function

    Public Function GetSwitch(ByVal id As Short) As Boolean Implements ISwitchV2.GetSwitch
        Me.Validate("GetSwitch", id, True)
        TL.LogMessage("GetSwitch", "Not Implemented")
        Throw New MethodNotImplementedException("GetSwitch")
    End Function

    Public Sub SetSwitch(ByVal id As Short, ByVal state As Boolean) Implements ISwitchV2.SetSwitch
        Me.Validate("SetSwitch", id, True)
        TL.LogMessage("SetSwitch", "Not Implemented")
        Throw New MethodNotImplementedException("SetSwitch")
    End Sub

    Public Function MaxSwitchValue(ByVal id As Short) As Double Implements ISwitchV2.MaxSwitchValue
        Me.Validate("MaxSwitchValue", id)
        TL.LogMessage("MaxSwitchValue", "Not Implemented")
        Throw New MethodNotImplementedException("MaxSwitchValue")
    End Function

    Public Function MinSwitchValue(ByVal id As Short) As Double Implements ISwitchV2.MinSwitchValue
        Me.Validate("MinSwitchValue", id)
        TL.LogMessage("MinSwitchValue", "Not Implemented")
        Throw New MethodNotImplementedException("MinSwitchValue")
    End Function

    Public Function SwitchStep(ByVal id As Short) As Double Implements ISwitchV2.SwitchStep
        Me.Validate("SwitchStep", id)
        TL.LogMessage("SwitchStep", "Not Implemented")
        Throw New MethodNotImplementedException("SwitchStep")
    End Function

    Public Function GetSwitchValue(ByVal id As Short) As Double Implements ISwitchV2.GetSwitchValue
        Me.Validate("GetSwitchValue", id, False)
        TL.LogMessage("GetSwitchValue", "Not Implemented")
        Throw New MethodNotImplementedException("GetSwitchValue")
    End Function

    Public Sub SetSwitchValue(ByVal id As Short, ByVal value As Double) Implements ISwitchV2.SetSwitchValue
        Me.Validate("SetSwitchValue", id, value)
        If (value < Me.MinSwitchValue(id)) Or (value > Me.MaxSwitchValue(id)) Then
            Throw New InvalidValueException("", value.ToString, String.Format("{0} to {1}", Me.MinSwitchValue(id), Me.MaxSwitchValue(id)))
        End If
        TL.LogMessage("SetSwitchValue", "Not Implemented")
        Throw New MethodNotImplementedException("SetSwitchValue")
    End Sub

#End Region

#Region "Support code"

    ''' <summary>
    ''' Validates that the supplied ID is within the range 0 to max ID and throws an InvalidValue exception if it isn't
    ''' </summary>
    ''' <param name="message">Message to emit to the log if the ID is invalid</param>
    ''' <param name="id">ID to check</param>
    Private Sub Validate(ByVal message As String, ByVal id As Short)
        ' Valid ids run from 0 to numSwitches - 1; the message argument names the calling member
        ' in the exception.
        If (id < 0) Or (id >= Me.numSwitches) Then
            Throw New InvalidValueException(message, id.ToString, String.Format("0 to {0}", Me.numSwitches - 1))
        End If
    End Sub

    ''' <summary>
    ''' Validates that the switch is correctly configured to be a ON-OFF switch, rather than a multiple value switch
    ''' and throws an InvalidValue exception if it isn't
    ''' </summary>
    ''' <param name="message">Message to emit to the log if the ID is invalid</param>
    ''' <param name="id">ID to check</param>
    ''' <param name="expectBoolean">Is the result expected to be boolean (does the switch have just two states?)</param>
    Private Sub Validate(ByVal message As String, ByVal id As Short, ByVal expectBoolean As Boolean)
        Me.Validate(message, id)
        ' Counts the states a switch can take as (max - min) / step + 1. For example, min 0, max
        ' 1, step 1 gives 2 states, and min 0, max 10, step 1 gives 11.
        Dim numberOfStates As Integer = CInt(((Me.MaxSwitchValue(id) - Me.MinSwitchValue(id)) / Me.SwitchStep(id)) + 1)
        ' A boolean switch must have exactly two states and a value switch more than two. A
        ' mismatch is reported as MethodNotImplementedException rather than InvalidValueException.
        If (expectBoolean And numberOfStates <> 2) Or (Not expectBoolean And numberOfStates <= 2) Then
            TL.LogMessage(message, String.Format("Switch {0} has the wriong number of states", id, numberOfStates))
            Throw New MethodNotImplementedException(String.Format("{0}({1})", message, id))
        End If
    End Sub

    ''' <summary>
    ''' Validates that the supplied value is within range and throws an InvalidValue exception if it isn't
    ''' </summary>
    ''' <param name="message">Message to emit to the log if the value is invalid</param>
    ''' <param name="id">ID of the switch being tested</param>
    ''' <param name="value">The value to be tested</param>
    Private Sub Validate(ByVal message As String, ByVal id As Short, ByVal value As Double)
        ' Checks the id and that the switch is multi-state before testing the value against
        ' MinSwitchValue and MaxSwitchValue, both inclusive.
        Me.Validate(message, id, False)
        Dim min As Double = Me.MinSwitchValue(id)
        Dim max As Double = Me.MaxSwitchValue(id)
        If (value < min) Or (value > max) Then
            TL.LogMessage(message, String.Format("Value {1} for Switch {0} is out of the allowed range {2} to {3}", id, value, min, max))
            Throw New InvalidValueException(message, value.ToString, String.Format("Switch({0}) range {1} to {2}", id, min, max))
        End If
    End Sub

    ''' <summary>
    ''' Register or unregister the driver with the ASCOM Platform.
    ''' This is harmless if the driver is already registered/unregistered.
    ''' </summary>
    ''' <param name="bRegister">If <c>True</c>, registers the driver, otherwise unregisters it.</param>
    Private Shared Sub RegUnregASCOM(ByVal bRegister As Boolean)
        ' Registration uses the Switch device type, the same one set by every Profile access in
        ' this class, so ReadProfile and WriteProfile find their values under driverID.
        Using P As New Profile() With {.DeviceType = "Switch"}
            If bRegister Then
                P.Register(driverID, driverDescription)
            Else
                P.Unregister(driverID)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Runs when the assembly is registered for COM, so COM registration also adds the driver to
    ''' the ASCOM Profile.
    ''' </summary>
    <ComRegisterFunction()>
    Public Shared Sub RegisterASCOM(ByVal T As Type)
        RegUnregASCOM(True)
    End Sub

    <ComUnregisterFunction()>
    Public Shared Sub UnregisterASCOM(ByVal T As Type)
        RegUnregASCOM(False)
    End Sub

    ''' <summary>
    ''' Returns true if there is a valid connection to the driver hardware
    ''' </summary>
    Private ReadOnly Property IsConnected As Boolean
        Get
            Return connectedState
        End Get
    End Property

    ''' <summary>
    ''' Use this function to throw an exception if we aren't connected to the hardware
    ''' </summary>
    ''' <param name="message"></param>
    Private Sub CheckConnected(ByVal message As String)
        ' Used by Action and the Command members to refuse work until Connected is True.
        If Not Me.IsConnected Then
            Throw New NotConnectedException(message)
        End If
    End Sub
    ''' <summary>
    ''' Writes the main settings to the trace under the given label; the API key appears only as
    ''' **** or as empty, never as its value.
    ''' </summary>
    Friend Sub tlogprofile(where As String)

        ' TL is Nothing while the constructor's ReadProfile runs and after Dispose; this check
        ' lets both paths call here without a NullReferenceException.
        If Not IsNothing(TL) Then
            TL.LogMessage(where, $"ApiKey= {If(String.IsNullOrEmpty(ApiKey), "", "****")} adrsolv= {AdrSolv} imgfld= {ImgFld} Errpos= {ErrPos}")
        End If

    End Sub
    ''' <summary>
    ''' Read the device configuration from the ASCOM Profile store
    ''' </summary>
    Friend Sub ReadProfile()
        ' Fills every shared setting from the Profile, using the matching default for any missing
        ' key. Session and jobid are read too, so state left by earlier calls or earlier instances
        ' is picked up.
        tlogprofile("Read_Before")
        Using driverProfile As New Profile
            driverProfile.DeviceType = "Switch"
            ' Convert.ToBoolean accepts only True or False text, in any case, so any other stored
            ' value raises FormatException here.
            traceState = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, String.Empty, traceStateDefault))
            comPort = driverProfile.GetValue(driverID, comPortProfileName, String.Empty, comPortDefault)
            ApiKey = driverProfile.GetValue(driverID, ApiKeyProfileName, String.Empty, ApiKeyDefault)
            AdrSolv = driverProfile.GetValue(driverID, AdrSolvProfileName, String.Empty, AdrSolvDefault)
            ImgFld = driverProfile.GetValue(driverID, ImgFldProfileName, String.Empty, ImgFldDefault)
            ErrPos = driverProfile.GetValue(driverID, ErrPosProfileName, String.Empty, ErrPosDefault)
            Arcsecperpx = driverProfile.GetValue(driverID, ArcsecperpxProfileName, String.Empty, ArcsecperpxDefault)
            session = driverProfile.GetValue(driverID, SessionProfileName, String.Empty, sessionDefault)
            jobid = driverProfile.GetValue(driverID, JobIdProfileName, String.Empty, JobIdDefault)
        End Using
        tlogprofile("Read_After")
    End Sub

    ''' <summary>
    ''' Write the device configuration to the  ASCOM  Profile store
    ''' </summary>
    Friend Sub WriteProfile()
        ' Stores every shared setting, including session and jobid, so the next ReadProfile
        ' restores the current solve state. ToString is called on each field, so each must hold a
        ' value, as it does after the constructor's ReadProfile.
        tlogprofile("Write_Before")
        Using driverProfile As New Profile
            driverProfile.DeviceType = "Switch"
            driverProfile.WriteValue(driverID, traceStateProfileName, traceState.ToString())
            driverProfile.WriteValue(driverID, comPortProfileName, comPort.ToString())
            driverProfile.WriteValue(driverID, ApiKeyProfileName, ApiKey.ToString())
            driverProfile.WriteValue(driverID, AdrSolvProfileName, AdrSolv.ToString())
            driverProfile.WriteValue(driverID, ImgFldProfileName, ImgFld.ToString())
            driverProfile.WriteValue(driverID, ErrPosProfileName, ErrPos.ToString())
            driverProfile.WriteValue(driverID, ArcsecperpxProfileName, Arcsecperpx.ToString())
            driverProfile.WriteValue(driverID, SessionProfileName, session.ToString())
            driverProfile.WriteValue(driverID, JobIdProfileName, jobid.ToString())
        End Using
        tlogprofile("Write_After")
    End Sub

#End Region
    '******************************************************************
    Private Function send_to_astrometry(ByVal filepath As String, ByVal Api_Key As String, ByVal url_Astrometry As String, ByVal chmp_img As String, ByVal err_pos As String) As String
        ' Runs one SEND: checks the file and key, logs in if no session is held, uploads the image
        ' with its options, and returns session|subid or an error code. ERA001 means a missing
        ' file or an unsupported extension, ERA003 a failed login, ERA004 a failed upload, and
        ' ERA005 a reply that was not success or carried no subid.
        url_is_local = False
        ' A malformed address makes the Uri constructor throw UriFormatException, which leaves
        ' Action as an exception. IsLoopback is True for hosts such as localhost or 127.0.0.1.
        Dim solverUri = New Uri(url_Astrometry)
        url_is_local = solverUri.IsLoopback
        ' get_url builds every later request from urlser. STAT, GETR and ABOR set it again
        ' from the stored address.
        urlser = url_Astrometry
        Dim retx As String
        stop_requested = False
        If valid_path(filepath) Then
            fnamx = Path.GetFileNameWithoutExtension(filepath)
        Else
            retx = "ERA001"
            Return retx
        End If
        ' valid_apikey throws ActionNotImplementedException for an empty key, or while the stored
        ' ApiKey equals the placeholder default; that exception leaves Action directly.
        If Not valid_apikey(Api_Key) Then
            retx = "ERA002"
            Return retx
        End If

        processing_url = False

        ' Logs in only when no session is held; a session restored from the Profile is reused
        ' without being checked.
        If Not valid_session(Api_Key) Then
            retx = "ERA003|" & errcmp
            Return retx
        End If
        ' Each upload is a direct file upload tied to the current session, not a URL submission.
        opt = New Defclass.request_upload With {.session = session, .upload = True, .upload_url = False, .url = "", .crpix_center = "True"}
        If Parameters_Enabled Then
            getuploadargs(opt, err_pos)
        End If

        ' MySerializer removes empty-string and -99999 fields, so options left unset are not sent.
        datajson = MySerializer(opt)

        Dim filepath_upload As New FileInfo(filepath)
        ' upload_file returns text starting with failed for local errors, transport errors and
        ' unparsable replies; otherwise it returns the status field of the server reply.
        status = upload_file(datajson, filepath_upload)
        If status.Contains(failed) Then
            retx = "ERA004|" & errcmp
            Return retx
        End If
        ' subid is taken from the upload reply that upload_file left in result.
        subid = result.subid
        If Not status_valid(status) Or subid = "" Then
            ' A refused upload clears the session (the server may no longer know it), so the
            ' next SEND logs in again.
            session = sessionDefault
            retx = "ERA005"
            Return retx
        End If
        ' For example, session abc and subid 12345 give the reply abc|12345.
        retx = session & psep & subid
        Return retx
    End Function

    ''' <summary>
    ''' True only when the file exists and its extension is in extensions, compared in lower case
    ''' without the dot. For example, m31.FITS passes if the file exists, while m31.jpeg fails
    ''' because jpeg is not listed; a path without an extension yields an empty extension and fails.
    ''' </summary>
    Public Function valid_path(ByVal filepath As String) As Boolean
        valid_path = False
        Dim validextension As Boolean = False
        Dim fileExtension As String = Path.GetExtension(filepath).ToLower.TrimStart("."c)

        For Each item As String In extensions
            If item.ToLower = fileExtension Then validextension = True
        Next

        If File.Exists(filepath) And validextension Then valid_path = True

    End Function
    ''' <summary>
    ''' Raises instead of returning False, so its callers only ever see True.
    ''' </summary>
    Private Function valid_apikey(ByVal api_key As String) As Boolean
        ' The argument is tested for emptiness, but the shared ApiKey is compared with the
        ' placeholder; SEND passes that same shared value, so both tests apply to it.
        If api_key = "" Or ApiKey = ApiKeyDefault Then
            Throw New ActionNotImplementedException($"Apikey *{api_key}* is not valid")
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Returns True at once when a session is held. Otherwise it logs in with the key and stores
    ''' the session from the login reply, or sets errcmp and returns False when the reply status is
    ''' not success.
    ''' </summary>
    Private Function valid_session(ByVal myapikey As Object) As Boolean
        Dim xstat As String
        If session = "" Then
            xstat = connect(myapikey)
            If status_valid(xstat) Then
                session = result.session
            Else
                errcmp = "Session! Check Apikey"
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sets fixed values for the upload options and the positional error. CSng raises
    ''' InvalidCastException when err_pos is not a number, for example an empty ErrPos left by a
    ''' short DATA string.
    ''' </summary>
    Private Sub getuploadargs(ByVal opt As Defclass.request_upload, ByVal err_pos As String)

        opt.wcs = "False"
        opt.kmz = "False"
        opt.wait = False
        opt.wait = True
        opt.crpix_center = True
        opt.allow_commercial_use = "N"
        opt.allow_modifications = "N"
        opt.publicly_visible = "N"
        opt.parity = ""
        opt.positional_error = CSng(err_pos)
    End Sub
    ''' <summary>
    ''' Serialises w to JSON, then drops unset fields: the text is split on commas and any fragment
    ''' containing an empty string literal or :-99999 is removed. For example,
    ''' {"a":"x","b":"","c":-99999} gives the fragments {"a":"x", "b":"" and "c":-99999}; only the
    ''' first is kept, and a closing brace is added to give {"a":"x"}.
    ''' </summary>
    Private Function MySerializer(ByVal w As Object) As String
        Dim ser As JavaScriptSerializer = New JavaScriptSerializer()

        Dim okjson As String = ser.Serialize(w)
        Dim temp_arr As String()

        temp_arr = okjson.Split(CChar(","))

        okjson = ""
        For X As Integer = 0 To temp_arr.GetUpperBound(0)
            If temp_arr(X).IndexOf("""""") = -1 And temp_arr(X).IndexOf(":-99999") = -1 Then
                If okjson <> "" Then
                    okjson &= ","
                End If
                okjson &= temp_arr(X)
            End If
        Next

        ' Needed when the last fragment, which carried the closing brace, was dropped.
        If Not okjson.EndsWith("}") Then
            okjson &= "}"
        End If
        Return okjson
    End Function
    ''' <summary>
    ''' Only the exact text success counts; failed, failure or Nothing all give False.
    ''' </summary>
    Private Function status_valid(ByVal stat As String) As Boolean
        status_valid = False
        If stat = success Then status_valid = True

    End Function


    ''' <summary>
    ''' Posts the JSON options and the file as one multipart/form-data request to /api/upload,
    ''' streaming the file in chunks, then parses the reply into result and returns its status.
    ''' Every local or transport failure returns text beginning with failed and sets errcmp, which
    ''' send_to_astrometry appends to ERA004.
    ''' </summary>
    Private Function upload_file(ByVal datajson As String, Optional ByVal fnam As FileInfo = Nothing) As String
        If IsNothing(fnam) Then
            errcmp = "Filename"
            Return "failed fname"
        End If

        ' For example, a 300 MiB file exceeds the 250 MiB limit and is refused before any
        ' connection is made.
        If fnam.Length > taillemax Then
            errcmp = "Too Big"
            Return "failed size"
        End If
        Dim strmout As Stream
        Dim contentLength As Integer = 0
        Dim evalprog As Double = 0
        Dim myurl As String = get_url("/api/upload")

        Dim fdboundary As String = CreateFormDataBoundary()

        ' The body has three parts in this order: the request-json form field, the file field
        ' header followed by the raw file bytes, and the closing boundary. Each part starts with
        ' CRLF and two dashes.
        Dim fdheader As String = String.Format(vbCrLf & "--" & fdboundary & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf & "Content-disposition: form-data; name=""request-json""" & vbCrLf & vbCrLf & "{0}", datajson)
        Dim fdBoundaryHeaderBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(fdheader)
        Dim fdsepheader As String = String.Format(vbCrLf & "--" & fdboundary & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & "Content-disposition: form-data; name=""file""; filename=""{0}""" & vbCrLf & vbCrLf, fnam.Name)
        Dim fdSepHeaderBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(fdsepheader)
        Dim fdfootmultiform As String = vbCrLf & "--" & fdboundary & "--"

        Dim fdfootmultiformBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(fdfootmultiform)
        ' New Byte(32768) gives 32769 bytes, because VB array bounds are inclusive; each Read
        ' fills at most that many.
        Dim fbuffer As Byte() = New Byte(32768) {}
        ' ContentLength must equal exactly the bytes written: both header byte counts, the file
        ' length and the footer. CInt succeeds because taillemax keeps the total far below
        ' Integer.MaxValue.
        contentLength = contentLength + fdBoundaryHeaderBytes.Length
        contentLength = contentLength + fdSepHeaderBytes.Length
        contentLength = CInt(contentLength + fnam.Length)
        contentLength = contentLength + fdfootmultiformBytes.Length
        Dim req As HttpWebRequest = CType(WebRequest.Create(myurl), HttpWebRequest)
        req.ContentType = "multipart/form-data; boundary=" & fdboundary
        req.Method = "POST"
        req.KeepAlive = True
        ' Allows 600000 ms, ten minutes, for large uploads; postjson uses 100000 ms.
        req.Timeout = 600000
        req.Credentials = System.Net.CredentialCache.DefaultCredentials

        req.ContentLength = contentLength
        ' GetRequestStream opens the connection; if it fails, no body is written.
        Try
            strmout = req.GetRequestStream()
        Catch ex As Exception
            errcmp = "unavailable"
            Return failed

        End Try
        strmout.Write(fdBoundaryHeaderBytes, 0, fdBoundaryHeaderBytes.Length)
        strmout.Write(fdSepHeaderBytes, 0, fdSepHeaderBytes.Length)
        'Upload file content
        Using fsupl As FileStream = New FileStream(fnam.FullName, FileMode.Open, FileAccess.Read)
            ' Copies the file in buffer-sized chunks until Read returns 0; evalprog counts the
            ' bytes sent.
            Dim bytesRead As Integer = fsupl.Read(fbuffer, 0, fbuffer.Length)

            While bytesRead > 0
                strmout.Write(fbuffer, 0, bytesRead)
                evalprog += bytesRead
                bytesRead = fsupl.Read(fbuffer, 0, fbuffer.Length)
            End While
            ' The closing boundary goes after the last chunk and before the response is requested,
            ' so the body matches ContentLength.
            strmout.Write(fdfootmultiformBytes, 0, fdfootmultiformBytes.Length)
        End Using
        rawresp = ""
        Try
            ' GetResponse throws for HTTP error statuses as well as for network errors; both end
            ' in the Catch below.
            Using strmin As Stream = req.GetResponse().GetResponseStream()
                Using srx As StreamReader = New StreamReader(strmin)
                    rawresp = srx.ReadToEnd()
                    srx.Close()
                End Using
            End Using
        Catch ex As Exception
            strmout.Close()
            errcmp = "Protocol error"
            Return "failed protocol error"
        End Try

        strmout.Close()
        ' Leaves the parsed reply in result, where send_to_astrometry reads subid.
        deserialize_reply(rawresp, "upld")
        Return result.status
    End Function
    ''' <summary>
    ''' Uses the current DateTime tick count in hexadecimal, so uploads made in different ticks get
    ''' different boundaries.
    ''' </summary>
    Public Function CreateFormDataBoundary() As String
        Return "====JPG====" & DateTime.Now.Ticks.ToString("x")
    End Function
    Private Function get_url(service As String) As String
        urlser = urlser & psep
        urlser = urlser.Substring(0, urlser.IndexOf(psep))
        Dim myurl As String
        myurl = urlser & service
        Return myurl
    End Function

    ''' <summary>
    ''' Parses a JSON reply into result. An empty reply, or the failed marker written by postjson,
    ''' yields a result whose status is failed, so callers can test result.status after every
    ''' request.
    ''' </summary>
    Private Sub deserialize_reply(ByVal wrawresp As String, ByVal etap As String)

        Dim ser As JavaScriptSerializer
        If Not IsNothing(wrawresp) And wrawresp <> "" Then

            If wrawresp = failed Then
                result = New Defclass.astro_reponse With {
                        .status = failed
                    }
                Exit Sub
            End If
            ' correctif
            wrawresp = wrawresp.Replace("[null]", "[]")
            ' Together with the [null] replacement above, doubled brackets are collapsed, so a
            ' nested array such as [[1,2]] is read as [1,2].
            wrawresp = wrawresp.Replace("[[", "[")
            wrawresp = wrawresp.Replace("]]", "]")
            Try
                ser = New JavaScriptSerializer
                result = ser.Deserialize(Of Defclass.astro_reponse)(wrawresp)
            Catch ex As Exception
                ' When parsing fails, result becomes a failed reply, so no earlier reply is
                ' taken for this one.
                result = New Defclass.astro_reponse With {.status = failed}
                resultx = "ERA004"
            End Try
        Else
            errcmp = "Exception Connect 20"
            result = New Defclass.astro_reponse With {.status = failed}
            resultx = "ERA004"
        End If
    End Sub
    ''' <summary>
    ''' Logs in by posting the API key as the request-json form field to /api/login, and returns the
    ''' reply status, which valid_session compares with success before taking result.session.
    ''' </summary>
    Private Function connect(ByVal apik As String) As String
        Dim myurl As String = get_url("/api/login")

        Dim xseria As New Defclass.request_session With {.apikey = apik}
        Dim jsonx As String = MySerializer(xseria)
        Dim re As String = postjson(myurl, "&request-json=" & jsonx)
        ' xx marks a transport failure in postjson; the login then fails with ERA004 recorded in
        ' resultx.
        If re = "xx" Then
            resultx = "ERA004"
            Return failed
        End If
        ' postjson leaves the response body in rawresp rather than returning it.
        deserialize_reply(rawresp, "conn")

        Try
            connect = result.status
        Catch ex As Exception
            resultx = "ERA004"
            Return failed
        End Try
    End Function

    ''' <summary>
    ''' Posts data as a UTF-8 form body and stores the response text in rawresp. Returns ok on
    ''' success, or xx after setting rawresp to failed when writing the request or reading the
    ''' response throws, including on HTTP error statuses.
    ''' </summary>
    Private Function postjson(ByVal urlservice As String, ByVal data As String) As String
        Dim mem As Stream
        Dim D As Byte() = MyEncode(data)
        Dim response As HttpWebResponse
        Dim request = DirectCast(WebRequest.Create(urlservice), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"
        ' ContentLength is the UTF-8 byte count, which exceeds the character count for non-ASCII
        ' text.
        request.ContentLength = D.Length
        request.KeepAlive = True
        ' 100000 ms, 100 seconds, for the login, status and cancel requests.
        request.Timeout = 100000
        Try
            mem = request.GetRequestStream()
            mem.Write(D, 0, D.Length)
            mem.Close()
        Catch ex As Exception
            rawresp = failed
            Return "xx"
        End Try
        Try
            response = DirectCast(request.GetResponse(), HttpWebResponse)
            Dim readStream As New StreamReader(response.GetResponseStream())
            rawresp = readStream.ReadToEnd
            readStream.Close()
        Catch ex As Exception
            rawresp = failed
            Return "xx"
        End Try
        Return "ok"
    End Function
    Private Function MyEncode(ByVal w As String) As Byte()
        Dim str As Byte() = New UTF8Encoding().GetBytes(w)
        Return str
    End Function

    ''' <summary>
    ''' Runs one status poll against url_Astrometry for the submission in the shared subid. Returns
    ''' the reply text built by process_this_sub, or xx if anything in the poll throws.
    ''' </summary>
    Private Function get_status_from_astrometry(ByVal Api_Key As String, ByVal url_Astrometry As String, Nr_Session As String) As String
        Dim ret As String
        Try
            ' The reply is reset first, so a reply from an earlier request is not read when the
            ' submission request fails before any new body is parsed.
            result = New Defclass.astro_reponse With {.status = failed}
            urlser = url_Astrometry
            ret = process_this_sub(subid)
            resultx = ret
        Catch ex As Exception
            Return "xx"
        End Try
        Return resultx
    End Function

    ''' <summary>
    ''' Polls in two stages: the submission status gives a job id, then the job status gives the
    ''' outcome. Replies starting with E (ENROUTE1, ENROUTE2, ERR01) mean there is no job yet, and
    ''' polling stops after the first stage; otherwise SOLVED is expanded into four fields separated
    ''' by psep.
    ''' </summary>
    Private Function process_this_sub(ByVal subid As String) As String
        Dim ret As String = "xx"
        jobid = wait_for_jobid(subid)
        If jobid.StartsWith("E") Then
            ret = jobid
            Return ret
        End If
        ret = wait_for_job_end(jobid)
        If ret = "SOLVED" Then
            ' A loopback solver gets zero-padded ids and n/a for the annotated and new FITS links:
            ' jobid 42 becomes 000042, and the reply is SOLVED|<base>/wcs_file/000042|n/a|n/a. The
            ' padded id is what STAT then persists.
            If url_is_local Then
                While jobid.Length < 6
                    jobid = "0" & jobid
                End While
                ret = "SOLVED" & psep & get_url("/wcs_file/" & jobid) & psep & "n/a" & psep & "n/a"
            Else
                ' For example, jobid 123 gives
                ' SOLVED|<base>/wcs_file/123|<base>/annotated_full/123|<base>/new_fits_file/123.
                ret = "SOLVED" & psep & get_url("/wcs_file/" & jobid) & psep & get_url("/annotated_full/" & jobid) & psep & get_url("/new_fits_file/" & jobid)
            End If
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Reads the submission reply and returns its first job id, or a code: ENROUTE1 when the reply
    ''' has neither jobs nor an error message, ERR01|message when the server reports an error, and
    ''' ENROUTE2 when the job list is empty.
    ''' </summary>
    Private Function wait_for_jobid(ByVal subid As String) As String
        Dim ret As String = ""
        ' Only the session goes into the request body; the submission id goes into the URL built
        ' by getsubstatus from the shared subid.
        Dim wststat As Defclass.work_status = New Defclass.work_status With {.session = session}
        datajson = MySerializer(wststat)
        status = getsubstatus(datajson)

        If IsNothing(result.jobs) And IsNothing(result.error_message) Then
            ret = "ENROUTE1"
            Return ret
        End If
        ' In VB an error message of Nothing compares equal to an empty string, so this branch
        ' needs actual text.
        If result.error_message <> "" Then
            ret = "ERR01" & psep & result.error_message
            Return ret
        End If
        If result.jobs.Length = 0 And IsNothing(result.error_message) Then
            ret = "ENROUTE2"
            Return ret
        End If
        ' Only the first job is used when a submission lists several.
        jobid = result.jobs(0)
        ' user_img falls back to *** when the reply has no user image.
        Try
            user_img = result.user_images(0)
        Catch ex As Exception
            user_img = "***"
        End Try
        ret = jobid
        Return ret
    End Function
    ''' <summary>
    ''' Maps the job status: success gives SOLVED and failure gives FAILED; anything else, including
    ''' failed after a transport error, gives ENROUTE3.
    ''' </summary>
    Private Function wait_for_job_end(ByVal jobid As String) As String
        Dim ret As String = ""
        Dim wststat As Defclass.work_status = New Defclass.work_status With {.session = session}
        datajson = MySerializer(wststat)
        status = getjobstatus(datajson, jobid)
        Select Case status
            Case success
                ret = "SOLVED"
            Case "failure"
                ret = "FAILED"
            Case Else : ret = "ENROUTE3"
        End Select
        Return ret
    End Function
    ''' <summary>
    ''' Last result code; get_status_from_astrometry sets it to the poll reply and then returns it.
    ''' </summary>
    Private resultx As String = "ERR000"
    ''' <summary>
    ''' Posts the session to /api/submissions/&lt;subid&gt; and leaves the reply in result. The
    ''' return value is the fixed text submission on success or failed when the request fails, so
    ''' callers read result rather than the return value.
    ''' </summary>
    Private Function getsubstatus(ByVal data As String) As String
        Dim myurl As String
        myurl = get_url("/api/submissions/" & subid)
        If postjson(myurl, "&request-json=" & data) = "xx" Then
            resultx = "ERA004"
            Return failed
        End If
        deserialize_reply(rawresp, "fsta")
        Try
            ' The empty Catch covers a Nothing status from a reply without one.
            If result.status.Contains(failed) Then resultx = "ERA004"
        Catch ex As Exception
        End Try

        Return "submission"

    End Function
    Private Sub force_stop()
        Return
    End Sub
    ''' <summary>
    ''' Blocks the calling thread for wdel milliseconds through Mydelay, whose return value is
    ''' always 1.
    ''' </summary>
    Private Sub gosleep(ByVal wdel As Integer)
        Mydelay(wdel)
    End Sub
    Private Function Mydelay(ByVal wdel As Integer) As Integer
        Thread.Sleep(wdel)
        Return 1
    End Function
    ''' <summary>
    ''' Posts the session to /api/jobs/&lt;jobid&gt;, returns the job's status field and keeps the
    ''' whole reply in solve_result; a transport failure returns failed before result is parsed
    ''' again.
    ''' </summary>
    Private Function getjobstatus(ByVal Data As String, ByVal jobidx As String) As String
        Dim myurl As String

        myurl = get_url("/api/jobs/" & jobidx)

        If postjson(myurl, "&request-json=" & Data) = "xx" Then
            resultx = "ERA004"
            Return failed
        End If
        deserialize_reply(rawresp, "stat")
        Try
            If result.status.Contains(failed) Then resultx = "ERA004"
        Catch ex As Exception
        End Try
        getjobstatus = result.status
        solve_result = result
    End Function


End Class
