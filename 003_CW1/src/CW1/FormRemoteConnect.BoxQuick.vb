Imports System.Globalization

Namespace CW1
Partial Public Class FormRemoteConnect

    Private Const BoxQueryAnswerMs As Integer = 1500
    Private Const BoxClickAnswerMs As Integer = 2500
    Private Const BoxStatsWindowSeconds As Double = 3

    ''' <summary>The Box's quick settings as the CW / PTT card shows them.</summary>
    Private ReadOnly _boxQuickSettings As New ClassBoxQuickSettings()
    ''' <summary>The Box's port, held while no CW&amp;PTT session relays the Box, so the card can read and set it.</summary>
    Private WithEvents _boxIdleLink As New ClassBoxIdleLink()
    Private WithEvents _boxIdleWatchdog As New Timer() With {.Interval = 2000}
    ''' <summary>True while the card reads the Box over the held port.</summary>
    Private _boxQuickSettingsIdle As Boolean
    ''' <summary>True while the held port is wanted: the watchdog brings it back after a loss.</summary>
    Private _boxIdleWanted As Boolean
    Private _boxIdleOpening As Boolean
    Private _boxIdleListedTicks As Integer
    ' The relay's state, as the CW / PTT card goes by it.
    Private _isRENREDEXStarted As Boolean
    Private _isRenredexStartedDeviceless As Boolean
    Private _isRenredexStartedOnSerialKeying As Boolean
    Private _isRENREDEXError As Boolean
    Private _boxStatsUntilUtc As DateTime

    ''' <summary>Stand-ins for the Box hardware checks; Nothing uses the Box of the hardware settings.</summary>
    Public Property BoxDirectHardwareOverride As Func(Of Boolean)
    Public Property BoxIdleDeviceOverride As IRenredexLocalInterface
    Public Property BoxIdleWakeOverride As Func(Of Boolean)
    Public Property BoxIdlePortPresentOverride As Func(Of Boolean)

    Private Function IsBoxDirectHardware() As Boolean
        If BoxDirectHardwareOverride IsNot Nothing Then Return BoxDirectHardwareOverride.Invoke()
        Return ClassHardware.Instance.HasConfiguredTarget AndAlso Not ClassGeneralSettingsStore.HardwareConnectThroughNetwork
    End Function

    Private Function IsBoxPortPresent() As Boolean
        If BoxIdlePortPresentOverride IsNot Nothing Then Return BoxIdlePortPresentOverride.Invoke()
        Return ClassBoxIdleLink.PortPresent(ClassHardware.ConfiguredPortName())
    End Function

    ''' <summary>Wakes a Box that sleeps in WinKey mode (the boot wake of the hardware search).</summary>
    Private Function WakeBox() As Boolean
        If BoxIdleWakeOverride IsNot Nothing Then Return BoxIdleWakeOverride.Invoke()
        ClassHardware.Instance.ResetBootWakeState()
        Return ClassHardware.Instance.FindBoxOnUserRequest() = ClassHardware.BoxSearchResult.Found
    End Function

    Private Function OpenBoxIdleLink() As Boolean
        If BoxIdleDeviceOverride IsNot Nothing Then Return _boxIdleLink.OpenVirtual(BoxIdleDeviceOverride)
        Return _boxIdleLink.Open(ClassHardware.ConfiguredPortName())
    End Function

    ''' <summary>The rows read the relayed Box while CW&amp;PTT runs on a Box of its own.</summary>
    Private ReadOnly Property IsBoxRelayReadable As Boolean
        Get
            Return _isRENREDEXStarted AndAlso Not _isRenredexStartedDeviceless AndAlso Not _isRenredexStartedOnSerialKeying AndAlso Not _isRENREDEXError
        End Get
    End Property

    ''' <summary>
    ''' Asks the Box for its settings again: over the relay while CW&amp;PTT runs, else over the
    ''' held port when the Box is wired to this PC.
    ''' </summary>
    Private Sub RefreshBoxQuickSettings(reason As String, attempt As Integer)
        _boxQuickSettings.Reset()
        If IsBoxRelayReadable Then
            SendBoxQueries()
        ElseIf Not _isRENREDEXStarted AndAlso IsBoxDirectHardware() Then
            _boxIdleWanted = True
            If Not _boxIdleLink.IsOpen Then
                OpenBoxIdleAccessAsync(reason)
            Else
                SendBoxQueries()
            End If
        End If
        UpdateBoxQuickSettingRows()
    End Sub

    Private Sub SendBoxQueries()
        For Each query In ClassBoxQuickSettings.QueryCommands
            SendBoxCommand(query)
        Next
    End Sub

    ''' <summary>One command to the Box the rows read: the held port or the relay; False when none takes it.</summary>
    Private Function SendBoxCommand(command As String) As Boolean
        If _boxQuickSettingsIdle Then Return _boxIdleLink.WriteLine(command)
        If IsBoxRelayReadable Then Return _renredexService.WriteToDevice(System.Text.Encoding.ASCII.GetBytes(command & vbCrLf))
        Return False
    End Function

    ''' <summary>
    ''' Opens the held port and reads the Box; a Box that does not answer gets one wake and a second
    ''' try, after which the port is given back.
    ''' </summary>
    Private Async Sub OpenBoxIdleAccessAsync(reason As String)
        If _boxIdleOpening Then Return
        _boxIdleOpening = True
        Try
            For attempt = 0 To 1
                If Not _boxIdleWanted Then Return
                If Not OpenBoxIdleLink() Then
                    AppendLog("Box port not opened: " & _boxIdleLink.LastError)
                    Return
                End If
                _boxIdleListedTicks = 0
                _boxQuickSettingsIdle = True
                _boxQuickSettings.Reset()
                SendBoxQueries()
                Dim clock = Stopwatch.StartNew()
                While Not BoxAnswered() AndAlso clock.ElapsedMilliseconds < BoxQueryAnswerMs AndAlso _boxQuickSettingsIdle
                    Await Task.Delay(20)
                End While
                If BoxAnswered() Then
                    UpdateBoxQuickSettingRows()
                    Return
                End If
                CloseBoxIdleLink()
                If attempt = 0 Then
                    AppendLog("The Box did not answer (" & reason & "): waking it.")
                    Await Task.Run(Function() WakeBox())
                End If
            Next
            AppendLog("The Box does not answer: its port is given back.")
            _boxIdleWanted = False
        Finally
            _boxIdleOpening = False
            UpdateBoxQuickSettingRows()
        End Try
    End Sub

    Private Function BoxAnswered() As Boolean
        Return [Enum].GetValues(GetType(ClassBoxQuickSettings.Setting)).Cast(Of ClassBoxQuickSettings.Setting)().
            Any(Function(w) _boxQuickSettings.GetReported(w).HasValue)
    End Function

    Private Sub CloseBoxIdleLink()
        _boxQuickSettingsIdle = False
        _boxIdleLink.Close()
        _boxIdleListedTicks = 0
        _boxQuickSettings.Reset()
        UpdateBoxQuickSettingRows()
    End Sub

    ''' <summary>Gives the held port back, e.g. to the relay of a starting CW&amp;PTT session.</summary>
    Private Sub EndBoxIdleAccess(reason As String)
        _boxIdleWanted = False
        If _boxIdleLink.IsOpen Then AppendLog("Box port released: " & reason)
        CloseBoxIdleLink()
    End Sub

    ''' <summary>Watches the held port: an unplugged Box closes it; listed again on two ticks (the Box boots), it is reopened.</summary>
    Public Sub BoxIdleWatchdogTick()
        If Not _boxIdleWanted OrElse _boxIdleOpening Then Return
        If Not IsBoxPortPresent() Then
            If _boxIdleLink.IsOpen Then
                AppendLog("Box port no longer listed: closed.")
                CloseBoxIdleLink()
            End If
            _boxIdleListedTicks = 0
            Return
        End If
        If _boxIdleLink.IsOpen Then Return
        _boxIdleListedTicks += 1
        If _boxIdleListedTicks >= 2 Then OpenBoxIdleAccessAsync("port listed again")
    End Sub

    Private Sub BoxIdleWatchdog_Tick(sender As Object, e As EventArgs) Handles _boxIdleWatchdog.Tick
        BoxIdleWatchdogTick()
    End Sub

    Private Sub BoxIdleLink_LineReceived(line As String) Handles _boxIdleLink.LineReceived
        FeedSentTextDecoders(line)
        If InvokeRequired Then
            BeginInvokeSafe(Sub() ApplyBoxLine(line))
        Else
            ApplyBoxLine(line)
        End If
    End Sub

    Private Sub BoxIdleLink_Lost(reason As String) Handles _boxIdleLink.Lost
        BeginInvokeSafe(Sub()
                            AppendLog("Box port lost: " & reason)
                            CloseBoxIdleLink()
                        End Sub)
    End Sub

    ''' <summary>A line of the Box the rows read: its settings on the card, and the stats window's answers.</summary>
    Private Sub ApplyBoxLine(line As String)
        If DateTime.UtcNow < _boxStatsUntilUtc Then txtBoxStats.AppendText(line & Environment.NewLine)
        Dim changes = _boxQuickSettings.ApplyLine(line)
        If changes.Length > 0 Then AppendLog("Box: " & changes)
        UpdateBoxQuickSettingRows()
    End Sub

    ''' <summary>One -/+ press: the Box gets the new value and the card shows the Box's answer, never its own guess.</summary>
    Public Sub StepBoxQuickSetting(which As ClassBoxQuickSettings.Setting, direction As Integer)
        If Not _boxQuickSettingsIdle AndAlso Not IsBoxRelayReadable Then Return
        Dim command As String = Nothing
        If Not _boxQuickSettings.TryStep(which, direction, TickCount64, command) Then Return
        Dim viaIdle = _boxQuickSettingsIdle
        If Not SendBoxCommand(command) Then Return
        If viaIdle Then AwaitBoxClickAnswerAsync(which, CInt(command.Substring(command.LastIndexOf(":"c) + 1)))
    End Sub

    ''' <summary>A click the held Box does not answer: the port is opened again (with one wake when still silent).</summary>
    Private Async Sub AwaitBoxClickAnswerAsync(which As ClassBoxQuickSettings.Setting, target As Integer)
        Await Task.Delay(BoxClickAnswerMs)
        If Not _boxQuickSettingsIdle OrElse _boxIdleOpening OrElse _boxQuickSettings.GetReported(which) = target Then Return
        AppendLog("The Box did not answer a setting: its port is opened again.")
        CloseBoxIdleLink()
        OpenBoxIdleAccessAsync("no answer to a setting")
    End Sub

    ''' <summary>The five rows show while a Box answers; each -/+ only while it still moves the value.</summary>
    Private Sub UpdateBoxQuickSettingRows()
        Dim shown = (_boxQuickSettingsIdle OrElse IsBoxRelayReadable) AndAlso BoxAnswered()
        Dim rows = {(ClassBoxQuickSettings.Setting.SidetoneHz, lblBoxToneCaption, btnBoxToneDown, lblBoxToneValue, btnBoxToneUp),
                    (ClassBoxQuickSettings.Setting.SidetoneVolume, lblBoxToneVolCaption, btnBoxToneVolDown, lblBoxToneVolValue, btnBoxToneVolUp),
                    (ClassBoxQuickSettings.Setting.Headphones, lblBoxPhonesCaption, btnBoxPhonesDown, lblBoxPhonesValue, btnBoxPhonesUp),
                    (ClassBoxQuickSettings.Setting.Speaker, lblBoxSpeakerCaption, btnBoxSpeakerDown, lblBoxSpeakerValue, btnBoxSpeakerUp),
                    (ClassBoxQuickSettings.Setting.Wpm, lblBoxWpmCaption, btnBoxWpmDown, lblBoxWpmValue, btnBoxWpmUp)}
        For Each r In rows
            r.Item4.Text = _boxQuickSettings.FormatValue(r.Item1)
            r.Item3.Enabled = _boxQuickSettings.CanStep(r.Item1, -1)
            r.Item5.Enabled = _boxQuickSettings.CanStep(r.Item1, 1)
            For Each c As Control In {r.Item2, r.Item3, r.Item4, r.Item5}
                c.Visible = shown
            Next
        Next
    End Sub

    Private Sub BoxRowButton_Click(sender As Object, e As EventArgs) Handles btnBoxToneDown.Click, btnBoxToneUp.Click, btnBoxToneVolDown.Click, btnBoxToneVolUp.Click,
            btnBoxPhonesDown.Click, btnBoxPhonesUp.Click, btnBoxSpeakerDown.Click, btnBoxSpeakerUp.Click, btnBoxWpmDown.Click, btnBoxWpmUp.Click
        Dim name = DirectCast(sender, Control).Name
        Dim direction = If(name.EndsWith("Up"), 1, -1)
        Dim which = If(name.StartsWith("btnBoxToneVol"), ClassBoxQuickSettings.Setting.SidetoneVolume,
                    If(name.StartsWith("btnBoxTone"), ClassBoxQuickSettings.Setting.SidetoneHz,
                    If(name.StartsWith("btnBoxPhones"), ClassBoxQuickSettings.Setting.Headphones,
                    If(name.StartsWith("btnBoxSpeaker"), ClassBoxQuickSettings.Setting.Speaker, ClassBoxQuickSettings.Setting.Wpm))))
        StepBoxQuickSetting(which, direction)
    End Sub

    ''' <summary>Asks the Box for its figures (TX:SHOW); its answers of the next seconds go to the Status tab.</summary>
    Private Sub RunHostBoxQuery(commands As String(), append As Boolean)
        If Not append Then txtBoxStats.Clear()
        _boxStatsUntilUtc = DateTime.UtcNow.AddSeconds(BoxStatsWindowSeconds)
        For Each query In commands
            If Not SendBoxCommand(query) Then
                Dim session = _session
                If session Is Nothing OrElse Not session.SendDl2ccData(System.Text.Encoding.ASCII.GetBytes(query & vbLf)) Then
                    txtBoxStats.AppendText("No Box to ask." & Environment.NewLine)
                    Return
                End If
            End If
        Next
    End Sub

    Private Sub btnBoxStats_Click(sender As Object, e As EventArgs) Handles btnBoxStats.Click
        RunHostBoxQuery({"TX:SHOW"}, False)
    End Sub

End Class
End Namespace
