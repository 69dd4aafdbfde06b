Imports System.ComponentModel

Namespace CW1
''' <summary>
''' The arena band‑scope / "waterfall" window.  A shared
''' <see cref="ClassRemoteControlV2BandWaterfall"/> spans the operator's
''' current band-plan segment, with the frequency‑segment display and a ZOOM
''' key in a slim head.  Click or wheel to tune; clicking a spot sliver hands
''' its callsign to the owner.
'''
''' A presentation layer with no engine of its own: <see cref="Attach"/>
''' hands over the engine, and the window's paint timer (about 12 rows per
''' second) feeds the kernel the current row, the spot slivers and the VFO
''' cursor(s).
''' </summary>
Partial Public Class FormContestArenaWaterfall


    ' -----------------------------------------------------------------
    ' Focus discipline: the scope is an instrument, not a keyboard window.
    ' A click raises it and focus goes straight back to the arena window;
    ' keys are offered to the arena window through ProcessCmdKey.
    ' -----------------------------------------------------------------
    Private Const WS_EX_NOACTIVATE As Integer = &H08000000
    ''' <summary>
    ''' Win32 message and return values used by WndProc.
    ''' </summary>
    Private Const WS_EX_APPWINDOW As Integer = &H00040000
    Private Const WM_ACTIVATE As Integer = 6
    Private Const WM_MOUSEACTIVATE As Integer = 33
    Private Const MA_NOACTIVATE As Integer = 3

    ''' <summary>One-shot back-to-the-arena wait.</summary>
    Private _handBack As Timer

    ''' <summary>Owning arena window.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Friend Property ArenaWindow As FormContestArena

    ''' <summary>
    ''' Fires when the operator clicks the band‑scope to tune.
    ''' </summary>
    Public Event TuneRequested(ByVal hz As Long)

    ''' <summary>
    ''' Fires when the operator clicks a spot‑call sliver.
    ''' </summary>
    Public Event SpotClicked(ByVal hz As Long, ByVal callsign As String)

    ''' <summary>
    ''' Fires when the operator spins the mouse wheel over the scope.
    ''' </summary>
    Public Event WheelTuned(ByVal e As System.Windows.Forms.MouseEventArgs)

    ''' <summary>
    ''' Fires when the operator closes the scope (✕ or ALT‑F4).  The close is
    ''' intercepted: the form is merely hidden, and the owner may show it again.
    ''' </summary>
    Public Event ClosedByUser()

    ''' <summary>
    ''' The paint timer's 83 ms interval is 1000 / 12, about 83.3 ms. The same value is the tick
    ''' count between periodic spot rebuilds.
    ''' </summary>
    Public Const RowsPerSecond As Integer = 12

    ' The shared chrome bar of the V2 shell.
    Private _chromeBar As ClassRemoteControlV2ChromeBar
    ' The arena engine, handed over through Attach along with the two
    ' queries the window does not own (contest state and log verdict).
    Private _engine As ClassContestArenaEngine
    ''' <summary>
    ''' These defaults let UpdateSpots invoke the queries without null checks: until Attach, it is
    ''' not a competition and no call counts as logged.
    ''' </summary>
    Private _isCompetition As Func(Of Boolean) = Function() False
    Private _isLogged As Func(Of String, Boolean) = Function() False

    ' The terrain feed, model-owned: the window feeds the shared kernel,
    ' it does not decide.
    Private ReadOnly _model As New ClassArenaWaterfallModel()

    ' The paint timer.
    Private WithEvents _timer As Timer

    ' The band segment's row, one element per 10 Hz cell, filled by the
    ' model every tick.
    Private _row As Single() = New Single(_model.CellCount - 1) {}

    ''' <summary>
    ''' View window under a split: the segment clipped around the TX
    ''' frequency and its maximum split offset.
    ''' </summary>
    Friend Shared Function SplitViewWindow(
            ByVal segment As ClassArenaBandPlan.BandEntry) As (Long, Long)
        ' Example: a segment of 14,000,000–14,060,000 Hz with TX at 14,025,000 and a 5,000 Hz
        ' maximum offset gives (14,024,000, 14,032,000). Both ends are clamped to the segment.
        Dim txHz As Long = segment.SplitTxHz
        Return (Math.Max(segment.StartHz, txHz - 1000L),
                Math.Min(segment.EndHz, txHz + segment.SplitMaxOffsetHz + 2000L))
    End Function


    Public Sub New()
        InitializeComponent()

        ' Chrome, theming and the paint timer only at runtime.
        If ClassDesignerHelper.IsInDesignerHost() Then Return

        Sizable = True
        Maximizable = False

        ' The chrome bar is added after InitializeComponent, so the designer never serializes it.
        InitializeV2Shell()

        ' The paint timer exists here, not in InitializeComponent (which
        ' the designer owns).
        _timer = New Timer() With {.Interval = 83}  ' ~12 rows/sec

        ' Forward the scope's click‑to‑tune to the owner.
        AddHandler Waterfall.TuneRequested, Sub(sender As Object, hz As Long) RaiseEvent TuneRequested(hz)
        ' Forward the click on a spot-call sliver to the owner.
        AddHandler Waterfall.SpotClicked,
            Sub(sender As Object, hz As Long, callsign As String) RaiseEvent SpotClicked(hz, callsign)
        ' Forward the mouse‑wheel tuning to the owner too.
        AddHandler Waterfall.WheelTuned,
            Sub(e As MouseEventArgs) RaiseEvent WheelTuned(e)

        ApplyTheme()
    End Sub


    ' The shared window chrome of the V2 shell.
    Private Sub InitializeV2Shell()
        _chromeBar = New ClassRemoteControlV2ChromeBar() With {
            .Location = New Point(0, 0),
            .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right,
            .BrandText = "WATERFALL"
        }
        Controls.Add(_chromeBar)
        ' The bar is brought to the front so it sits above the other controls in the 46-pixel top
        ' padding.
        _chromeBar.BringToFront()
    End Sub


    ''' <summary>
    ''' Theming: the tool head follows the form's back colour.
    ''' </summary>
    Private Sub ApplyTheme()
        PanelTools.BackColor = BackColor
        LblView.BackColor = BackColor
        LblView.ForeColor = ClassRemoteControlV2Theme.ButtonFaceText
        SegFreq.BackColor = BackColor
    End Sub


    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            ' This repeats the constructor's theming, so a BackColor set between construction and
            ' load still reaches the tool head.
            ApplyTheme()
        End If
    End Sub


    ''' <summary>
    ''' The window is shown without taking focus, so the owner's Show()
    ''' never moves the keyboard focus.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property


    ''' <summary>
    ''' <c>WS_EX_NOACTIVATE</c> makes the window unfocusable at the OS level,
    ''' <c>WS_EX_APPWINDOW</c> keeps it on the taskbar.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' These flags are ORed onto the base styles, so the shell's own styles are kept.
            cp.ExStyle = cp.ExStyle Or WS_EX_NOACTIVATE Or WS_EX_APPWINDOW
            Return cp
        End Get
    End Property


    ''' <summary>The owning arena window, or Nothing before/while it is gone.</summary>
    Private ReadOnly Property Arena As FormContestArena
        Get
            ' A disposed owner is reported as Nothing, so callers need only one null check.
            Dim owner = Me.ArenaWindow
            Return If(owner IsNot Nothing AndAlso Not owner.IsDisposed, owner, Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Activation tells the arena window which window was chosen and starts
    ''' the hand-back; a mouse activation is refused while the arena window
    ''' holds the keyboard.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            ' The low word of wParam is zero only for a deactivation, so this branch runs for both
            ' keyboard and click activation.
            If m.Msg = WM_ACTIVATE AndAlso (m.WParam.ToInt64() And &HFFFFL) <> 0 Then
                ' This does nothing until ArenaWindow is set.
                Arena?.WindowChosen(Me)
                BeginHandBack()
            ElseIf m.Msg = WM_MOUSEACTIVATE Then
                ' WindowChosen is reported even when the activation is refused below.
                Dim owner = Me.Arena
                owner?.WindowChosen(Me)
                If owner IsNot Nothing AndAlso owner.HoldsKeyboard Then
                    ' MA_NOACTIVATE still lets the click reach the scope, so tuning works while
                    ' the arena window keeps the keyboard. Returning here skips the default
                    ' handling, which would otherwise activate the window.
                    m.Result = CType(MA_NOACTIVATE, IntPtr)
                    Return
                End If
            End If
        End If
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' (Re)arms the one-shot back-to-the-arena timer.
    ''' </summary>
    Private Sub BeginHandBack()
        ' The timer and its handler are created once and then reused, so repeated activations
        ' never stack handlers.
        If _handBack Is Nothing Then
            _handBack = New Timer With {.Interval = 50}
            AddHandler _handBack.Tick, AddressOf HandBack_Tick
        End If
        _handBack.Start()
    End Sub

    Private Sub HandBack_Tick(sender As Object, e As EventArgs)
        ' The timer keeps ticking every 50 ms until every mouse button is up, so focus is never
        ' handed back in the middle of a click or drag on the scope.
        If Control.MouseButtons = MouseButtons.None Then
            _handBack.Stop()
            Dim owner = Me.Arena
            ' The keyboard is taken back only if this form is still the active one, so a window
            ' the operator has since moved to keeps its focus.
            If owner IsNot Nothing AndAlso owner.Visible AndAlso
                    Form.ActiveForm Is Me Then owner.TakeKeyboardBack()
        End If
    End Sub


    ''' <summary>
    ''' True while the hand-back timer is armed.
    ''' </summary>
    Friend ReadOnly Property HandBackPending As Boolean
        Get
            Return _handBack IsNot Nothing AndAlso _handBack.Enabled
        End Get
    End Property

    ''' <summary>
    ''' Keys are offered to the arena window first.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message,
                                               keyData As Keys) As Boolean
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            Dim owner = Me.Arena
            ' A key the arena window handles is consumed here; any other key gets normal
            ' processing in this form.
            If owner IsNot Nothing AndAlso owner.HandleKeyFromWaterfall(keyData) Then
                Return True
            End If
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function


    ''' <summary>
    ''' Hands the window the arena engine and the two queries the window
    ''' does not own — the contest state and the log verdict.
    ''' </summary>
    Public Sub Attach(ByVal engine As ClassContestArenaEngine,
                      ByVal isCompetition As Func(Of Boolean),
                      ByVal isLogged As Func(Of String, Boolean))
        _engine = engine
        ' Passing Nothing keeps the current query instead of clearing it.
        If isCompetition IsNot Nothing Then _isCompetition = isCompetition
        If isLogged IsNot Nothing Then _isLogged = isLogged
    End Sub


