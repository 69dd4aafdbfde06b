Namespace CW1
''' <summary>
''' Renders keyed timings (ClassTiming: type 0 a tone, 1 a pause, length in µs) as 16-bit mono PCM
''' at 44.1 kHz. Element edges fall on the rounded running time, so long lists do not drift;
''' pauses of no length are left out, so the tones on both sides sound as one. Every tone rises and
''' falls over a 2 ms raised cosine (half the tone where it is shorter).
''' </summary>
Public Module TimingAudioRenderer
    Private Const Rate As Integer = 44100
    Private Const FadeSamples As Integer = 88
    Private Const Peak As Double = 32767 * 0.85

    ''' <summary>One run of tone or silence, in samples.</summary>
    Public Structure RenderItem
        Public IsTone As Boolean
        Public Samples As Integer
    End Structure

    ''' <summary>The runs of tone and silence of the timings, adjacent ones of a kind joined.</summary>
    Public Function BuildRenderItems(timings As List(Of ClassTiming)) As List(Of RenderItem)
        Dim items As New List(Of RenderItem)
        Dim elapsedUs As Long = 0, elapsedSamples As Long = 0
        For Each timing In timings
            If timing Is Nothing OrElse timing.TimingMicroSeconds <= 0 Then Continue For
            elapsedUs += timing.TimingMicroSeconds
            Dim endSample = CLng(Math.Round(elapsedUs * CDbl(Rate) / 1000000.0))
            Dim samples = CInt(endSample - elapsedSamples)
            elapsedSamples = endSample
            Dim isTone = timing.TimingType = 0
            If items.Count > 0 AndAlso items(items.Count - 1).IsTone = isTone Then
                items(items.Count - 1) = New RenderItem With {.IsTone = isTone, .Samples = items(items.Count - 1).Samples + samples}
            ElseIf samples > 0 Then
                items.Add(New RenderItem With {.IsTone = isTone, .Samples = samples})
            End If
        Next
        Return items
    End Function

    ''' <summary>The timings as a WAV file (44-byte header); no bytes at all when there are no timings.</summary>
    Public Function GenerateWavFromTimings(timings As List(Of ClassTiming), frequency As Double) As Byte()
        Dim items = BuildRenderItems(timings)
        Dim total = items.Sum(Function(item) item.Samples)
        If total = 0 Then Return Array.Empty(Of Byte)()
        Dim pcm(total - 1) As Short
        Dim position = 0
        For Each item In items
            If item.IsTone Then
                Dim fade = Math.Min(FadeSamples, item.Samples \ 2)
                For i = 0 To item.Samples - 1
                    Dim envelope = 1.0
                    If fade = 0 Then
                        envelope = 0
                    ElseIf i < fade Then
                        envelope = 0.5 * (1.0 - Math.Cos(Math.PI * i / fade))
                    ElseIf i >= item.Samples - fade Then
                        envelope = 0.5 * (1.0 - Math.Cos(Math.PI * (item.Samples - 1 - i) / fade))
                    End If
                    pcm(position + i) = CShort(Math.Sin(2 * Math.PI * frequency * (position + i) / Rate) * envelope * Peak)
                Next
            End If
            position += item.Samples
        Next
        Using stream As New MemoryStream(), writer As New BinaryWriter(stream)
            writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            writer.Write(36 + total * 2)
            writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            writer.Write(16)
            writer.Write(CShort(1))
            writer.Write(CShort(1))
            writer.Write(Rate)
            writer.Write(Rate * 2)
            writer.Write(CShort(2))
            writer.Write(CShort(16))
            writer.Write(Text.Encoding.ASCII.GetBytes("data"))
            writer.Write(total * 2)
            For Each sample In pcm
                writer.Write(sample)
            Next
            writer.Flush()
            Return stream.ToArray()
        End Using
    End Function
End Module
End Namespace
