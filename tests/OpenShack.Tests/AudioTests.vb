Imports CW1
Imports NAudio.Wave

''' <summary>Morse audio: what the players put out, measured on the samples.</summary>
Public Class AudioTests

    ''' <summary>Stands in for the sound device: takes every sample the player hands it.</summary>
    Private NotInheritable Class CapturingOutput
        Inherits SoundCardStandIn
        Friend Samples As Single()
        Friend Format As WaveFormat
        Protected Overrides Sub Take(source As IWaveProvider)
            Dim provider = source.ToSampleProvider()
            Format = provider.WaveFormat
            Dim all As New List(Of Single), block(4095) As Single
            Dim read = provider.Read(block, 0, block.Length)
            While read > 0
                all.AddRange(block.Take(read))
                read = provider.Read(block, 0, block.Length)
            End While
            Samples = all.ToArray()
        End Sub
    End Class

    ''' <summary>The tone and silence runs of mono samples in ms, starting with the first tone.</summary>
    Private Shared Function ToneRuns(output As CapturingOutput) As List(Of (Tone As Boolean, Ms As Double))
        Dim rate = output.Format.SampleRate
        ' A run of tone ends after 2 ms without a sample above the threshold (the sine's zero crossings are shorter).
        Dim hold = rate \ 500, quiet = hold, runs As New List(Of (Tone As Boolean, Ms As Double))
        Dim toneOn = False, start = 0
        For i = 0 To output.Samples.Length - 1
            quiet = If(Math.Abs(output.Samples(i)) > 0.05, 0, quiet + 1)
            Dim nowOn = quiet < hold
            If nowOn <> toneOn Then
                Dim edge = If(nowOn, i, i - hold + 1)
                If toneOn OrElse runs.Count > 0 Then runs.Add((toneOn, (edge - start) * 1000.0 / rate))
                start = edge
                toneOn = nowOn
            End If
        Next
        If toneOn Then runs.Add((True, (output.Samples.Length - start) * 1000.0 / rate))
        Return runs
    End Function

    Private Shared Function Play(text As String, wpm As Integer, farnsworthWpm As Integer) As CapturingOutput
        Dim output As New CapturingOutput()
        Dim player As New ClassMorsePlayer With {.Frequency = 700, .Volume = 0.8F, .PlaybackFactory = Function() output}
        Assert.True(player.PlayTextAsync(text, wpm, farnsworthWpm, False).Wait(5000))
        Return output
    End Function

    <Fact>
    Public Sub TimingAudioRendererSelfTest()
        SelfTestReport.AssertPassed(TestTimingAudioRenderer.RunTests())
    End Sub

    <Fact>
    Public Sub ListenPipelineSelfTest()
        SelfTestReport.AssertPassed(TestListenPipeline.RunTests())
    End Sub

    <Fact>
    Public Sub BluetoothCwSelfTest()
        SelfTestReport.AssertPassed(TestBluetoothCw.RunTestsAsync().GetAwaiter().GetResult())
    End Sub

    <Fact>
    Public Sub PileUpCompletionSelfTest()
        SelfTestReport.AssertPassed(TestPileUpCompletion.RunTests())
    End Sub

    <Fact>
    Public Sub MorsePlayerKeysWordAtDotLengthOfSpeed()
        ' PARIS at 20 WPM: dot 60 ms, dash 180 ms, 60 ms inside a letter, 180 ms between letters.
        Dim runs = ToneRuns(Play("PARIS", 20, -1))
        Dim expected = {60, 60, 180, 60, 180, 60, 60, 180, 60, 60, 180, 180, 60, 60, 180, 60, 60, 180,
                        60, 60, 60, 180, 60, 60, 60, 60, 60}
        Assert.Equal(expected.Length, runs.Count)
        For i = 0 To expected.Length - 1
            Assert.Equal(i Mod 2 = 0, runs(i).Tone)
            Assert.InRange(runs(i).Ms, expected(i) - 3, expected(i) + 3)
        Next
    End Sub

    <Fact>
    Public Sub MorsePlayerStretchesOnlyGapsForFarnsworthAndWords()
        ' 20 WPM with Farnsworth 10: letters keep the 60 ms dot, the letter gap takes three 120 ms
        ' dots and the word gap seven.
        Dim runs = ToneRuns(Play("E T", 20, 10))
        Assert.Equal(3, runs.Count)
        Assert.InRange(runs(1).Ms, 840 - 3, 840 + 3)
        runs = ToneRuns(Play("ET", 20, 10))
        Assert.InRange(runs(0).Ms, 57, 63)
        Assert.InRange(runs(1).Ms, 360 - 3, 360 + 3)
        Assert.InRange(runs(2).Ms, 177, 183)
    End Sub

End Class
