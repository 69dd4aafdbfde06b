Imports System
Imports System.Collections.Generic

Namespace CW1
''' <summary>
''' Re-synchronizes ACOM Serial Protocol frames from the raw serial stream.
''' Frames may arrive back to back with no framing gaps,
''' so frames are carved out byte by byte using the protocol's length field:
''' scan to a 0x55 start byte, read the total length, wait for the whole
''' frame, verify the checksum - and only then accept it.
''' Bytes between frames and checksum-failed candidate frames are discarded.
''' </summary>
Public NotInheritable Class ClassAcomSFrameReader
    ''' <summary>
    ''' The buffer starts empty. _count is the number of valid bytes at the front of _buffer.
    ''' </summary>
    Public Sub New()
        _count = 0
    End Sub

    ' Largest known frame is telemetry (72 bytes); 288 leaves generous headroom.
    Private ReadOnly _buffer(ClassAcomSProtocol.MaxFrameLength * 4 - 1) As Byte
    Private _count As Integer

    ''' <summary>
    ''' Counts candidates that had a plausible header but a bad checksum.
    ''' </summary>
    Public Property ChecksumFailures As Integer

    Public Property DiscardedBytes As Integer

    ''' <summary>
    ''' Push newly received bytes and return every frame that completed, in
    ''' arrival order. Each returned array is an independent copy.
    ''' </summary>
    Public Function Push(data As Byte(), count As Integer) As List(Of Byte())
        Dim frames As New List(Of Byte())
        Dim i = 0
        Do While i < count
            Dim space = _buffer.Length - _count
            ' Every byte dropped here is counted in DiscardedBytes before the buffer is reused.
            If space = 0 Then
                ' Buffer full without a recognizable frame - drop it and resync.
                DiscardedBytes += _count
                _count = 0
                space = _buffer.Length
            End If
            ' Input larger than the free space is copied in chunks, and Extract runs after each
            ' chunk to make room. count must not exceed data.Length.
            Dim chunk = Math.Min(space, count - i)
            Array.Copy(data, i, _buffer, _count, chunk)
            _count += chunk
            i += chunk
            Extract(frames)
        Loop
        Return frames
    End Function

    ''' <summary>Discard any partial frame.</summary>
    Public Sub Reset()
        _count = 0
    End Sub

    Private Sub Extract(frames As List(Of Byte()))
        Dim p = 0
        Do
            ' Seek the next start byte; everything before it is noise.
            Do While p < _count AndAlso _buffer(p) <> ClassAcomSProtocol.StartByte
                p += 1
                DiscardedBytes += 1
            Loop

            ' Minimum header: start byte, message id, length.
            If _count - p < 3 Then Exit Do

            Dim length As Integer = _buffer(p + 2)
            ' Known ids must carry their exact length. This rejects 0x55 bytes inside a payload
            ' that only look like a start byte.
            Dim expected = ClassAcomSProtocol.ExpectedLength(_buffer(p + 1))
            Dim plausible = length >= ClassAcomSProtocol.MinFrameLength AndAlso
                            length <= ClassAcomSProtocol.MaxFrameLength AndAlso
                            (expected = 0 OrElse expected = length)
            If Not plausible Then
                ' Not a real start byte inside a frame - skip it and resync.
                p += 1
                DiscardedBytes += 1
                Continue Do
            End If

            ' A plausible but incomplete frame stays at p until more bytes arrive.
            If _count - p < length Then Exit Do ' wait for the rest

            If ClassAcomSProtocol.IsChecksumValid(_buffer, p, length) Then
                Dim frame(length - 1) As Byte
                Array.Copy(_buffer, p, frame, 0, length)
                frames.Add(frame)
                p += length
            Else
                ChecksumFailures += 1
                ' Only one byte is skipped, because a real frame may begin inside the rejected
                ' candidate.
                p += 1
                DiscardedBytes += 1
            End If
        Loop

        ' Unconsumed bytes move to the front so the next Push appends after them.
        If p > 0 Then
            _count -= p
            If _count > 0 Then
                Array.Copy(_buffer, p, _buffer, 0, _count)
            End If
        End If
    End Sub
End Class
End Namespace
