Namespace CW1

''' <summary>One complete, checksum-verified UDI answer: command byte plus
''' unstuffed, checksum-free content.</summary>
Public NotInheritable Class MicroHamPacket
    Public Property Command As Byte
    Public Property Content As Byte() = Array.Empty(Of Byte)()
End Class

''' <summary>Incremental parser for the MicroHam UDI answer stream.  Feed it
''' raw bytes as they arrive; it reassembles EE-stuffed frames, verifies the
''' checksum and hands back completed packets.  Bytes outside a frame are
''' discarded until the next EE.</summary>
Public NotInheritable Class ClassMicroHamFrameReader

    Private Enum RxState
        Idle 'waiting for EE
        Body 'in size, content and checksum
    End Enum

    Private _state As RxState = RxState.Idle
    Private _pendingPrefix As Boolean = False 'EE seen; next byte decides
    Private _command As Byte
    Private ReadOnly _body As New List(Of Byte)(64) 'size, content, sum-lo, sum-hi (EE-escaping already resolved)

    Public Property ChecksumFailures As Integer 'frames dropped on checksum mismatch
    Public Property DiscardedBytes As Integer   'bytes dropped while searching for a command byte

    ''' <summary>
    ''' Reset leaves ChecksumFailures and DiscardedBytes unchanged.
    ''' </summary>
    Public Sub Reset()
        _state = RxState.Idle
        _pendingPrefix = False
        _body.Clear()
    End Sub

    ''' <summary>Parse the data; returns the packets completed by this call.</summary>
    Public Function Push(data As Byte(), count As Integer) As List(Of MicroHamPacket)
        Dim result As New List(Of MicroHamPacket)()
        If data Is Nothing Then Return result

        For i As Integer = 0 To Math.Min(count, data.Length) - 1
            Dim b As Byte = data(i)
            ' A byte after an EE is interpreted only now. EE EE is a data byte; EE followed by
            ' anything else starts a frame, with that byte as the command.
            If _pendingPrefix Then
                _pendingPrefix = False
                If b = &HEE Then
                    ' EE EE is an escaped EE data byte inside a frame;
                    ' outside a frame both bytes are dropped
                    If _state = RxState.Body Then
                        AcceptBodyByte(b, result)
                    Else
                        DiscardedBytes += 2
                    End If
                Else
                    ' EE cmd: frame start; the partial bytes of a
                    ' truncated frame are discarded
                    If _state = RxState.Body AndAlso _body.Count > 0 Then
                        DiscardedBytes += _body.Count
                    End If
                    _body.Clear()
                    ' Even mid-body, EE plus a non-EE byte restarts the frame. The unfinished
                    ' frame is never reported, either as a packet or as a checksum failure.
                    _command = b
                    _state = RxState.Body
                End If
            ElseIf b = &HEE Then
                _pendingPrefix = True
            ElseIf _state = RxState.Body Then
                AcceptBodyByte(b, result)
            Else
                DiscardedBytes += 1
            End If
        Next
        Return result
    End Function

    Private Sub AcceptBodyByte(b As Byte, result As List(Of MicroHamPacket))
        _body.Add(b)
        ' The first body byte is the size. Size 0 completes after 3 bytes (the size plus two
        ' checksum bytes); size 255 completes after 258.
        Dim size As Integer = _body(0)
        If _body.Count >= size + 3 Then 'all content bytes plus the two checksum bytes are in
            Dim sum As Integer = _command + size
            For i As Integer = 1 To size
                sum += _body(i)
            Next
            ' This is the same sum as BuildPacket: command + size + content, wrapped to 16 bits
            ' and compared with the little-endian checksum.
            sum = sum And &HFFFF
            Dim received As Integer = _body(size + 1) Or (CInt(_body(size + 2)) << 8)
            If sum = received Then
                ' With size 0 the bound is -1, which gives an empty array, so CopyTo is skipped.
                Dim content(size - 1) As Byte
                If size > 0 Then _body.CopyTo(1, content, 0, size)
                result.Add(New MicroHamPacket With {.Command = _command, .Content = content})
            Else
                ChecksumFailures += 1
            End If
            ' A bad frame is dropped, counted only in ChecksumFailures, and the reader waits for
            ' the next EE.
            _body.Clear()
            _state = RxState.Idle
        End If
    End Sub

End Class
End Namespace
