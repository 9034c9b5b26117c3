' The driver keeps its settings in Shared fields and in the profile, so no two tests may run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The driver's local jobs, called as an ASCOM client calls them. These tests write the
''' driver's settings in the profile store.
''' </summary>
Public Class DriverTests
    ''' <summary>
    ''' Connected is set in the initializer because Action throws NotConnectedException on a driver
    ''' that is not connected.
    ''' </summary>
    Friend Shared Function Connect() As Switch
        Dim driver As New Switch() With {.Connected = True}
        Return driver
    End Function

    ''' <summary>
    ''' Reads the profile store directly, not through the driver. A missing name gives "(none)", so
    ''' an empty stored value can be told apart from an absent one.
    ''' </summary>
    Friend Shared Function Stored(ByVal name As String) As String
        Using p As New Profile() With {.DeviceType = "Switch"}
            Return p.GetValue("ASCOM.AstrometryNet.Switch", name, String.Empty, "(none)")
        End Using
    End Function

    <Fact>
    Public Sub DataStoresTheFiveSettingsAndShortInputLeavesTheRestEmpty()
        Dim driver As Switch = Connect()
        ' DATA takes five pipe-separated fields: API key, solver URL, image field, position error,
        ' arcsec per pixel. They are stored under these exact names, spelling included.
        Assert.Equal("OKDATA", driver.Action("AstrometryNet:DATA", "key1|http://127.0.0.1:9|31|3|1.5"))
        Assert.Equal({"key1", "http://127.0.0.1:9", "31", "3", "1.5"},
                     {Stored("Api Key"), Stored("Url Solver"), Stored("Img Field"), Stored("Err POs"), Stored("Arcsecperpx")})
        ' The prefix before the colon is not checked. With only two fields, the last three are
        ' stored as empty strings rather than kept from the call before.
        Assert.Equal("OKDATA", driver.Action("X:DATA", "key2|http://127.0.0.1:10"))
        Assert.Equal({"key2", "http://127.0.0.1:10", "", "", ""},
                     {Stored("Api Key"), Stored("Url Solver"), Stored("Img Field"), Stored("Err POs"), Stored("Arcsecperpx")})
        driver.Dispose()
    End Sub

    <Fact>
    Public Sub VersAnswersTheDriverVersion()
        ' VERS answers "6.7" while DriverVersion gives "1.0", so the two come from different
        ' values.
        Assert.Equal("6.7", Connect().Action("AstrometryNet:VERS", ""))
    End Sub

    <Fact>
    Public Sub UnknownVerbsAndUnconnectedActionsThrow()
        Dim driver As Switch = Connect()
        Assert.Throws(Of ActionNotImplementedException)(Function() driver.Action("AstrometryNet:FOO", ""))
        ' A name with no colon-separated prefix throws, even though any prefix passes, as the DATA
        ' test shows.
        Assert.Throws(Of ActionNotImplementedException)(Function() driver.Action("VERS", ""))
        driver.Connected = False
        Assert.Throws(Of NotConnectedException)(Function() driver.Action("AstrometryNet:VERS", ""))
    End Sub

    ''' <summary>
    ''' Opens the setup dialog and, once it shows, sets the API key box and presses the button
    ''' named; returns what the box showed first.
    ''' </summary>
    Private Shared Function RunSetup(ByVal driver As Switch, ByVal newKey As String, ByVal buttonName As String) As String
        ' A Windows Forms timer ticks on this thread, so its handler runs inside the dialog's
        ' message loop while SetupDialog has not returned. It stops itself so it acts only once.
        ' Controls are found by Name, so the names set in SetupDialogForm must stay as they are.
        Dim shown As String = Nothing
        Using timer As New Timer() With {.Interval = 200}
            AddHandler timer.Tick,
                Sub()
                    Dim form As Form = Application.OpenForms.OfType(Of SetupDialogForm)().FirstOrDefault()
                    ' Until the dialog is visible, each tick returns and the timer keeps going, so
                    ' the controls are in place before they are searched.
                    If form Is Nothing OrElse Not form.Visible Then Return
                    timer.Stop()
                    Dim box As Control = form.Controls.Find("ApiKeyBox", True)(0)
                    shown = box.Text
                    box.Text = newKey
                    ' Clicking a button that has a DialogResult closes the dialog, which lets
                    ' SetupDialog return and this function hand back the first text.
                    CType(form.Controls.Find(buttonName, True)(0), Button).PerformClick()
                End Sub
            timer.Start()
            driver.SetupDialog()
        End Using
        Return shown
    End Function

    <Fact>
    Public Sub SetupDialogOkStoresTheEditedSettingsAndCancelLeavesThem()
        ' A known key is stored through DATA first. The new Switch below is never connected, so
        ' the dialog shows the stored settings without a connection.
        Connect().Action("AstrometryNet:DATA", "before|http://127.0.0.1:9|30|2|2")
        Dim driver As New Switch()
        Assert.Equal("before", RunSetup(driver, "edited", "OK_Button"))
        Assert.Equal("edited", Stored("Api Key"))
        ' A fresh driver shows the key that OK stored, and Cancel leaves it unchanged in the
        ' profile.
        Assert.Equal("edited", RunSetup(New Switch(), "dropped", "Cancel_Button"))
        Assert.Equal("edited", Stored("Api Key"))
    End Sub

    <Fact>
    Public Sub IdentityAndConnection()
        Dim driver As New Switch()
        Assert.False(driver.Connected)
        driver.Connected = True
        Assert.True(driver.Connected)
        Assert.Equal("AstrometryNet", driver.Name)
        Assert.Equal("AstrometryNet by Ascom", driver.Description)
        Assert.Equal("1.0", driver.DriverVersion)
        Assert.Equal("Information about the driver itself. Version: 1.0", driver.DriverInfo)
        Assert.Equal(2S, driver.InterfaceVersion)
        Assert.Contains("Action()", driver.SupportedActions.Cast(Of String)())
        driver.Connected = False
        Assert.False(driver.Connected)
        driver.Dispose()
    End Sub

    <Fact>
    Public Sub NoSwitchIdIsValidAndCommandsAreNotImplemented()
        Dim driver As Switch = Connect()
        ' With MaxSwitch at 0, even id 0 is out of range, so every per-switch member throws
        ' InvalidValueException.
        Assert.Equal(0S, driver.MaxSwitch)
        Dim perSwitch As New List(Of Action) From {
            Sub() driver.GetSwitchName(0), Sub() driver.SetSwitchName(0, "a"), Sub() driver.GetSwitchDescription(0),
            Sub() driver.CanWrite(0), Sub() driver.GetSwitch(0), Sub() driver.SetSwitch(0, True),
            Sub() driver.MaxSwitchValue(0), Sub() driver.MinSwitchValue(0), Sub() driver.SwitchStep(0),
            Sub() driver.GetSwitchValue(0), Sub() driver.SetSwitchValue(0, 1)}
        For Each member As Action In perSwitch
            Assert.Throws(Of InvalidValueException)(member)
        Next
        Assert.Throws(Of MethodNotImplementedException)(Sub() driver.CommandBlind("x"))
        Assert.Throws(Of MethodNotImplementedException)(Function() driver.CommandBool("x"))
        Assert.Throws(Of MethodNotImplementedException)(Function() driver.CommandString("x", True))
    End Sub

    <Fact>
    Public Sub RegisterAndUnregisterAddAndRemoveTheDriver()
        Dim profile As New Profile() With {.DeviceType = "Switch"}
        ' Unregistering first gives a known start state, whatever earlier runs left in the
        ' profile.
        Switch.UnregisterASCOM(GetType(Switch))
        Assert.False(profile.IsRegistered("ASCOM.AstrometryNet.Switch"))
        Switch.RegisterASCOM(GetType(Switch))
        Assert.True(profile.IsRegistered("ASCOM.AstrometryNet.Switch"))
        Switch.UnregisterASCOM(GetType(Switch))
        Assert.False(profile.IsRegistered("ASCOM.AstrometryNet.Switch"))
        ' Creating, connecting and calling an action on the unregistered driver leaves it
        ' registered again.
        Connect().Action("AstrometryNet:VERS", "")
        Assert.True(profile.IsRegistered("ASCOM.AstrometryNet.Switch"))
    End Sub
End Class
