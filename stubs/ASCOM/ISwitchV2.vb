' Stand-in for the ASCOM Platform: the Switch device interface, with the members that
' src/Switch.vb implements.
Namespace ASCOM.DeviceInterface
    Public Interface ISwitchV2
        Sub SetupDialog()
        ReadOnly Property SupportedActions As ArrayList
        Function Action(ByVal ActionName As String, ByVal ActionParameters As String) As String
        Sub CommandBlind(ByVal Command As String, Optional ByVal Raw As Boolean = False)
        Function CommandBool(ByVal Command As String, Optional ByVal Raw As Boolean = False) As Boolean
        Function CommandString(ByVal Command As String, Optional ByVal Raw As Boolean = False) As String
        Property Connected As Boolean
        ReadOnly Property Description As String
        ReadOnly Property DriverInfo As String
        ReadOnly Property DriverVersion As String
        ReadOnly Property InterfaceVersion As Short
        ReadOnly Property Name As String
        Sub Dispose()
        ReadOnly Property MaxSwitch As Short
        Function GetSwitchName(ByVal id As Short) As String
        Sub SetSwitchName(ByVal id As Short, ByVal name As String)
        Function GetSwitchDescription(ByVal id As Short) As String
        Function CanWrite(ByVal id As Short) As Boolean
        Function GetSwitch(ByVal id As Short) As Boolean
        Sub SetSwitch(ByVal id As Short, ByVal state As Boolean)
        Function MaxSwitchValue(ByVal id As Short) As Double
        Function MinSwitchValue(ByVal id As Short) As Double
        Function SwitchStep(ByVal id As Short) As Double
        Function GetSwitchValue(ByVal id As Short) As Double
        Sub SetSwitchValue(ByVal id As Short, ByVal value As Double)
    End Interface
End Namespace
