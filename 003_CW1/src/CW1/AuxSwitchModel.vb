Namespace CW1
''' <summary>
''' Status of a switch device (URL switcher, relay board): up to ten button labels and, for a
''' device that reads its outputs back, States with one character per output: "1" on, "0" off,
''' anything else unknown. An empty States means the device has no readback.
''' </summary>
Public Class AuxSwitchModel

    Public Property ModelId As String = ""
    Public Property DeviceName As String = ""
    Public Property Label1 As String = ""
    Public Property Label2 As String = ""
    Public Property Label3 As String = ""
    Public Property Label4 As String = ""
    Public Property Label5 As String = ""
    Public Property Label6 As String = ""
    Public Property Label7 As String = ""
    Public Property Label8 As String = ""
    Public Property Label9 As String = ""
    Public Property Label10 As String = ""
    Public Property States As String = ""

    ''' <summary>
    ''' True or False for a button whose output was read back, Nothing when it is unknown.
    ''' </summary>
    Public Function GetButtonState(ByVal buttonNr As Integer) As Boolean?
        Dim s = If(States, "")
        If buttonNr < 1 OrElse buttonNr > s.Length Then Return Nothing
        Select Case s(buttonNr - 1)
            Case "1"c : Return True
            Case "0"c : Return False
            Case Else : Return Nothing
        End Select
    End Function

    Public Function HasChangedFrom(ByVal other As AuxSwitchModel) As Boolean
        If other Is Nothing Then Return True
        Return Not String.Equals(ClassAuxDevicePayload.SerializeSwitch(Me),
                                 ClassAuxDevicePayload.SerializeSwitch(other), StringComparison.Ordinal)
    End Function

    Public Function Clone() As AuxSwitchModel
        Return CType(MemberwiseClone(), AuxSwitchModel)
    End Function

End Class
End Namespace
