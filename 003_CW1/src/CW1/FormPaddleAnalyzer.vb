Namespace CW1
''' <summary>
''' Paddle Analyzer: the marks and gaps keyed on the paddle through the OpenShack Box, measured.
''' Dots and dashes are told apart by their length, and the window shows the dot and dash
''' lengths, their ratio (1 : 3 is ideal), the gap inside characters, the speed and what was read.
''' </summary>
Public Class FormPaddleAnalyzer
    Inherits ClassRemoteControlV2FormBase

    Private ReadOnly _marksUs As New List(Of Double)
    Private ReadOnly _gapsUs As New List(Of Double)
    Private ReadOnly _read As New Text.StringBuilder()
    Private ReadOnly _characterMarks As New List(Of Double)
    Private _box As ClassTrainerBoxConnection
    ''' <summary>The keyer speed the Box reports, 0 while unknown.</summary>
    Friend BoxWpm As Integer
    Private WithEvents _idle As New Timer With {.Interval = 800}

    Friend ReadOnly BtnConnect As New Button With {.Text = "Connect", .Location = New Point(16, 54), .Width = 100}
    Friend ReadOnly BtnClear As New Button With {.Text = "Clear", .Location = New Point(126, 54), .Width = 100}
    Friend ReadOnly LblStatus As New Label With {.Location = New Point(240, 58), .AutoSize = True}
    Friend ReadOnly LblAnalysis As New Label With {.Location = New Point(16, 96), .Size = New Size(520, 150), .Font = New Font(FontFamily.GenericMonospace, 11.0F)}

    Public Sub New()
        Text = "Paddle Analyzer"
        ClientSize = New Size(560, 260)
        BackColor = ClassRemoteControlV2Theme.Surface
        LblAnalysis.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        LblStatus.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        Controls.AddRange(New Control() {BtnConnect, BtnClear, LblStatus, LblAnalysis})
        AddHandler BtnConnect.Click, AddressOf BtnConnect_Click
        AddHandler BtnClear.Click, Sub() ClearAnalysis()
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        Dim chromeBar As New ClassRemoteControlV2ChromeBar With {
            .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .BrandText = "PADDLE ANALYZER"}
        Controls.Add(chromeBar)
        ClearAnalysis()
    End Sub

    Private Async Sub BtnConnect_Click(sender As Object, e As EventArgs)
        _box?.Dispose()
        _box = New ClassTrainerBoxConnection()
        AddHandler _box.TxEdgeReceived, Sub(timingType, durationUs) BeginInvoke(New Action(Sub() AddEdge(timingType, durationUs)))
        AddHandler _box.KeyerStatusReported, Sub(wpm, paddleMode) BeginInvoke(New Action(Sub() BoxWpm = wpm))
        AddHandler _box.ConnectionStatusChanged, Sub(connected, message) BeginInvoke(New Action(Sub() LblStatus.Text = If(connected, "CONNECTED · key on the paddle", message)))
        Try
            If ClassGeneralSettingsStore.HardwareConnectThroughNetwork Then
                Await _box.ConnectNetworkAsync(ClassGeneralSettingsStore.HardwareIPAddress)
            Else
                _box.ConnectSerial(CStr(ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort))
            End If
            Await _box.EnableTrainingModeAsync()
        Catch ex As Exception
            LblStatus.Text = "The OpenShack Box cannot be reached: " & ex.Message
        End Try
    End Sub

    Private Sub ClearAnalysis()
        _marksUs.Clear()
        _gapsUs.Clear()
        _characterMarks.Clear()
        _read.Clear()
        LblAnalysis.Text = "Key on the paddle; the timing shows here."
    End Sub

    ''' <summary>One edge from the Box: timingType 0 ends a mark, 1 ends a gap (key down again).</summary>
    Friend Sub AddEdge(timingType As Integer, durationUs As Double)
        If durationUs <= 0 Then Return
        _idle.Stop()
        If timingType = 0 Then
            _marksUs.Add(durationUs)
            _characterMarks.Add(durationUs)
            _idle.Start()
        ElseIf _characterMarks.Count > 0 Then
            If durationUs >= DotUs() * 2 Then
                EndCharacter(durationUs >= DotUs() * 5)
            Else
                _gapsUs.Add(durationUs)
            End If
        End If
        ShowAnalysis()
    End Sub

    ''' <summary>The dot length: the mean of the marks up to the cutoff, else the Box's dot.</summary>
    Private Function DotUs() As Double
        Dim cut = If(_marksUs.Count > 0, Cutoff(), 0.0)
        If _marksUs.Any(Function(m) m <= cut) Then Return _marksUs.Where(Function(m) m <= cut).Average()
        Return If(BoxWpm > 0, 1200000.0 / BoxWpm, 60000)
    End Function

    ''' <summary>Dots end at the midpoint of the shortest and longest mark; marks that are alike
    ''' are dots up to two of the Box's dots (all of them while its speed is unknown).</summary>
    Private Function Cutoff() As Double
        Dim shortest = _marksUs.Min(), longest = _marksUs.Max()
        If longest >= shortest * 1.8 Then Return (shortest + longest) / 2
        Return If(BoxWpm > 0, 2400000.0 / BoxWpm, longest)
    End Function

    Private Sub EndCharacter(wordEnds As Boolean)
        Dim cut = Cutoff()
        Dim c As Char
        _read.Append(If(ClassTrainerTxDecoder.TryGetCharacterByPattern(String.Concat(_characterMarks.Select(Function(m) If(m <= cut, "."c, "-"c))), c), c, "*"c))
        If wordEnds Then _read.Append(" "c)
        _characterMarks.Clear()
    End Sub

    Private Sub ShowAnalysis()
        Dim cut = Cutoff()
        Dim dots = _marksUs.Where(Function(m) m <= cut).ToList()
        Dim dashes = _marksUs.Where(Function(m) m > cut).ToList()
        Dim dot = DotUs()
        Dim dotMs = dot / 1000.0
        Dim lines As New List(Of String) From {
            $"Dots:   {dots.Count,4}  {dotMs,6:0.0} ms",
            $"Dashes: {dashes.Count,4}  " & If(dashes.Count > 0, $"{dashes.Average() / 1000.0,6:0.0} ms   ratio 1 : {dashes.Average() / dot:0.00}", "     -"),
            "Gaps:   " & If(_gapsUs.Count > 0, $"{_gapsUs.Count,4}  {_gapsUs.Average() / 1000.0,6:0.0} ms   ({_gapsUs.Average() / dot:0.00} dots)", "   -"),
            $"Speed:  {1200.0 / dotMs:0} WpM",
            "Read:   " & _read.ToString()}
        LblAnalysis.Text = String.Join(Environment.NewLine, lines)
    End Sub

    ''' <summary>Ends the last character for the reading; the Box sends no edge after the last mark.</summary>
    Private Sub Idle_Tick(sender As Object, e As EventArgs) Handles _idle.Tick
        _idle.Stop()
        FlushCharacter()
    End Sub

    Friend Sub FlushCharacter()
        If _characterMarks.Count > 0 Then EndCharacter(False)
        If _marksUs.Count > 0 Then ShowAnalysis()
    End Sub

    ''' <summary>Closing gives the Box its outputs back, as the user's disconnect does.</summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        _idle.Stop()
        ' A failed disconnect is ignored; the link is still disposed.
        Try
            _box?.DisconnectExplicitAsync().Wait(2000)
        Catch ex As AggregateException
        End Try
        _box?.Dispose()
        _box = Nothing
        MyBase.OnFormClosing(e)
    End Sub

End Class
End Namespace
