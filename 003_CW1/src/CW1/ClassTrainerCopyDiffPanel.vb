Namespace CW1
''' <summary>Draws a copy against what was sent, one column a character: the sent character on
''' top, the typed one below, coloured right, wrong, missed or extra; uneven keying is
''' underlined.</summary>
Public Class ClassTrainerCopyDiffPanel
    Inherits Panel

    Private Const ColumnWidth As Integer = 22
    Private Const RowHeight As Integer = 24

    Private _columns As New List(Of ClassTrainerCopyDiff.CopyDiffColumn)
    Private _revealed As Boolean

    Public Sub New()
        DoubleBuffered = True
        Font = New Font(FontFamily.GenericMonospace, 13.0F, FontStyle.Bold)
        Height = RowHeight * 2 + 8
    End Sub

    ''' <summary>Shows the columns; a revealed answer is drawn dimmed, keyed characters mark their
    ''' uneven columns.</summary>
    Public Sub SetDiff(columns As List(Of ClassTrainerCopyDiff.CopyDiffColumn), revealed As Boolean,
                       keyedCharacters As IList(Of ClassTrainerKeyingAnalysis.KeyedCharacter))
        _columns = New List(Of ClassTrainerCopyDiff.CopyDiffColumn)(If(columns, New List(Of ClassTrainerCopyDiff.CopyDiffColumn)()))
        If keyedCharacters IsNot Nothing Then ClassTrainerKeyingAnalysis.MarkUneven(_columns, keyedCharacters)
        _revealed = revealed
        Width = Math.Max(ColumnWidth, _columns.Count * ColumnWidth + 8)
        Invalidate()
    End Sub

    Public Sub ClearDiff()
        _columns.Clear()
        Invalidate()
    End Sub

    Friend Shared Function StateColor(state As ClassTrainerCopyDiff.CopyDiffState) As Color
        Select Case state
            Case ClassTrainerCopyDiff.CopyDiffState.Correct : Return ClassRemoteControlV2Theme.LedGreenOn
            Case ClassTrainerCopyDiff.CopyDiffState.Extra : Return ClassRemoteControlV2Theme.LedAmberOn
            Case Else : Return ClassRemoteControlV2Theme.LedRedOn
        End Select
    End Function

    ''' <summary>Draws the columns from x on: sent above, answer below.</summary>
    Friend Shared Sub DrawColumns(g As Graphics, font As Font, columns As IList(Of ClassTrainerCopyDiff.CopyDiffColumn), x As Integer, y As Integer, dimmed As Boolean)
        For Each column In columns
            Dim color = StateColor(column.State)
            If dimmed Then color = ControlPaint.Dark(color)
            Dim sent = If(column.SentChar = Chr(0), "·", column.SentChar.ToString())
            Dim answer = If(column.AnswerChar = Chr(0), "_", column.AnswerChar.ToString())
            TextRenderer.DrawText(g, sent, font, New Rectangle(x, y, ColumnWidth, RowHeight), ClassRemoteControlV2Theme.TextPrimary)
            TextRenderer.DrawText(g, answer, font, New Rectangle(x, y + RowHeight, ColumnWidth, RowHeight), color)
            If column.Uneven Then
                Using pen As New Pen(ClassRemoteControlV2Theme.LedAmberOn, 2)
                    g.DrawLine(pen, x + 3, y + RowHeight * 2 - 2, x + ColumnWidth - 3, y + RowHeight * 2 - 2)
                End Using
            End If
            x += ColumnWidth
        Next
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        DrawColumns(e.Graphics, Font, _columns, 4, 4, _revealed)
    End Sub

End Class
End Namespace
