Namespace CW1
''' <summary>The rail of earlier answers beside the trainer, newest on top.</summary>
Public Class ClassTrainerDiffHistoryPanel
    Inherits Panel

    Private Const EntryHeight As Integer = 54
    Private Const MaxEntries As Integer = 30

    Private ReadOnly _entries As New List(Of (Columns As List(Of ClassTrainerCopyDiff.CopyDiffColumn), Revealed As Boolean))

    Public Sub New()
        DoubleBuffered = True
        Font = New Font(FontFamily.GenericMonospace, 11.0F, FontStyle.Bold)
    End Sub

    Public Sub AddEntry(columns As List(Of ClassTrainerCopyDiff.CopyDiffColumn), revealed As Boolean,
                        keyedCharacters As IList(Of ClassTrainerKeyingAnalysis.KeyedCharacter))
        Dim copy = New List(Of ClassTrainerCopyDiff.CopyDiffColumn)(If(columns, New List(Of ClassTrainerCopyDiff.CopyDiffColumn)()))
        If keyedCharacters IsNot Nothing Then ClassTrainerKeyingAnalysis.MarkUneven(copy, keyedCharacters)
        _entries.Insert(0, (copy, revealed))
        If _entries.Count > MaxEntries Then _entries.RemoveAt(_entries.Count - 1)
        Invalidate()
    End Sub

    Public Sub ClearEntries()
        _entries.Clear()
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim y = 4
        For Each entry In _entries
            If y > Height Then Exit For
            ClassTrainerCopyDiffPanel.DrawColumns(e.Graphics, Font, entry.Columns, 4, y, entry.Revealed)
            y += EntryHeight
        Next
    End Sub

End Class
End Namespace
