Namespace CW1
''' <summary>
''' One saved hostable-simulator profile: connection token, operator note
''' and the allocated rigctld / CAT ports.
''' </summary>
Public Class SimulatorHostProfile
    Public Property StationId As String = ""
    Public Property Secret As String = ""
    Public Property ReadOnlySecret As String = ""
    Public Property OperatorNote As String = ""


    Public Property CivRigctldPort As Integer


    Public Property CivCatPort As Integer


    Public Property RigctldPort As Integer
    ''' <summary>
    ''' Both the rig side and the client side are bound to loopback. The rig is reached on
    ''' CivRigctldPort and clients connect on RigctldPort.
    ''' </summary>
    Public ReadOnly Property RigctldCommandLine As String
        Get
            Return $"-m 3092 -r 127.0.0.1:{CivRigctldPort} -t {RigctldPort} -T 127.0.0.1 --vfo"
        End Get
    End Property
End Class
End Namespace
