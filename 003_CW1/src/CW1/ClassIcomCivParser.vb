' Turns a serial byte stream into CI-V frames and builds outgoing ones. Bytes from each
' ProcessBytes call are appended to one locked buffer. Frames run from an FE FE preamble to an FD
' end byte and are split into address, command, subcommand and data fields. A frame cut across
' reads waits in the buffer for the next call, and Reset discards that pending state.
Namespace CW1
Public Class ClassIcomCivParser
    Private ReadOnly _buffer As New List(Of Byte)
    Private ReadOnly _lock As New Object()
    Private Const MaxBufferSize As Integer = 8192
    Private Const CivPreamble As Byte = &HFE
    Private Const CivEnd As Byte = &HFD

    Public Class CivFrame
        Public Property DestinationAddress As Byte
        Public Property SourceAddress As Byte
        Public Property Command As Byte
        Public Property SubCommand As Byte
        Public Property Data As Byte()
        Public Property RawFrame As Byte()
    End Class

    Public Function ProcessBytes(data As Byte()) As List(Of CivFrame)
        Dim frames As New List(Of CivFrame)()

        If data Is Nothing OrElse data.Length = 0 Then Return frames

        SyncLock _lock
            _buffer.AddRange(data)

            ' Past 8192 bytes only the newest 4096 are kept, even if that cuts a frame; for
            ' example, 9000 buffered bytes lose their first 4904.
            If _buffer.Count > MaxBufferSize Then
                Dim removeCount = _buffer.Count - 4096
                _buffer.RemoveRange(0, removeCount)
            End If

            While True
                Dim preambleIdx = FindPreamble()
                If preambleIdx < 0 Then
                    ' With no preamble found, the last byte is kept because it may be the first FE
                    ' of a preamble split across reads.
                    If _buffer.Count > 1 Then
                        _buffer.RemoveRange(0, _buffer.Count - 1)
                    End If
                    Exit While
                End If

                If preambleIdx > 0 Then _buffer.RemoveRange(0, preambleIdx)

                ' The search starts at index 2 to skip the preamble itself; with no FD yet the
                ' frame is incomplete and stays buffered.
                Dim endIdx = _buffer.IndexOf(CivEnd, 2)
                If endIdx < 0 Then Exit While

                Dim frameLen = endIdx + 1
                Dim frameBytes(frameLen - 1) As Byte
                _buffer.CopyTo(0, frameBytes, 0, frameLen)
                _buffer.RemoveRange(0, frameLen)

                ' Frames under 6 bytes (FE FE dest src cmd FD) are removed from the buffer but not
                ' returned.
                If frameLen >= 6 Then
                    Dim frame As New CivFrame()
                    frame.RawFrame = frameBytes
                    frame.DestinationAddress = frameBytes(2)
                    frame.SourceAddress = frameBytes(3)
                    frame.Command = frameBytes(4)

                    If frameLen >= 7 Then
                        frame.SubCommand = frameBytes(5)
                        ' Data excludes the 6 header bytes and the end byte, so a 9-byte frame
                        ' yields 2 data bytes.
                        Dim payloadLen = frameLen - 7
                        If payloadLen > 0 Then
                            Dim payload(payloadLen - 1) As Byte
                            Array.Copy(frameBytes, 6, payload, 0, payloadLen)
                            frame.Data = payload
                        Else
                            frame.Data = Array.Empty(Of Byte)()
                        End If
                    Else
                        frame.SubCommand = 0
                        frame.Data = Array.Empty(Of Byte)()
                    End If

                    frames.Add(frame)
                End If
            End While
        End SyncLock

        Return frames
    End Function

    Public Sub Reset()
        SyncLock _lock
            _buffer.Clear()
        End SyncLock
    End Sub

    Private Function FindPreamble() As Integer
        ' The loop stops at Count-2 so i+1 stays in range; callers hold the lock.
        For i As Integer = 0 To _buffer.Count - 2
            If _buffer(i) = CivPreamble AndAlso _buffer(i + 1) = CivPreamble Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The subcommand byte is always written, so parsing this frame puts it in SubCommand rather
    ''' than Data.
    ''' </summary>
    Public Shared Function BuildCommand(radioAddress As Byte, controllerAddress As Byte,
                                        command As Byte, subCommand As Byte,
                                        Optional data As Byte() = Nothing) As Byte()
        Dim frame As New List(Of Byte)
        frame.Add(CivPreamble)
        frame.Add(CivPreamble)
        frame.Add(radioAddress)
        frame.Add(controllerAddress)
        frame.Add(command)
        frame.Add(subCommand)

        If data IsNot Nothing Then
            frame.AddRange(data)
        End If

        frame.Add(CivEnd)

        Return frame.ToArray()
    End Function
End Class
End Namespace
