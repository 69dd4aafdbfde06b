' Plays a chosen range of recorded keying timings back as audio and tracks which source timing is
' sounding at each moment. SetRange stores the list and its bounds, and Play calls StartReplay.
' StartReplay builds a plan off the UI thread, then hands the plan's wave and marks to the morse
' player. While audio plays, a timer maps the playback time back to a source index and raises
' PlaybackPositionChanged. A generation counter, bumped by each stop and each start, lets late
' async continuations see they are stale and do nothing.
Imports System.ComponentModel
Imports System.Globalization

Namespace CW1
Partial Public Class FormTxReplayPlayer
    Inherits ClassRemoteControlV2FormBase

    Public Event PlaybackPositionChanged(ByVal sourceIndex As Integer)

    Private _chromeBar As ClassRemoteControlV2ChromeBar

    Private ReadOnly _player As New ClassMorsePlayer With {
        .BluetoothPreview = True,
        .Volume = 1.0F
    }
    Private _timings As List(Of ClassTiming)
    Private _firstIndex As Integer
    Private _lastIndex As Integer
    Private _rangeText As String = ""
    Private _plan As ClassTimingReplay.ReplayPlan = Nothing
    ''' <summary>
    ''' Each async step captures this value and compares it after awaiting, so results from a replay
    ''' that was since stopped or replaced are discarded.
    ''' </summary>
    Private _generation As Integer
    ''' <summary>
    ''' -1 means no position; ReportPosition compares against it so listeners are not told the same
    ''' index twice in a row.
    ''' </summary>
    Private _lastReported As Integer = -1
    Private _slowFactor As Integer = 1
    ''' <summary>
    ''' -1 means no pause point; otherwise Play resumes from this index while it is still inside the
    ''' range.
    ''' </summary>
    Private _resumeIndex As Integer = -1
    ''' <summary>
    ''' Start index of a replay whose plan is still being prepared, or -1, so a speed change can
    ''' restart a replay that has not started sounding yet.
    ''' </summary>
    Private _preparingIndex As Integer = -1

    Public Sub New()
        InitializeComponent()
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            InitializeV2Shell()
            ' Clamps the stored factor to 1..4 to match the four speed buttons; a stored 7 becomes
            ' 4 and a stored 0 becomes 1.
            _slowFactor = Math.Min(4, Math.Max(1, ClassGeneralSettingsStore.TxReplaySlowFactor))
            ShowSpeed()
        End If
    End Sub

    Private Sub InitializeV2Shell()
        _chromeBar = New ClassRemoteControlV2ChromeBar With {
            .Location = New Point(0, 0),
            .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "REPLAY"
        }
        Controls.Add(_chromeBar)
        _chromeBar.BringToFront()
        LblPosition.BackColor = Color.Transparent
        LblPosition.ForeColor = ClassRemoteControlV2Theme.EngravedLight
    End Sub

    Private Sub FormTxReplayPlayer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not ClassDesignerHelper.IsInDesignerHost() Then ClassWindowStateManager.RestoreWindowState(Me, Nothing, True)
    End Sub

    Private Sub FormTxReplayPlayer_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        StopReplay()
        ClassWindowStateManager.SaveWindowState(Me, Nothing)
    End Sub

    Public Sub SetRange(ByVal timings As List(Of ClassTiming), ByVal firstIndex As Integer, ByVal lastIndex As Integer, ByVal rangeText As String)
        ' Stopping first keeps a replay of the old range from reporting positions against the new
        ' list, and the old resume point is dropped because its index belonged to that list.
        StopReplay()
        _resumeIndex = -1
        _timings = timings
        _firstIndex = firstIndex
        _lastIndex = lastIndex
        _rangeText = If(rangeText, "")
        If _chromeBar IsNot Nothing Then _chromeBar.StatusText = _rangeText
        LblPosition.Text = _rangeText
    End Sub

    Public Function Covers(ByVal index As Integer) As Boolean
        ' Both ends are inclusive, and the result is false until SetRange has supplied a list.
        Return _timings IsNot Nothing AndAlso index >= _firstIndex AndAlso index <= _lastIndex
    End Function

    Public ReadOnly Property IsPlaying As Boolean
        Get
            Return _plan IsNot Nothing
        End Get
    End Property

    Private Sub BtnPlay_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnPlay.Click
        ' Falls back to the range start when there is no pause point or it lies outside the
        ' current range.
        StartReplay(If(_resumeIndex >= 0 AndAlso Covers(_resumeIndex), _resumeIndex, _firstIndex))
    End Sub

    Private Sub BtnStop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnStop.Click
        ' The first press while sounding pauses at the current character's start; a press while
        ' idle or still preparing clears the pause point and restores the range text.
        If IsPlaying AndAlso _lastReported >= 0 Then
            PauseAt(CharacterStart(_lastReported))
        Else
            _resumeIndex = -1
            StopReplay()
            LblPosition.Text = _rangeText
        End If
    End Sub

    Friend Sub PauseAt(ByVal index As Integer)
        StopReplay()
        _resumeIndex = index
        ' StopReplay has just reported -1, so this report is never suppressed as a duplicate and
        ' listeners see the pause index.
        ReportPosition(index)
        Dim description = DescribePosition?.Invoke(index)
        LblPosition.Text = "Paused" & If(String.IsNullOrEmpty(description), "", " at " & description) & " - Play continues here"
    End Sub

    Friend ReadOnly Property ResumeIndex As Integer
        Get
            Return _resumeIndex
        End Get
    End Property

    Friend Function CharacterStart(ByVal index As Integer) As Integer
        ' Walks back while the preceding timing is not a boundary, meaning a type 1 timing with
        ' pause type 2 or more or a decoded sign, and never goes below _firstIndex. For example,
        ' with _firstIndex 10, index 14 and a boundary at 12, the result is 13.
        If _timings Is Nothing OrElse index < 0 OrElse index >= _timings.Count Then Return index
        While index > _firstIndex
            Dim preceding = _timings(index - 1)
            If preceding.TimingType = 1 AndAlso (preceding.PauseType >= 2 OrElse Not String.IsNullOrWhiteSpace(preceding.DecodedSign)) Then Exit While
            index -= 1
        End While
        Return index
    End Function

    Public Sub StopReplay()
        ' Bumping the generation invalidates any pending Prepare or playback await, so those
        ' awaits cannot touch the form's state afterwards.
        _generation += 1
        _preparingIndex = -1
        _player.StopPlayback()
        TimerPosition.Stop()
        _plan = Nothing
        ReportPosition(-1)
    End Sub

    Private Sub TimerPosition_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimerPosition.Tick
        Dim plan = _plan
        Dim time = _player.PlaybackTime
        ' The timer can tick before the player reports a time, or after a stop has cleared the
        ' plan.
        If plan Is Nothing OrElse Not time.HasValue Then Exit Sub

        Dim position = plan.SourceIndexAt(time.Value)
        ' A negative source index is ignored, so the last position and label stay as they were.
        If position < 0 Then Exit Sub
        ReportPosition(position)
        Dim description = DescribePosition?.Invoke(position)
        LblPosition.Text = If(String.IsNullOrEmpty(description), "", description & "    ") &
            $"{Clock(time.Value)} / {Clock(plan.Duration)}  at 1/{_slowFactor}"
    End Sub

    Private Sub ReportPosition(ByVal index As Integer)
        If index = _lastReported Then Exit Sub
        _lastReported = index
        RaiseEvent PlaybackPositionChanged(index)
    End Sub

    Private Shared Function Clock(ByVal time As TimeSpan) As String
        ' Shows minutes, seconds and tenths: 65.3 seconds appears as 1:05.3.
        Return time.ToString("m\:ss\.f", CultureInfo.InvariantCulture)
    End Function

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property DescribePosition As Func(Of Integer, String)