#Region "Properties mirrored from the owning arena window"

    ''' <summary>
    ''' Whether the scope is zoomed in.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Zoomed As Boolean
        Get
            Return Waterfall.Zoomed
        End Get
        Set(value As Boolean)
            ' The kernel changes first, so UpdateViewLabel reads the new FromHz and ToHz.
            Waterfall.Zoomed = value
            BtnZoom.GlowActive = value
            UpdateViewLabel()
        End Set
    End Property


    ''' <summary>
    ''' The spectrum share chosen for the band‑scope kernel.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SpectrumShareChosen As Double
        Get
            Return Waterfall.SpectrumShareChosen
        End Get
        Set(value As Double)
            Waterfall.SpectrumShareChosen = value
        End Set
    End Property

    ''' <summary>
    ''' Whether spots are drawn on the scope; switching off clears them.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SpotsOn As Boolean
        Get
            Return _spotsOn
        End Get
        Set(value As Boolean)
            _spotsOn = value
            ' A Nothing source forces the next tick to rebuild the slivers at once.
            _spotSource = Nothing
            ' _spotSource was just cleared, so UpdateSpots would not clear the kernel itself;
            ' switching off must clear it here.
            If Not value Then Waterfall.SetSpots(Nothing)
        End Set
    End Property

    ''' <summary>
    ''' Shows a frequency in the segment display, formatted by
    ''' <see cref="ClassArenaVfo.Format"/>.
    ''' </summary>
    Friend Sub ShowFrequency(ByVal hz As Long)
        SegFreq.DisplayText = ClassArenaVfo.Format(hz)
    End Sub

