Imports System.Threading

Namespace CW1
''' <summary>
''' Ultrabeam antenna controller on its serial port. A frame is 245, the stuffed data and its
''' checksum, then 250; 245, 250 and 246 inside are sent as 246 and the byte minus 128. The
''' checksum starts at 85 and takes each byte as (sum Xor byte) + 1. Command 1 asks the status;
''' the answer carries two firmware bytes, the operation, the frequency in kHz (two bytes, low
''' first), band, direction, off state, motors moving, motor progress and the lowest and highest
''' frequency in MHz. Command 2 retracts the elements, 3 sets frequency and direction. Three
''' polls in a row without an answer show the controller as not answering.
''' </summary>
Public Class ClassAuxDevUltrabeam
    Inherits ClassAuxAntennaAdapterBase

    Private Const FrameStart As Byte = 245
    Private Const FrameEnd As Byte = 250
    Private Const FrameEscape As Byte = 246
    Private Const CommandStatus As Byte = 1
    Private Const CommandRetract As Byte = 2
    Private Const CommandSetFrequency As Byte = 3
    Private Const ReplyWaitMs As Integer = 400
    Private Const SilentPollsForFault As Integer = 3
    Private Const NotAnsweringText As String = "Not answering - check that the controller is on and the cable"

    Private ReadOnly _rxBuffer As New List(Of Byte)
    Private _silentPolls As Integer = 0

    Public Sub New(config As UltrabeamConfig)
        MyBase.New(If(config?.ComPort, ""), 19200, New AuxAntennaModel() With {.DeviceName = "Ultrabeam", .SupportedBands = "40;30;20;17;15;12;10;6"}, "Ultrabeam")
    End Sub

    Protected Overrides Sub ClearReceived()
        _silentPolls = 0
        SyncLock _rxBuffer
            _rxBuffer.Clear()
        End SyncLock
    End Sub

    Protected Overrides Async Function PollDeviceAsync(ct As CancellationToken) As Task
        WriteBytesToPort(BuildFrame({0, CommandStatus}))
        Dim answer As Byte() = Nothing
        Dim deadline As Date = Date.UtcNow.AddMilliseconds(ReplyWaitMs)
        Do
            Dim data As Byte() = ReadBytesFromPort()
            SyncLock _rxBuffer
                _rxBuffer.AddRange(data)
            End SyncLock
            answer = TakeFrame()
            If answer IsNot Nothing Then Exit Do
            Await Task.Delay(20, ct).ConfigureAwait(False)
        Loop While Date.UtcNow < deadline
        SyncLock _stateLock
            If answer IsNot Nothing AndAlso answer.Length >= 14 Then
                _silentPolls = 0
                If _model.Fault = NotAnsweringText Then _model.Fault = ""
                _model.FrequencyKhz = answer(5) + answer(6) * 256
                _model.Band = answer(7)
                _model.Orientation = answer(8)
                _model.Offset = answer(9)
                _model.MotorsMoving = answer(10)
                _model.ProgressCurrent = answer(11)
            Else
                _silentPolls += 1
                If _silentPolls >= SilentPollsForFault AndAlso Not _model.HasFault() Then _model.Fault = NotAnsweringText
            End If
        End SyncLock
        Publish()
    End Function

    ''' <summary>Takes the data of the next whole frame with a good checksum from the receive
    ''' buffer, unstuffed and without the checksum; Nothing while none is complete.</summary>
    Private Function TakeFrame() As Byte()
        SyncLock _rxBuffer
            Do
                Dim start As Integer = _rxBuffer.IndexOf(FrameStart)
                If start < 0 Then Return Nothing
                Dim [end] As Integer = _rxBuffer.IndexOf(FrameEnd, start)
                If [end] < 0 Then Return Nothing
                Dim raw As List(Of Byte) = _rxBuffer.GetRange(start + 1, [end] - start - 1)
                _rxBuffer.RemoveRange(0, [end] + 1)
                Dim data As New List(Of Byte)
                For i As Integer = 0 To raw.Count - 1
                    If raw(i) = FrameEscape AndAlso i + 1 < raw.Count Then
                        i += 1
                        data.Add(CByte(raw(i) + 128))
                    Else
                        data.Add(raw(i))
                    End If
                Next
                If data.Count < 2 Then Continue Do
                If Checksum(data.Take(data.Count - 1)) = data(data.Count - 1) Then Return data.Take(data.Count - 1).ToArray()
            Loop
        End SyncLock
    End Function

    Private Shared Function Checksum(data As IEnumerable(Of Byte)) As Byte
        Dim crc As Integer = 85
        For Each b As Byte In data
            crc = ((crc Xor b) + 1) And &HFF
        Next
        Return CByte(crc)
    End Function

    Private Shared Function BuildFrame(data As Byte()) As Byte()
        Dim frame As New List(Of Byte) From {FrameStart}
        For Each b As Byte In data.Concat({Checksum(data)})
            If b = FrameStart OrElse b = FrameEnd OrElse b = FrameEscape Then
                frame.Add(FrameEscape)
                frame.Add(CByte(b - 128))
            Else
                frame.Add(b)
            End If
        Next
        frame.Add(FrameEnd)
        Return frame.ToArray()
    End Function

    Protected Overrides Sub SendMove(freqKhz As Integer, direction As Integer, retract As Boolean)
        If retract Then
            WriteBytesToPort(BuildFrame({0, CommandRetract}))
        Else
            WriteBytesToPort(BuildFrame({0, CommandSetFrequency, CByte(freqKhz And &HFF), CByte((freqKhz >> 8) And &HFF), CByte(direction)}))
        End If
    End Sub

End Class
End Namespace
