Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports CW1
Imports NAudio.Wave

''' <summary>Keyer, Box link, WinKeyer and serial keying: the self-test modules and the jobs.</summary>
<Collection("UDP 50444")>
Public Class KeyerTests

    <Fact>
    Public Sub HardwareSerialRecovery()
        SelfTestReport.AssertPassed(TestHardwareSerialRecovery.RunTests())
    End Sub

    <Fact>
    Public Sub SerialKeying()
        SelfTestReport.AssertPassed(TestSerialKeying.RunTests())
    End Sub

    <Fact>
    Public Async Function BluetoothCw() As Task
        SelfTestReport.AssertPassed(Await TestBluetoothCw.RunTestsAsync())
    End Function

    <Fact>
    Public Sub ChatBoxAudio()
        SelfTestReport.AssertPassed(TestChatBoxAudio.RunTests())
    End Sub

    ''' <summary>Stands in for the sound device: keeps the tone's on and off runs in ms.</summary>
    Private NotInheritable Class ToneRecorder
        Inherits SoundCardStandIn
        Friend ReadOnly Runs As New List(Of (Tone As Boolean, Ms As Integer))
        Friend ReadOnly Played As New ManualResetEventSlim(False)
        Protected Overrides Sub Take(source As IWaveProvider)
            Dim samples = source.ToSampleProvider()
            Dim perMs = samples.WaveFormat.SampleRate * samples.WaveFormat.Channels \ 1000
            Dim block(perMs - 1) As Single
            While samples.Read(block, 0, perMs) = perMs
                Dim tone = block.Any(Function(v) Math.Abs(v) > 0.02)
                If Runs.Count > 0 AndAlso Runs.Last().Tone = tone Then
                    Runs(Runs.Count - 1) = (tone, Runs.Last().Ms + 1)
                Else
                    Runs.Add((tone, 1))
                End If
            End While
            Played.Set()
        End Sub
        ''' <summary>The runs read as Morse at the dot length: "/" between words.</summary>
        Friend Function Morse(dotMs As Double) As String
            Dim text As New Text.StringBuilder()
            For Each run In Runs.SkipWhile(Function(r) Not r.Tone)
                If run.Tone Then
                    text.Append(If(run.Ms < 2 * dotMs, "."c, "-"c))
                ElseIf run.Ms > 5 * dotMs Then
                    text.Append(" / ")
                ElseIf run.Ms > 2 * dotMs Then
                    text.Append(" ")
                End If
            Next
            Return text.ToString().Trim(" "c, "/"c)
        End Function
    End Class

    ''' <summary>
    ''' PRINERIO's command line reaches a Keyer window whose command receiver is on, and the
    ''' Keyer carries it out: "CW CQ TEST" is keyed on the PC sidetone at the Keyer's speed.
    ''' </summary>
    <Fact>
    Public Sub KeyerCarriesOutPrinerioCommand()
        ClassGeneralSettingsStore.SuspendDiskWritesForTests = True
        Dim output As New ToneRecorder()
        Using keyer As New FormKeyer()
            keyer.Show()
            Dim player = DirectCast(GetType(FormKeyer).GetField("_sidetoneMorsePlayer", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(keyer), ClassMorsePlayer)
            player.PlaybackFactory = Function() output
            keyer.SwCommandListener.Checked = True
            PRINERIO.Program.Main(New String() {"CW", "CQ TEST"})
            Dim waited = Stopwatch.StartNew()
            While Not output.Played.IsSet AndAlso waited.ElapsedMilliseconds < 10000
                Windows.Forms.Application.DoEvents()
                Thread.Sleep(10)
            End While
            Assert.Equal("-.-. --.- / - . ... -", output.Morse(1200 / keyer.NumWpm.Value))
            keyer.SwCommandListener.Checked = False
        End Using
    End Sub

    ''' <summary>
    ''' A voice memory on the sound card's WinMM path (there is no Core Audio here): Record Mode
    ''' records F1 from the wave-in into Keyer/voice1.wav, and F1 plays with PTT keyed for its
    ''' length; a memory never recorded plays nothing and says so.
    ''' </summary>
    <Fact>
    Public Sub VoiceMemoryRecordsAndPlaysWithPtt()
        ClassGeneralSettingsStore.SuspendDiskWritesForTests = True
        SelfTestReport.OnOwnUiThread(
            Sub()
                Using keyer As New FormKeyer()
                    keyer.Show()
                    keyer.TabMain.SelectedTab = keyer.TabVoice
                    Assert.Equal("OpenShack stand-in input", keyer.CmbVoiceSource.Text)
                    keyer.BtnVoiceRecordMode.PerformClick()
                    keyer.BtnVoice1.PerformClick()
                    SelfTestReport.Pump(Function() False, 1000)
                    keyer.BtnVoice1.PerformClick()
                    keyer.BtnVoiceRecordMode.PerformClick()
                    Using recorded As New WaveFileReader(IO.Path.Combine(ClassAppDataPaths.GetRoot(), "Keyer", "voice1.wav"))
                        Assert.InRange(recorded.TotalTime.TotalMilliseconds, 800, 1300)
                    End Using
                    Dim played = Stopwatch.StartNew()
                    keyer.BtnVoice1.PerformClick()
                    Assert.Equal("● TX", keyer.LblVoicePttState.Text)
                    Assert.True(SelfTestReport.Pump(Function() keyer.LblVoicePttState.Text = "● RX", 5000), keyer.TxtLog.Text)
                    Assert.InRange(played.ElapsedMilliseconds, 800, 2500)
                    keyer.BtnVoice9.PerformClick()
                    Assert.Contains("F9: nothing recorded", keyer.TxtLog.Text)
                End Using
            End Sub)
    End Sub

    ''' <summary>
    ''' The Box link over TCP: a search on the configured address finds the Box, and its MAC and
    ''' firmware date come from its answers. The listener plays the Box on this machine.
    ''' </summary>
    <Fact>
    Public Sub BoxSearchOverTcpReadsIdentity()
        Dim box As New TcpListener(IPAddress.Loopback, ClassHardware.NETWORK_PORT)
        box.Start()
        Dim saved = (ClassGeneralSettingsStore.DoNotUseRENREDEXBox, ClassGeneralSettingsStore.HardwareConnectThroughNetwork,
                     ClassGeneralSettingsStore.HardwareIPAddress, ClassGeneralSettingsStore.SuspendDiskWritesForTests)
        Try
            ClassGeneralSettingsStore.SuspendDiskWritesForTests = True
            ClassGeneralSettingsStore.DoNotUseRENREDEXBox = False
            ClassGeneralSettingsStore.HardwareConnectThroughNetwork = True
            ClassGeneralSettingsStore.HardwareIPAddress = "127.0.0.1"
            Dim answering = Task.Run(Sub()
                                         Using client = box.AcceptTcpClient(), stream = client.GetStream()
                                             Dim reader As New IO.StreamReader(stream)
                                             Dim writer As New IO.StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                                             Do
                                                 Dim line = reader.ReadLine()
                                                 If line Is Nothing Then Exit Do
                                                 If line = "FW:SHOW" Then writer.WriteLine("<FW name=""OpenShack Box"" version=1.63 build=2026-03-01>")
                                                 If line = "MAC:SHOW" Then writer.WriteLine("<MAC 24:6F:28:0A:0B:0C>")
                                             Loop
                                         End Using
                                     End Sub)
            Assert.True(ClassHardware.Instance.HasConfiguredTarget)
            Assert.Equal(ClassHardware.BoxSearchResult.Found, ClassHardware.Instance.FindBoxOnUserRequest())
            Assert.Equal("24:6F:28:0A:0B:0C", ClassHardware.Instance.ConnectedDeviceMAC)
            Assert.Equal(New Date(2026, 3, 1), ClassHardware.Instance.FirmwareBuildDate.Value)
            answering.Wait(2000)
        Finally
            box.Stop()
            ClassGeneralSettingsStore.DoNotUseRENREDEXBox = saved.Item1
            ClassGeneralSettingsStore.HardwareConnectThroughNetwork = saved.Item2
            ClassGeneralSettingsStore.HardwareIPAddress = saved.Item3
            ClassGeneralSettingsStore.SuspendDiskWritesForTests = saved.Item4
        End Try
    End Sub

    ''' <summary>
    ''' A logger's WinKeyer session as the proxy serves it: host open gets the version, the
    ''' speed command sets the keyer, text goes to the send buffer and a status request is answered.
    ''' </summary>
    <Fact>
    Public Sub WinkeyHostProtocolFromLogger()
        Dim buffer As New ClassWinkeySendBuffer()
        Dim keyer As New ClassSoftwareCwKeyer(buffer)
        Dim upstream As New List(Of Byte)()
        Using parser As New ClassWinkeyHostParser(buffer, keyer, Sub(b As Byte) upstream.Add(b), Nothing, Nothing)
            parser.Feed(New Byte() {0, 2, 2, 32}, 4)
            Assert.Equal(CByte(23), upstream(0))
            Assert.Equal(32, keyer.HostWpm)
            parser.Feed(Text.Encoding.ASCII.GetBytes("cq"), 2)
            Assert.True(buffer.HasPending)
            upstream.Clear()
            parser.Feed(New Byte() {&H15}, 1)
            Assert.Equal(CByte(&HC4), upstream.Last())
            parser.Feed(New Byte() {&HA}, 1)
            Assert.False(buffer.HasPending)
        End Using
    End Sub

    ''' <summary>The software keyer keys a buffered text in Morse timing at the host speed.</summary>
    <Fact>
    Public Sub SoftwareKeyerKeysBufferedText()
        Dim buffer As New ClassWinkeySendBuffer()
        Dim keyer As New ClassSoftwareCwKeyer(buffer) With {.HostWpm = 60}
        Dim marks As New List(Of Double)()
        Dim done As New ManualResetEventSlim(False)
        keyer.OnSegment = Sub(down As Boolean, ms As Double)
                              If down Then SyncLock marks : marks.Add(ms) : End SyncLock
                          End Sub
        keyer.OnCharacterDone = Sub(c As Char) If c = "N"c Then done.Set()
        keyer.Start()
        Try
            For Each c In "AN"
                buffer.AppendCharacter(c)
            Next
            keyer.SignalWork()
            Assert.True(done.Wait(3000))
        Finally
            keyer.Stop()
        End Try
        ' A = .-, N = -. at 60 WPM: 20 ms dots, 60 ms dashes.
        Assert.Equal(New Double() {20, 60, 60, 20}, marks.Select(Function(m) Math.Round(m)).ToArray())
        Assert.Equal("AN", buffer.SentText)
    End Sub

    ''' <summary>WinKeyer pointer commands (positions from 1) edit what is not keyed yet, never what went out.</summary>
    <Fact>
    Public Sub SendBufferPointerEditsSpareKeyedPart()
        Dim buffer As New ClassWinkeySendBuffer()
        For Each c In "DL3CCA"
            buffer.AppendCharacter(c)
        Next
        Dim entry As New ClassWinkeySendBuffer.Entry()
        buffer.TryLockNext(entry)
        buffer.TryLockNext(entry)
        buffer.PointerMoveOverwrite(1)
        buffer.AppendCharacter("X"c)
        buffer.PointerMoveOverwrite(3)
        buffer.AppendCharacter("2"c)
        buffer.PointerMoveAppend(6)
        Do While buffer.TryLockNext(entry)
        Loop
        Assert.Equal("DL2CC", buffer.SentText)
        ' Nulls put in overwrite mode take the places they land on.
        buffer.Clear()
        For Each c In "TU5NN"
            buffer.AppendCharacter(c)
        Next
        buffer.PointerMoveOverwrite(3)
        buffer.PointerInsertNulls(1)
        Do While buffer.TryLockNext(entry)
        Loop
        Assert.Equal("TUNN", buffer.SentText)
    End Sub

    <Fact>
    Public Sub BoxAudioEnhancements()
        SelfTestReport.AssertPassed(TestBoxAudioEnhancements.RunTests())
    End Sub

    <Fact>
    Public Sub PaddleOverEnd()
        SelfTestReport.AssertPassed(TestPaddleOverEnd.RunTests())
    End Sub

    <Fact>
    Public Sub SimBoxOperatorEdges()
        SelfTestReport.AssertPassed(TestSimBoxOperatorEdges.RunTests())
    End Sub

End Class