#Region "Speed"

    Private Sub BtnSpeed1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnSpeed1.Click
        ChangeSpeed(1)
    End Sub

    Private Sub BtnSpeed2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnSpeed2.Click
        ChangeSpeed(2)
    End Sub

    Private Sub BtnSpeed3_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnSpeed3.Click
        ChangeSpeed(3)
    End Sub

    Private Sub BtnSpeed4_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnSpeed4.Click
        ChangeSpeed(4)
    End Sub

    Private Sub ChangeSpeed(ByVal factor As Integer)
        If factor = _slowFactor Then Exit Sub
        ' Read before _slowFactor changes. Only a running or preparing replay restarts at the new
        ' speed, from the start of its current character or from its requested start.
        Dim restartIndex = If(_plan IsNot Nothing AndAlso _lastReported >= 0, CharacterStart(_lastReported), _preparingIndex)
        _slowFactor = factor
        ClassGeneralSettingsStore.TxReplaySlowFactor = factor
        ShowSpeed()
        ' While idle, only the stored speed changes and the next Play uses it.
        If restartIndex >= 0 Then StartReplay(restartIndex)
    End Sub

    Private Sub ShowSpeed()
        BtnSpeed1.IsActive = _slowFactor = 1
        BtnSpeed2.IsActive = _slowFactor = 2
        BtnSpeed3.IsActive = _slowFactor = 3
        BtnSpeed4.IsActive = _slowFactor = 4
    End Sub

    Friend ReadOnly Property SlowFactor As Integer
        Get
            Return _slowFactor
        End Get
    End Property

