Imports CW1

''' <summary>The Audio Decoder and the TX Decoder: turning keyed timings into text.</summary>
Public Class DecoderTests

    ''' <summary>A 20 WPM buffer of "CQ DE DL1ABC" (marks and the pauses after them, as the capture
    ''' writes them) decodes to that text once the decoder has read the marks and the pauses.</summary>
    <Fact>
    Public Sub DecodesAGeneratedCwBuffer()
        Const dotUs As Long = 60000
        Dim timings As New List(Of ClassTiming)
        For Each word In "CQ DE DL1ABC".Split(" "c)
            For Each ch In word
                Dim pattern = ClassCwMorseCode.PatternForChar(ch.ToString())
                For i = 0 To pattern.Length - 1
                    timings.Add(New ClassTiming With {.TimingType = TimingType.Signal, .TimingMicroSeconds = If(pattern(i) = "-"c, 3, 1) * dotUs})
                    timings.Add(New ClassTiming With {.TimingType = TimingType.Pause, .TimingMicroSeconds = If(i < pattern.Length - 1, 1, 3) * dotUs})
                Next
            Next
            timings(timings.Count - 1).TimingMicroSeconds = 7 * dotUs
        Next
        Dim lock As New Object
        Dim decoder As New MorseDecoder(New MorseTimingAnalyzer())
        decoder.AssignDotDash(timings, lock, 0, 0)
        decoder.AssignPauseTypes(timings, lock, New List(Of Double) From {dotUs, dotUs * 1.5, dotUs * 5}, dotUs, 3 * dotUs)
        Dim table As New MorseTable()
        Dim text = String.Concat(decoder.DecodePauseCharacters(timings, lock,
            Function(elements)
                For Each element In elements
                    If element = EnumMorseElement.Dit Then table.RecordDit() Else table.RecordDah()
                Next
                Return table.RetrieveSymbol()
            End Function))
        Assert.Equal("CQ DE DL1ABC ", text)
        ' Decoded characters are not decoded again.
        Assert.Empty(decoder.DecodePauseCharacters(timings, lock, Function(elements) "?"))
    End Sub

    <Fact>
    Public Sub AudioDecoderWaterfall()
        SelfTestReport.AssertPassed(TestAudioDecoderWaterfall.RunTests())
    End Sub

    <Fact>
    Public Sub RemoteTxStreamPretraining()
        SelfTestReport.AssertPassed(TestRemoteTxStreamPretraining.RunTests())
    End Sub

    ''' <summary>The full SCP.DB that the module also checks is served by no registry here.</summary>
    <SkippableFact>
    Public Sub MasterScpList()
        Skip.IfNot(IO.File.Exists(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ClassMasterScpList).Assembly.Location), "Resources", "SCP.DB")),
                   "Resources/SCP.DB (the full Super Check Partial database) is not shipped")
        SelfTestReport.AssertPassed(TestMasterScpList.RunTests())
    End Sub

End Class
