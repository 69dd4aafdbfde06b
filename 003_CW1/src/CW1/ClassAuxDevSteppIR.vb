Imports System.Threading

Namespace CW1
''' <summary>
''' SteppIR antenna controller on its serial port. "?A" and CR asks the status; the answer is
''' "@A", the frequency in 10 Hz steps (three bytes, high first), the motors moving, the
''' direction (0 normal, 1 reverse, 2 bidirectional) and CR. "@A", the frequency, a zero byte,
''' the direction, "1" and CR moves the elements there; "@A" with command "S" retracts them.
''' </summary>
Public Class ClassAuxDevSteppIR
    Inherits ClassAuxAntennaAdapterBase

    Private Const ReplyWaitMs As Integer = 400

    Private ReadOnly _rxBuffer As New List(Of Byte)

    Public Sub New(config As SteppIRConfig)
        MyBase.New(If(config?.ComPort, ""), If(config Is Nothing OrElse config.BaudRate <= 0, 9600, config.BaudRate),
                   New AuxAntennaModel() With {
                       .DeviceName = ("SteppIR " & If(config?.Model, "").Trim()).Trim(),
                       .SupportedBands = BandsOfModel(If(config?.Model, "").Trim())
                   }, "SteppIR")
    End Sub

    Private Shared Function BandsOfModel(model As String) As String
        Select Case model.ToUpperInvariant()
            Case "DB36" : Return "30;20;17;15;12;10;6"
            Case "DB42", "BIGIR" : Return "40;30;20;17;15;12;10;6"
            Case Else : Return "20;17;15;12;10;6"
        End Select
    End Function

    Protected Overrides Sub ClearReceived()
        _rxBuffer.Clear()
    End Sub

    Protected Overrides Async Function PollDeviceAsync(ct As CancellationToken) As Task
        WriteToPort("?A" & vbCr)
        Dim deadline As Date = Date.UtcNow.AddMilliseconds(ReplyWaitMs)
        Do
            _rxBuffer.AddRange(ReadBytesFromPort())
            Dim start As Integer = FindAnswer()
            If start >= 0 Then
                Dim a As List(Of Byte) = _rxBuffer.GetRange(start, 8)
                _rxBuffer.RemoveRange(0, start + 8)
                SyncLock _stateLock
                    _model.FrequencyKhz = ((a(2) << 16) + (a(3) << 8) + a(4)) \ 100
                    _model.MotorsMoving = a(5)
                    _model.Orientation = a(6)
                End SyncLock
                Exit Do
            End If
            Await Task.Delay(20, ct).ConfigureAwait(False)
        Loop While Date.UtcNow < deadline
        Publish()
    End Function

    Private Function FindAnswer() As Integer
        For i As Integer = 0 To _rxBuffer.Count - 8
            If _rxBuffer(i) = AscW("@"c) AndAlso _rxBuffer(i + 1) = AscW("A"c) AndAlso _rxBuffer(i + 7) = 13 Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Folding is the move command with action "S" in place of "1".</summary>
    Protected Overrides Sub SendMove(freqKhz As Integer, direction As Integer, retract As Boolean)
        Dim action As Byte = If(retract, AscW("S"c), AscW("1"c))
        Dim steps As Integer = freqKhz * 100
        WriteBytesToPort({AscW("@"c), AscW("A"c), CByte((steps >> 16) And &HFF), CByte((steps >> 8) And &HFF), CByte(steps And &HFF),
                          0, CByte(direction), action, 0, 13})
    End Sub

End Class
End Namespace