#End Region

    Public Async Sub StartReplay(ByVal fromIndex As Integer)
        StopReplay()
        _resumeIndex = -1
        If _timings Is Nothing OrElse _timings.Count = 0 Then Exit Sub
        _generation += 1
        Dim generation = _generation
        ' Copies the fields into locals so the background Prepare works on the values as they were
        ' at the start, even if SetRange runs during the await.
        Dim timings = _timings
        ' A start below the range is raised to the range's first index.
        Dim firstIndex = Math.Max(_firstIndex, fromIndex)
        Dim lastIndex = _lastIndex
        Dim replayFactor = _slowFactor
        _preparingIndex = firstIndex

        LblPosition.Text = "Preparing..."
        Dim plan = Await Task.Run(Function() ClassTimingReplay.Prepare(timings, firstIndex, lastIndex, replayFactor))
        ' If another stop or start happened, or the form was closed, while preparing, this plan is
        ' dropped.
        If generation <> _generation OrElse IsDisposed Then Exit Sub
        _preparingIndex = -1
        If plan.Wav.Length = 0 Then
            LblPosition.Text = "Nothing was keyed here."
            Exit Sub
        End If
        _plan = plan
        ' Resetting to -1 makes sure the first timer tick raises an event even if it reports the
        ' same index as before.
        _lastReported = -1
        TimerPosition.Start()
        Try
            Await _player.PlayTimingPreviewAsync(plan.Wav, plan.Marks)
        Catch ex As Exception
            If generation = _generation AndAlso Not IsDisposed Then LblPosition.Text = "Replay failed: " & ex.Message
        Finally
            ' Only the replay that is still current cleans up; a stopped one was already cleaned
            ' up by StopReplay, and a newer one now owns the timer and the plan.
            If generation = _generation AndAlso Not IsDisposed Then
                TimerPosition.Stop()
                _plan = Nothing
                ReportPosition(-1)
                ' Keeps a failure message visible instead of overwriting it with the finished
                ' text.
                If Not LblPosition.Text.StartsWith("Replay failed", StringComparison.Ordinal) Then LblPosition.Text = _rangeText & " - finished"
            End If
        End Try
    End Sub
End Class
End Namespace
