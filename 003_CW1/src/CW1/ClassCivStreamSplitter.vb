Namespace CW1
''' <summary>
''' Splits a raw CI-V byte stream into whole <c>FE FE ... FD</c> frames and routes each one:
''' frames sent by the external controller are dropped so the host never sees them, replies
''' addressed to the controller and scope waveform data go only to the dashboard tap, radio
''' broadcasts and frequency answers go to both, and everything else passes to the host unchanged.
''' </summary>
''' <remarks>
''' Whole-frame splitting keeps the host from ever receiving a partial frame.
'''
''' Pure data-in/data-out class with no knowledge of serial, TCP or WebSockets, so the routing
''' rules are unit-testable directly.
''' </remarks>
Friend NotInheritable Class ClassCivStreamSplitter

    Friend Enum FrameRoute
        ''' <summary>Not for our controller: pass to the host unchanged.</summary>
        Host
        ''' <summary>Feed to the dashboard only, never to the host.</summary>
        Tap
        ''' <summary>Pass to the host and also feed to the dashboard (radio broadcasts, frequency answers).</summary>
        Both
        ''' <summary>Sent by our external controller: never pass to the host.</summary>
        Drop
    End Enum

    ' Bounds the incomplete remainder held between reads: a frame start that has not closed
    ' within this many bytes is passed on to the host as raw bytes.
    Private Const MaxFrameBytes As Integer = 2048

    ''' <summary>
    ''' Holds bytes not yet passed on: an unclosed frame from its FE FE onward, or one trailing
    ''' 0xFE. Only Process, Reset and TakePending change it.
    ''' </summary>
    Private ReadOnly _pending As New List(Of Byte)

    ''' <summary>Drop any partial frame buffered from a previous read.</summary>
    Friend Sub Reset()
        _pending.Clear()
    End Sub

    ''' <summary>
    ''' Hand back the bytes buffered as an incomplete frame and clear the buffer.
    ''' </summary>
    Friend Function TakePending() As Byte()
        ' The array is copied before the clear so the caller keeps the bytes, and the next Process
        ' starts from an empty buffer.
        Dim pending = _pending.ToArray()
        _pending.Clear()
        Return pending
    End Function

    ''' <summary>
    ''' Processes one read's worth of bytes, returning the bytes to forward to the host and the
    ''' complete frames to feed the dashboard. Any incomplete trailing frame stays buffered for
    ''' the next call.
    ''' </summary>
    Friend Function Process(chunk As Byte(), count As Integer,
                            radioAddress As Byte, controllerAddress As Byte) As SplitResult
        Dim toHost As New List(Of Byte)(count)
        Dim toTap As New List(Of Byte())()
        ' Only the first count bytes of chunk are read, so count must not exceed its length. A
        ' count of 0 just re-scans what is already held.
        For i As Integer = 0 To count - 1
            _pending.Add(chunk(i))
        Next

        Dim index As Integer = 0
        Do While index < _pending.Count
            ' Find the next frame start (two back-to-back 0xFE bytes).
            Dim feFe As Integer = -1
            For j As Integer = index To _pending.Count - 2
                If _pending(j) = &HFE AndAlso _pending(j + 1) = &HFE Then feFe = j : Exit For
            Next
            If feFe < 0 Then
                ' No frame start in view. Raw non-CI-V traffic has no 0xFE, so pass it to the host
                ' at once. The last byte is held only if it could be the first half of a frame start.
                Dim heldLast As Integer = If(_pending(_pending.Count - 1) = &HFE, 1, 0)
                For j As Integer = index To _pending.Count - 1 - heldLast
                    toHost.Add(_pending(j))
                Next
                ' Leaving index before the held 0xFE keeps it in _pending, so a frame start split
                ' across two reads still pairs up on the next call.
                index = _pending.Count - heldLast
                Exit Do
            End If

            ' Bytes before the frame start aren't framed: raw device traffic, pass to the host.
            For j As Integer = index To feFe - 1
                toHost.Add(_pending(j))
            Next
            index = feFe

            Dim endIdx As Integer = -1
            For j As Integer = feFe + 2 To _pending.Count - 1
                If _pending(j) = &HFD Then endIdx = j : Exit For
            Next

            If endIdx < 0 Then
                If _pending.Count - feFe <= MaxFrameBytes Then Exit Do   ' frame may still be arriving
                ' A runaway frame: nothing has closed it within the cap, so pass everything held
                ' from the frame start on to the host as raw bytes.
                For j As Integer = feFe To _pending.Count - 1
                    toHost.Add(_pending(j))
                Next
                index = _pending.Count
                Exit Do
            End If

            Dim frame = _pending.GetRange(feFe, endIdx - feFe + 1).ToArray()
            Select Case Route(frame, radioAddress, controllerAddress)
                Case FrameRoute.Host    : toHost.AddRange(frame)
                Case FrameRoute.Tap     : toTap.Add(frame)
                Case FrameRoute.Both    : toHost.AddRange(frame) : toTap.Add(frame)
                Case FrameRoute.Drop    ' sent by our controller: never forward
            End Select
            index = endIdx + 1
        Loop

        ' Everything before index has been routed or passed on. What remains is the unclosed frame
        ' or the held 0xFE.
        _pending.RemoveRange(0, index)
        Return New SplitResult With {.ToHost = toHost.ToArray(), .ToTap = toTap}
    End Function

    ''' <summary>
    ''' Decide what to do with one complete frame. Pure: depends only on the frame and the two
    ''' addresses.
    ''' </summary>
    Friend Shared Function Route(frame As Byte(), radioAddress As Byte, controllerAddress As Byte) As FrameRoute
        Dim divert = FrameRoute.Host
        ' Skip FE FE; guard against a collision filler run inside the frame.
        Dim i As Integer = 2
        Do While i < frame.Length AndAlso frame(i) = &HFE : i += 1 : Loop
        ' Destination, source, command and FD need 4 bytes. For example, FE FE E0 94 03 FD leaves
        ' exactly 4 bytes after the start bytes and is decoded.
        If frame.Length - i < 4 Then Return FrameRoute.Host   ' too short to address-decode; let it pass
        Dim destination = frame(i)
        Dim source = frame(i + 1)
        Dim command = frame(i + 2)

        ' Order matters: the source test comes first, so a frame from the controller is dropped
        ' even when it is also addressed to the controller or matches a radio rule below.
        If source = controllerAddress Then
            divert = FrameRoute.Drop            ' ours: never let the host see it
        ElseIf destination = controllerAddress Then
            divert = FrameRoute.Tap             ' reply addressed to us
        ElseIf source = radioAddress AndAlso command = &H27 AndAlso frame.Length - i >= 5 AndAlso frame(i + 3) = 0 Then
            divert = FrameRoute.Tap             ' scope waveform (data, sub-cmd 0): dashboard only, never the host
        ElseIf source = radioAddress AndAlso destination = 0 Then
            divert = FrameRoute.Both            ' unsolicited radio broadcast
        ElseIf source = radioAddress AndAlso IsFrequencyAnswer(frame, i) Then
            divert = FrameRoute.Both            ' answer to a frequency query
        End If

        Return divert
    End Function

    ''' <summary>True when the frame at <paramref name="index"/> is a radio's answer to a
    ''' frequency read (<c>0x03</c>, 9 bytes from the address) or a selected-VFO frequency read
    ''' (<c>0x25</c> with sub-command <c>0</c>, 10 bytes from the address).</summary>
    Friend Shared Function IsFrequencyAnswer(frame As Byte(), index As Integer) As Boolean
        Dim remaining As Integer = frame.Length - index
        ' Destination, source and command take 3 bytes and FD takes 1. So 9 bytes leave 5 data
        ' bytes for 0x03, and 10 bytes leave a sub-command plus 5 for 0x25. Any other length is
        ' not an answer.
        If remaining < 9 Then Return False
        Select Case frame(index + 2)
            Case &H3 : Return remaining = 9
            Case &H25 : Return remaining = 10 AndAlso frame(index + 3) = 0
        End Select
        Return False
    End Function

    Friend Structure SplitResult
        ''' <summary>Bytes to write to the host (controller frames suppressed).</summary>
        Public ToHost As Byte()
        ''' <summary>Complete frames destined for the dashboard.</summary>
        Public ToTap As List(Of Byte())
    End Structure

End Class
End Namespace
