' Plays one finite CW preview behind a noise lead-in and can replace the audio between its marks
' with noise. Read zero-fills the lead-in and pulls the rest of the block from the source. A frame
' cursor that starts negative then walks forward through the sorted spans, and noise goes into gap
' frames. The noise fades over 88 frames toward every span edge and toward the start.
Imports NAudio.Wave

Namespace CW1

''' <summary>
''' Overlays shaped noise on one finite CW preview, using its exact mark geometry.
''' </summary>
Friend NotInheritable Class ClassCwFiniteGapProvider
    Implements ISampleProvider

    Private ReadOnly _source As ISampleProvider
    Private ReadOnly _marks As List(Of CwToneSpan)
    Private ReadOnly _getVolume As Func(Of Single)
    ''' <summary>
    ''' The fixed seed gives every preview the same noise sequence.
    ''' </summary>
    Private ReadOnly _random As New Random(78433)
    Private ReadOnly _preFrames As Integer
    Private ReadOnly _replaceGaps As Boolean
    Private _position As Long
    Private _markIndex As Integer

    Friend Sub New(source As IWaveProvider, marks As List(Of CwToneSpan), volume As Func(Of Single),
                   Optional preNoiseMs As Integer = 150, Optional replaceGaps As Boolean = True)
        _source = source.ToSampleProvider
        If _source.WaveFormat.SampleRate <> ClassCwGapMixer.SampleRate Then
            Throw New NotSupportedException("CW previews require 44.1 kHz PCM.")
        End If
        _marks = marks
        _getVolume = volume
        _replaceGaps = replaceGaps
        ' At 44.1 kHz there are 44.1 frames per millisecond, so the default 150 ms gives 6615
        ' lead-in frames.
        _preFrames = CInt(Clamp(preNoiseMs, 0, 1000) * 44.1)
        ' Negative positions are lead-in, and position 0 is the source's first frame, which is the
        ' origin of the span frame numbers.
        _position = -_preFrames
    End Sub

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return _source.WaveFormat
        End Get
    End Property

    Public Function Read(buffer As Single(), offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        Dim channels = WaveFormat.Channels, frames = count \ channels
        Dim preframes = CInt(Math.Min(CLng(frames), Math.Max(0, -_position)))
        [Array].Clear(buffer, offset, preframes * channels)
        Dim complete = _source.Read(buffer, offset + preframes * channels, (frames - preframes) * channels) \ channels
        Dim volume As Single = ClassCwGapMixer.Peak * Clamp(_getVolume(), 0, 1)
        For i = 0 To preframes + complete - 1
            ' The index only moves forward, so spans must be in ascending order; a span is passed
            ' once its exclusive end is at or before the cursor.
            While _markIndex < _marks.Count AndAlso _marks(_markIndex).EndFrame <= _position
                _markIndex += 1
            End While
            Dim remaining As Long = 88
            If _markIndex < _marks.Count Then remaining = Math.Min(remaining, _marks(_markIndex).FirstFrame - _position)
            If _markIndex > 0 Then remaining = Math.Min(remaining, _position - _marks(_markIndex - 1).EndFrame + 1)
            ' This is the distance to the nearest edge, capped at 88. For example, 44 frames
            ' before a span start gives quiet 0.5, and the first lead-in frame or the first frame
            ' after a span end gives 1/88.
            remaining = Math.Min(remaining, _position + _preFrames + 1)
            Dim quiet = Clamp(remaining / 88.0F, 0, 1)
            Dim noise As Single = CSng((_random.NextDouble * 2 - 1) * volume * quiet)
            ' Only gap frames, before the current span or after the last one, are overwritten.
            ' This always happens during the lead-in, and afterwards only when replaceGaps is set;
            ' a random value is drawn on every frame either way.
            If (_markIndex >= _marks.Count OrElse _marks(_markIndex).FirstFrame > _position) AndAlso
               (_replaceGaps OrElse _position < 0) Then
                For channel = 0 To channels - 1
                    buffer(offset + i * channels + channel) = noise
                Next
            End If
            _position += 1
        Next
        Return (preframes + complete) * channels
    End Function
End Class
End Namespace
