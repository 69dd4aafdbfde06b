Namespace CW1
''' <summary>
''' Carries an OpenShack Box's byte stream through a Remote Station session: what the Box sends
''' goes out as BytesOutbound (to the other end, or to the window that reads the Box's lines),
''' and what arrives for it is written to it with WriteToDevice. StartClientVirtual relays a Box
''' that is no serial port of this program, such as the simulator's virtual Box.
''' </summary>
Public NotInheritable Class ClassRemoteRENREDEXService

    Public Event BytesOutbound(data As Byte())
    Public Event StatusChanged(message As String)

    Private _device As IRenredexLocalInterface
    Private _deviceName As String = ""

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _device IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property DeviceName As String
        Get
            Return _deviceName
        End Get
    End Property

    ''' <summary>Relays the given Box; returns whether the relay runs.</summary>
    Public Function StartClientVirtual(device As IRenredexLocalInterface, name As String) As Boolean
        [Stop]()
        If device Is Nothing Then Return False
        _device = device
        _deviceName = If(name, "")
        AddHandler device.DataReceived, AddressOf Device_DataReceived
        RaiseEvent StatusChanged("Box relay started on " & _deviceName & ".")
        Return True
    End Function

    ''' <summary>Writes bytes to the relayed Box; returns False when none runs or the write fails.</summary>
    Public Function WriteToDevice(data As Byte()) As Boolean
        Dim device = _device
        If device Is Nothing OrElse data Is Nothing Then Return False
        Try
            device.Write(data)
            Return True
        Catch ex As IO.IOException
            RaiseEvent StatusChanged("Box relay: " & ex.Message)
            Return False
        End Try
    End Function

    Public Sub [Stop]()
        Dim device = _device
        If device Is Nothing Then Return
        RemoveHandler device.DataReceived, AddressOf Device_DataReceived
        _device = Nothing
        RaiseEvent StatusChanged("Box relay stopped.")
    End Sub

    Private Sub Device_DataReceived(data As Byte())
        RaiseEvent BytesOutbound(data)
    End Sub

End Class
End Namespace
