Imports System.Threading

Namespace CW1
''' <summary>
''' PileUp Training: several stations call at once, each on its own pitch and speed, for the
''' competition's set minutes. A call typed and entered that matches one of them is copied: it
''' scores its length, the station stops calling and a new one joins. The attempt's score is
''' raised with AttemptCompleted when the time is up.
''' </summary>
Public Class FormPileUpCompetition
    Inherits ClassRemoteControlV2FormBase

    Public Event AttemptCompleted As EventHandler(Of PileUpAttemptCompletedEventArgs)

    Private ReadOnly TxtCall As New TextBox With {.Width = 180, .CharacterCasing = CharacterCasing.Upper, .Font = New Font("Consolas", 14.0F)}
    Private ReadOnly BtnStartStop As New Button With {.Text = "Start", .AutoSize = True}
    Private ReadOnly LblScore As New Label With {.AutoSize = True, .Padding = New Padding(0, 8, 0, 0)}
    Private ReadOnly LstCopied As New ListBox With {.Dock = DockStyle.Fill}
    Private ReadOnly _timer As New System.Windows.Forms.Timer With {.Interval = 1000}
    Private ReadOnly _random As New Random()
    Private ReadOnly _callers As New List(Of PileUpCaller)
    Private _cts As CancellationTokenSource
    Private _endUtc As Date
    Private _score As Integer
    Private _attempt As Integer

    ''' <summary>One calling station: its call, its player and the copy that ends its calling.</summary>
    Private NotInheritable Class PileUpCaller
        Public Callsign As String
        Public ReadOnly Player As New ClassPileUpMorsePlayer()
        Public ReadOnly Copied As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
    End Class

    Public Sub New()
        Text = "PileUp Training"
        ClientSize = New Size(520, 420)
        BackColor = ClassRemoteControlV2Theme.Surface
        Padding = New Padding(8, 44, 8, 8)
        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 40}
        bar.Controls.AddRange({TxtCall, BtnStartStop, LblScore})
        Controls.Add(LstCopied)
        Controls.Add(bar)
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            Dim chromeBar As New ClassRemoteControlV2ChromeBar With {
                .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .BrandText = "PILEUP TRAINING"}
            Controls.Add(chromeBar)
            chromeBar.BringToFront()
        End If
        AddHandler BtnStartStop.Click, Sub() If _cts Is Nothing Then StartAttempt() Else EndAttempt()
        AddHandler TxtCall.KeyDown, AddressOf TxtCall_KeyDown
        AddHandler _timer.Tick, Sub() If Date.UtcNow >= _endUtc Then EndAttempt() Else ShowScore()
        AddHandler FormClosing, Sub() If _cts IsNot Nothing Then EndAttempt()
        ShowScore()
    End Sub

    Public ReadOnly Property Score As Integer
        Get
            Return _score
        End Get
    End Property

    Private Sub ShowScore()
        Dim left = If(_cts Is Nothing, TimeSpan.Zero, _endUtc - Date.UtcNow)
        LblScore.Text = $"Score {_score}   {Math.Max(0, CInt(left.TotalSeconds)) \ 60:0}:{Math.Max(0, CInt(left.TotalSeconds)) Mod 60:00}"
    End Sub

    Private Sub StartAttempt()
        _attempt += 1
        _score = 0
        LstCopied.Items.Clear()
        _cts = New CancellationTokenSource()
        _endUtc = Date.UtcNow.AddMinutes(Math.Max(1, ClassGeneralSettingsStore.CompPileUpDurationMinutes))
        BtnStartStop.Text = "Stop"
        For i = 1 To Math.Max(1, ClassGeneralSettingsStore.CompPileUpSimultaneous)
            AddCaller()
        Next
        _timer.Start()
        TxtCall.Focus()
        ShowScore()
    End Sub

    Private Sub EndAttempt()
        _timer.Stop()
        Dim cts = _cts
        _cts = Nothing
        cts?.Cancel()
        For Each caller In _callers
            caller.Player.StopPlayback()
        Next
        _callers.Clear()
        BtnStartStop.Text = "Start"
        ShowScore()
        RaiseEvent AttemptCompleted(Me, New PileUpAttemptCompletedEventArgs With {.Attempt = _attempt, .Score = _score})
    End Sub

    ''' <summary>A new station calls, repeating its call until it is copied or the attempt ends.</summary>
    Private Async Sub AddCaller()
        Dim ct = _cts.Token
        Dim caller As New PileUpCaller With {.Callsign = RandomCallsign()}
        _callers.Add(caller)
        Dim parameter As New ClassPileUpParameter With {
            .Wpm = Math.Max(10, ClassGeneralSettingsStore.CompPileUpBaseWpm + _random.Next(-4, 5)),
            .Frequency = 450 + _random.Next(0, 400), .Amplitude = 0.25 + _random.NextDouble() * 0.25}
        For repetition = 1 To Math.Max(1, ClassGeneralSettingsStore.CompPileUpRepetitions) * 3
            parameter.WaitTimeMs = _random.Next(200, 1500)
            Try
                Await caller.Player.PlayTextAsync(caller.Callsign, parameter, caller.Copied.Task, ct)
            Catch ex As Exception
                Exit For
            End Try
            If ct.IsCancellationRequested OrElse caller.Copied.Task.IsCompleted Then Return
        Next
        ' Not copied: the station gives up and another one calls.
        _callers.Remove(caller)
        If Not ct.IsCancellationRequested Then AddCaller()
    End Sub

    Private Function RandomCallsign() As String
        Dim known = If(ClassMasterScpList.IsLoaded, ClassMasterScpList.GetFullCallsigns(), Nothing)
        If known IsNot Nothing AndAlso known.Count > 0 Then Return known(_random.Next(known.Count))
        Const letters = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim prefix = letters(_random.Next(26)) & If(_random.Next(2) = 0, letters(_random.Next(26)).ToString(), "")
        Dim suffix = ""
        For i = 1 To _random.Next(1, 4)
            suffix &= letters(_random.Next(26))
        Next
        Return prefix & _random.Next(10).ToString() & suffix
    End Function

    Private Sub TxtCall_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Return
        e.SuppressKeyPress = True
        Dim typed = TxtCall.Text.Trim()
        TxtCall.Clear()
        If _cts Is Nothing OrElse typed.Length = 0 Then Return
        Dim caller = _callers.FirstOrDefault(Function(c) c.Callsign = typed)
        If caller Is Nothing Then
            LstCopied.Items.Insert(0, typed & "   not calling")
            Return
        End If
        caller.Copied.TrySetResult(True)
        _callers.Remove(caller)
        _score += typed.Length
        LstCopied.Items.Insert(0, $"{typed}   +{typed.Length}")
        ShowScore()
        AddCaller()
    End Sub
End Class
End Namespace
