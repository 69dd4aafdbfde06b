' Buffers decoded PCM together with a byte stream in lockstep that marks each frame inside a tone
' span. AddSamples writes both buffers under one lock, and Read consumes the same byte count from
' each. CopyActivity then exposes the flags for the frames most recently read.
Imports NAudio.Wave

Namespace CW1

''' <summary>
''' Stores decoded PCM with an exact activity bitmap.  The bitmap is built from the tone
''' spans passed with each block, so playback never reconstructs CW edges from samples.
''' </summary>
Friend NotInheritable Class ClassCwMarkedBuffer
    Implements IWaveProvider, ICwSampleActivity

    Private ReadOnly _audio As BufferedWaveProvider
    Private ReadOnly _marks As BufferedWaveProvider
    Private ReadOnly _sync As New Object
    Private _last As Byte() = [Array].Empty(Of Byte)

    Friend Sub New(format As WaveFormat)
        _audio = New BufferedWaveProvider(format) With {.BufferDuration = TimeSpan.FromSeconds(10), .DiscardOnBufferOverflow = True}
        ' Both buffers have the same format, capacity and byte counts, so overflow discards the
        ' same amount from each.
        _marks = New BufferedWaveProvider(format) With {.BufferDuration = TimeSpan.FromSeconds(10), .DiscardOnBufferOverflow = True}
    End Sub

    Friend ReadOnly Property BufferedDuration As TimeSpan
        Get
            Return _audio.BufferedDuration
        End Get
    End Property

    Friend Sub ClearBuffer()
        SyncLock _sync
            _audio.ClearBuffer()
            _marks.ClearBuffer()
        End SyncLock
    End Sub

    Friend Sub AddSamples(buffer As Byte(), offset As Integer, count As Integer, spans As List(Of CwToneSpan))
        ' The activity array is count bytes long. Only the first byte of each frame is set, so it
        ' matches the audio byte for byte.
        Dim activity(count - 1) As Byte, frameSize = WaveFormat.BlockAlign
        For Each span In spans
            ' Span frames are relative to the start of this block and clamped to it. For example,
            ' a 4-byte frame with count 4000 gives 1000 frames, so a span from 990 of length 20
            ' marks frames 990 to 999.
            For i = CLng(Math.Max(0, span.FirstFrame)) To Math.Min(count \ frameSize, span.EndFrame) - 1
                activity(i * frameSize) = 1
            Next
        Next
        SyncLock _sync
            _audio.AddSamples(buffer, offset, count)
            _marks.AddSamples(activity, 0, count)
        End SyncLock
    End Sub

    Public ReadOnly Property WaveFormat As WaveFormat Implements IWaveProvider.WaveFormat
        Get
            Return _audio.WaveFormat
        End Get
    End Property

    Public Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
        SyncLock _sync
            If _last.Length < count Then _last = New Byte(count - 1) {}
            Dim result = _audio.Read(buffer, offset, count)
            ' The activity bytes land in _last so CopyActivity can report on exactly the frames
            ' just returned.
            _marks.Read(_last, 0, count)
            Return result
        End SyncLock
    End Function

    Public Sub CopyActivity(target As Boolean(), frames As Integer) Implements ICwSampleActivity.CopyActivity
        For i = 0 To frames - 1
            ' The frames argument must not exceed the frames covered by the last Read.
            target(i) = _last(i * WaveFormat.BlockAlign) <> 0
        Next
    End Sub
End Class

''' <summary>
''' A span covers FirstFrame inclusive to EndFrame exclusive. For example, New(10, 5) covers frames
''' 10 to 14 and sets EndFrame to 15.
''' </summary>
Friend Structure CwToneSpan
    Friend FirstFrame As Long
    Friend EndFrame As Long

    Friend Sub New(first As Long, count As Long)
        FirstFrame = first
        EndFrame = first + count
    End Sub
End Structure
End Namespace