#End Region


#Region "Controls and their methods"

    ''' <summary>
    ''' ZOOM: toggles the zoom state.
    ''' </summary>
    Private Sub BtnZoom_Click(sender As Object, e As EventArgs) _
    Handles BtnZoom.Click
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        Zoomed = Not Zoomed
    End Sub


    ''' <summary>
    ''' The paint timer runs only while the window is visible; each time
    ''' it is shown again the scope starts clean.
    ''' </summary>
    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        MyBase.OnVisibleChanged(e)
        ' _timer is created only at runtime in New, so it is Nothing in the designer.
        If ClassDesignerHelper.IsInDesignerHost() OrElse _timer Is Nothing Then Return
        If Me.Visible Then
            ' Re-summoned: clean state, no half-columns carried over.
            Waterfall.Clear()
            _timer.Start()
        Else
            _timer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Windows are hidden, not destroyed: a user close (✕ / ALT‑F4) is
    ''' intercepted — the form hides and the owner gets
    ''' <see cref="ClosedByUser"/>.
    ''' </summary>
    Private Sub FormContestArenaWaterfall_FormClosing(
            ByVal sender As Object, ByVal e As FormClosingEventArgs) _
            Handles Me.FormClosing
        ' Only a user close is cancelled; any other close reason lets the form close and be
        ' disposed.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
            RaiseEvent ClosedByUser()
        End If
    End Sub


    ''' <summary>
    ''' One paint tick: follow the current band-plan segment, set the view
    ''' window and VFO cursor(s), fill the row from the model and push it to
    ''' the kernel, then refresh the spots and the view label.
    ''' </summary>
    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As EventArgs) _
    Handles _timer.Tick
        ' The timer can tick before Attach, so this covers a window that has no engine yet.
        If IsDisposed OrElse _engine Is Nothing Then Return  ' disposed/detached
        Dim band = _engine.Band
        ' Between runs the engine's VFO is the last run's; the readout follows the next run's.
        Dim vfo = If(_engine.IsRunning, _engine.Vfo, Nothing)
        Dim plan = _engine.CurrentBandPlan
        ' The segment is followed before the view window is set, so any clipping applies to the
        ' current segment.
        FollowSegment(plan)
        ' Under a split the view window is clipped around the TX frequency.
        If vfo IsNot Nothing AndAlso vfo.Split AndAlso plan IsNot Nothing Then
            Dim window = SplitViewWindow(plan)
            Waterfall.SetViewWindow(window.Item1, window.Item2)
        Else
            Waterfall.SetViewWindow(0, 0)
        End If
        If vfo IsNot Nothing Then
            Waterfall.SetVfo(vfo.RxHz, vfo.TxHz, vfo.Split)
            ShowFrequency(vfo.RxHz)
        Else
            ShowFrequency(_engine.VfoHz)  ' no engine VFO in a run (initial sync, between runs)
        End If
        ' With no active band, no row is pushed. Clearing _spotSource makes the first active tick
        ' rebuild the spots immediately.
        If band Is Nothing OrElse Not _engine.BandActive Then
            ' No active band: no row, no spot slivers.
            Waterfall.SetSpots(Nothing)
            _spotSource = Nothing
            Return
        End If
        Dim pool = _engine.Pool
        Dim callers = If(pool IsNot Nothing, pool.SoundingCallers(), Nothing)
        ' For a Long, Nothing is 0, so txHz is 0 whenever the operator is not keyed.
        Dim txHz As Long = If(vfo IsNot Nothing AndAlso _engine.OperatorKeyDown,
                              vfo.TxHz, Nothing)
        _model.FillRow(_row, band, callers, _engine.NoiseFloorOn,
                       DateTime.UtcNow, txHz)
        ' The keyed TX cell, if any, rides the row push.
        Waterfall.PushRow(_row, If(txHz > 0, _model.CellOf(txHz), -1))
        UpdateSpots()
        UpdateViewLabel()
    End Sub


#End Region


#Region "The helper methods for the waterfall"

    ''' <summary>
    ''' Re-geometries the model, the row and the kernel when the segment's
    ''' extent changes.
    ''' </summary>
    Private Sub FollowSegment(ByVal segment As ClassArenaBandPlan.BandEntry)
        If segment Is Nothing Then Return
        ' Cells are 10 Hz wide and include both ends, e.g. 14,000,000–14,060,000 Hz gives 6000 \
        ' 10 + 1 = 6001 cells.
        Dim cells As Integer = CInt((segment.EndHz - segment.StartHz) \ 10) + 1
        ' Geometry is rebuilt only when the start or the cell count changes, not on every tick.
        If segment.StartHz = _model.StartHz AndAlso _model.CellCount = cells AndAlso
           _row.Length = cells Then
            Return
        End If
        _model.SetSegment(segment.StartHz, segment.EndHz)
        ' The row is reallocated after SetSegment so its length matches the model's new CellCount.
        _row = New Single(_model.CellCount - 1) {}
        Waterfall.SetSegment(segment.StartHz, segment.EndHz)
    End Sub


    ''' <summary>The source array the spot slivers are currently built from.</summary>
    Private _spotSource As ArenaDxSpot()
    Private _spotsOn As Boolean
    Private _spotTicks As Integer

    ''' <summary>
    ''' Pushes the spots to the band‑scope kernel.  Spots are off while
    ''' <see cref="SpotsOn"/> is False or in competition.  The slivers are
    ''' rebuilt at once when the spot array changes and otherwise every
    ''' <see cref="RowsPerSecond"/> ticks; each carries its callsign (with
    ''' the comment, if any) and whether the call is logged.
    ''' </summary>
    Private Sub UpdateSpots()
        ' The spot set is read only while spots are on and no competition is running; otherwise
        ' the kernel's slivers are cleared once.
        Dim engine As ClassArenaDxSpots = If(_spotsOn AndAlso Not _isCompetition.Invoke(),
                                          _engine.Spots, Nothing)
        If engine Is Nothing Then
            If _spotSource IsNot Nothing Then
                _spotSource = Nothing
                Waterfall.SetSpots(Nothing)
            End If
            Return
        End If
        Dim spots As ArenaDxSpot() = engine.Spots
        _spotTicks += 1
        ' The array reference is compared, not its contents. An unchanged array is still rebuilt
        ' every RowsPerSecond ticks (about once a second), which re-queries _isLogged so a newly
        ' logged call gets its flag.
        If spots Is _spotSource AndAlso _spotTicks < RowsPerSecond Then Return
        _spotTicks = 0
        _spotSource = spots
        Dim slivers As New List(Of (Long, String, Boolean))(spots.Length)
        For Each spot As ArenaDxSpot In spots
            If spot.BandMeters <= 0 Then
                slivers.Add((spot.Hz,
                             If(spot.Comment.Length > 0,
                                String.Format("{0} {1}", spot.Callsign, spot.Comment),
                                spot.Callsign),
                             _isLogged.Invoke(spot.Callsign)))
            End If
        Next
        Waterfall.SetSpots(slivers)
    End Sub


    ''' <summary>
    ''' -1 never matches a real edge, so the first call always writes the label.
    ''' </summary>
    Private _viewLabelFromHz As Long = -1
    Private _viewLabelToHz As Long = -1

    ''' <summary>
    ''' The view‑window readout, updated on change only.
    ''' </summary>
    Private Sub UpdateViewLabel()
        Dim fromHz As Long = Waterfall.FromHz
        Dim toHz As Long = Waterfall.ToHz
        ' This runs on every tick, so the label text is only set when an edge moves.
        If fromHz = _viewLabelFromHz AndAlso toHz = _viewLabelToHz Then Return
        _viewLabelFromHz = fromHz
        _viewLabelToHz = toHz
        LblView.Text = $"{ClassArenaVfo.Format(fromHz)} – {ClassArenaVfo.Format(toHz)}"
    End Sub


#End Region
End Class

End Namespace
