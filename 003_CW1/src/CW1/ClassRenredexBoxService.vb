Imports System.Net.Sockets

Namespace CW1
''' <summary>
''' The shared command link to the OpenShack Box for programs that key text on it (Keyer, RX
''' groups): opens the configured target (USB serial or TCP), queues text as SEND commands, and
''' switches the Box's rig outputs off while it is used for training.
''' </summary>
Public NotInheritable Class ClassRenredexBoxService
    Implements IRenredexLocalInterface

    Private Shared ReadOnly _instance As New ClassRenredexBoxService()
    Private ReadOnly _sync As New Object()
    Private ReadOnly _serial As New ClassBoxIdleLink()
    Private _tcp As TcpClient
    Private _rigOutputsGated As Boolean

    Public Event LineReceived(ByVal line As String)
    ''' <summary>The Box's lines as bytes, LF ended: the Box's stream for a relay that carries it (Remote Station).</summary>
    Public Event DataReceived(data As Byte()) Implements IRenredexLocalInterface.DataReceived

    Private Sub New()
        AddHandler _serial.LineReceived, AddressOf OnLineReceived
    End Sub

    Private Sub OnLineReceived(line As String)
        RaiseEvent LineReceived(line)
        RaiseEvent DataReceived(Text.Encoding.ASCII.GetBytes(line & vbLf))
    End Sub

    Public Shared ReadOnly Property Instance As ClassRenredexBoxService
        Get
            Return _instance
        End Get
    End Property

    Public ReadOnly Property IsConnected As Boolean
        Get
            SyncLock _sync
                Return _serial.IsOpen OrElse (_tcp IsNot Nothing AndAlso _tcp.Connected)
            End SyncLock
        End Get
    End Property

    ''' <summary>Opens the configured target unless a link is open; False when none answers.</summary>
    Public Function EnsureConnectedAsync() As Task(Of Boolean)
        Return Task.Run(Function()
                            If IsConnected Then Return True
                            If Not ClassHardware.Instance.HasConfiguredTarget Then Return False
                            SyncLock _sync
                                If ClassGeneralSettingsStore.HardwareConnectThroughNetwork Then
                                    Dim client As New TcpClient()
                                    Try
                                        If Not client.ConnectAsync(ClassGeneralSettingsStore.HardwareIPAddress.Trim(),
                                                                   ClassHardware.NETWORK_PORT).Wait(2000) Then
                                            client.Dispose()
                                            Return False
                                        End If
                                    Catch
                                        client.Dispose()
                                        Return False
                                    End Try
                                    _tcp = client
                                    Task.Run(Sub() ClassBoxCommandLines.ReadNetworkLines(client, AddressOf OnLineReceived))
                                    Return True
                                End If
                                Return _serial.Open(ClassHardware.ConfiguredPortName())
                            End SyncLock
                        End Function)
    End Function

    ''' <summary>Sends one command line; False when no link is open or the write failed.</summary>
    Public Function SendCommandAsync(command As String) As Task(Of Boolean)
        Return Task.Run(Function() SendCommand(command))
    End Function

    Private Function SendCommand(command As String) As Boolean
        SyncLock _sync
            If _serial.IsOpen Then Return _serial.WriteLine(command)
            If _tcp Is Nothing OrElse Not _tcp.Connected Then Return False
            Try
                ClassBoxCommandLines.WriteNetworkLine(_tcp, command)
                Return True
            Catch
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>Command lines for the Box as a relay hands them on, each sent as one command.</summary>
    Public Sub Write(data As Byte()) Implements IRenredexLocalInterface.Write
        For Each line In Text.Encoding.ASCII.GetString(data).Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            SendCommand(line)
        Next
    End Sub

    ''' <summary>
    ''' Queues <paramref name="text"/> for keying on the Box at the given speed, tone and
    ''' Farnsworth speed (0: none); <paramref name="noTone"/> keys it without the Box's sidetone.
    ''' </summary>
    Public Async Function QueueMorseTextAsync(text As String, noTone As Boolean, wpm As Integer,
                                              toneHz As Integer, farnsworthWpm As Integer) As Task(Of Boolean)
        If String.IsNullOrWhiteSpace(text) Then Return False
        Dim prefix As String = If(noTone, "SENDNT", "SEND")
        Dim command As String
        If farnsworthWpm > 0 Then
            command = $"{prefix}WPMFREQFARNS:{wpm}:{toneHz}:{farnsworthWpm}:{text}"
        ElseIf toneHz > 0 Then
            command = $"{prefix}WPMFREQ:{wpm}:{toneHz}:{text}"
        Else
            command = $"{prefix}WPM:{wpm}:{text}"
        End If
        Return Await SendCommandAsync(command).ConfigureAwait(False)
    End Function

    Public Async Function AbortAllAsync() As Task
        Await SendCommandAsync("STOP:ALL").ConfigureAwait(False)
    End Function

    ''' <summary>Training: the rig outputs stay off (unless the user lets CW apps key the rig).</summary>
    Public Async Function EnableTrainingModeAsync() As Task
        If Await ClassBoxCommandLines.EnterTrainingAsync(AddressOf SendCommandAsync).ConfigureAwait(False) Then _rigOutputsGated = True
    End Function

    Public Async Function DisableTrainingModeAsync() As Task
        Await ClassBoxCommandLines.LeaveTrainingAsync(AddressOf SendCommandAsync, _rigOutputsGated).ConfigureAwait(False)
        _rigOutputsGated = False
    End Function

    Public Sub Disconnect()
        SyncLock _sync
            _serial.Close()
            Try : _tcp?.Close() : Catch : End Try
            _tcp = Nothing
        End SyncLock
    End Sub

End Class
End Namespace
