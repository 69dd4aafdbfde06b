Imports System.Net
Imports System.Threading
Imports CW1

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
    Public Sub ChatBoxAudio()
        SelfTestReport.AssertPassed(TestChatBoxAudio.RunTests())
    End Sub

    ''' <summary>PRINERIO's command line reaches the Keyer's receiver on 50444 as one command.</summary>
    <Fact>
    Public Sub CommandReceiverTakesPrinerioCommand()
        Using listener As New ClassRemoteConnectCommandListener()
            Dim received As String = Nothing
            Dim arrived As New ManualResetEventSlim(False)
            AddHandler listener.CommandReceived, Sub(command As String)
                                                     received = command
                                                     arrived.Set()
                                                 End Sub
            Assert.Equal("", listener.Start())
            PRINERIO.Program.Main(New String() {"CW", "CQ TEST"})
            Assert.True(arrived.Wait(5000), "no command arrived")
            Assert.Equal("CW CQ TEST", received)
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

    ''' <summary>WinKeyer pointer commands edit what is not keyed yet, never what went out.</summary>
    <Fact>
    Public Sub SendBufferPointerEditsSpareKeyedPart()
        Dim buffer As New ClassWinkeySendBuffer()
        For Each c In "DL3CCA"
            buffer.AppendCharacter(c)
        Next
        Dim entry As New ClassWinkeySendBuffer.Entry()
        buffer.TryLockNext(entry)
        buffer.TryLockNext(entry)
        buffer.PointerMoveOverwrite(0)
        buffer.AppendCharacter("X"c)
        buffer.PointerMoveOverwrite(2)
        buffer.AppendCharacter("2"c)
        buffer.PointerMoveAppend(5)
        Do While buffer.TryLockNext(entry)
        Loop
        Assert.Equal("DL2CC", buffer.SentText)
    End Sub

End Class
