Namespace CW1
''' <summary>The report of a finished trainer session: the score, each character's accuracy and
''' most frequent confusion, the weak characters a drill would practise, the keying timing, and
''' the answers, of which a double-click replays the sent one.</summary>
Public Class ClassTrainerSessionReportPanel
    Inherits Panel

    Public Event ReplayRequested(sentText As String)

    Private ReadOnly _summary As New Label With {.Dock = DockStyle.Top, .Height = 44, .ForeColor = ClassRemoteControlV2Theme.TextPrimary}
    Private ReadOnly _timing As New Label With {.Dock = DockStyle.Top, .Height = 40, .ForeColor = ClassRemoteControlV2Theme.TextPrimary}
    Private ReadOnly _characters As New ListBox With {.Dock = DockStyle.Left, .Width = 220, .IntegralHeight = False}
    Private ReadOnly _answers As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
    Private _weak As New List(Of Char)
    Private _aggregate As ClassTrainerSessionAggregate

    Public Sub New()
        Controls.Add(_answers)
        Controls.Add(_characters)
        Controls.Add(_timing)
        Controls.Add(_summary)
        AddHandler _answers.DoubleClick, AddressOf Answers_DoubleClick
    End Sub

    ''' <summary>Whether a double-click on an answer replays it.</summary>
    Public Property ReplayEnabled As Boolean = True

    ''' <summary>The characters the session found weak, weakest first.</summary>
    Public ReadOnly Property WeakCharacters As List(Of Char)
        Get
            Return New List(Of Char)(_weak)
        End Get
    End Property

    Public Sub SetData(aggregate As ClassTrainerSessionAggregate, total As Integer, correct As Integer, durationMinutes As Double,
                       keyingSummary As ClassTrainerKeyingAnalysis.KeyingSummary)
        ClearData()
        If aggregate Is Nothing Then Return
        _aggregate = aggregate
        _weak = aggregate.GetWeakCharacters()
        _summary.Text = $"{correct} of {total} right · characters {aggregate.CorrectTargetChars}/{aggregate.TotalTargetChars} " &
                        $"({aggregate.CharacterAccuracy:P0}) · best streak {aggregate.BestStreak} · {durationMinutes:0.0} min" &
                        If(_weak.Count > 0, Environment.NewLine & "Weak: " & String.Join(" ", _weak), "")
        For Each row In aggregate.GetCharacterRows()
            _characters.Items.Add($"{row.sent}  {row.correct}/{row.seen}" &
                                  If(row.topConfusionCount > 0, $"  ↔ {row.topConfusion} ({row.topConfusionCount}x)", ""))
        Next
        For Each item In aggregate.Items
            _answers.Items.Add($"{If(item.IsCorrect, "✓", "✗")} {item.ExpectedText} → {If(item.WasRevealed, "(revealed)", item.ActualText)}")
        Next
        _timing.Text = If(keyingSummary IsNot Nothing AndAlso keyingSummary.HasData,
                          $"Keying: dash to dot 1 : {keyingSummary.DashToDot:0.0} · {keyingSummary.CorrectKeyed} keyed right, {keyingSummary.CorrectUneven} uneven", "")
    End Sub

    Public Sub ClearData()
        _aggregate = Nothing
        _weak = New List(Of Char)
        _summary.Text = ""
        _timing.Text = ""
        _characters.Items.Clear()
        _answers.Items.Clear()
    End Sub

    Public Sub SetTimingVisible(visible As Boolean)
        _timing.Visible = visible
    End Sub

    Private Sub Answers_DoubleClick(sender As Object, e As EventArgs)
        Dim index = _answers.SelectedIndex
        If Not ReplayEnabled OrElse _aggregate Is Nothing OrElse index < 0 OrElse index >= _aggregate.Items.Count Then Return
        RaiseEvent ReplayRequested(_aggregate.Items(index).ExpectedText)
    End Sub

End Class
End Namespace
