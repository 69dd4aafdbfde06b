' Shared helpers edit and display a single-line answer as a text-plus-caret pair, returned as a
' read-only AnswerState. A caller passes the previous state's Text and Caret back in for each
' inserted string or key press. Every entry point treats null text as empty and first pulls the
' caret into range. VisibleCaretSlice turns a state into a fixed-width window for drawing.
' ExpectedSubmitLength gives the answer length required for the current target kind.
Namespace CW1
Public NotInheritable Class ClassBalloonAnswerEntry
  Private Const GroupLengthMin As Integer = 2
  Private Const GroupLengthMax As Integer = 5

  Private Sub New()
  End Sub

  ''' <summary>
  ''' The result lies in 0 to text.Length inclusive, where text.Length means after the last
  ''' character; text must already be non-null, which each caller ensures.
  ''' </summary>
  Private Shared Function NormalizedCaret(text As String, caret As Integer) As Integer
    Return Math.Max(0, Math.Min(text.Length, caret))
  End Function

  Public Shared Function InsertAtCaret(text As String, caret As Integer, value As String) As AnswerState
    Dim source As String = If(text, "")
    Dim inserted As String = If(value, "")
    Dim insertAt As Integer = NormalizedCaret(source, caret)
    Return New AnswerState(source.Insert(insertAt, inserted), insertAt + inserted.Length)
  End Function

  Public Shared Function EditAtCaret(text As String, caret As Integer, key As Keys) As AnswerState
    Dim source As String = If(text, "")
    Dim insertAt As Integer = NormalizedCaret(source, caret)
    Select Case key
      Case Keys.Left
        Return New AnswerState(source, Math.Max(0, insertAt - 1))
      Case Keys.Right
        Return New AnswerState(source, Math.Min(source.Length, insertAt + 1))
      Case Keys.Home
        Return New AnswerState(source, 0)
      Case Keys.End
        Return New AnswerState(source, source.Length)
      Case Keys.Back
        If insertAt = 0 Then Return New AnswerState(source, insertAt)
        Return New AnswerState(source.Remove(insertAt - 1, 1), insertAt - 1)
      Case Keys.Delete
        If insertAt >= source.Length Then Return New AnswerState(source, insertAt)
        Return New AnswerState(source.Remove(insertAt, 1), insertAt)
      ' Unhandled keys leave the text alone but still return the clamped caret.
      Case Else
        Return New AnswerState(source, insertAt)
    End Select
  End Function

  Public Shared Function VisibleCaretSlice(text As String, caret As Integer, maxChars As Integer) As AnswerState
    Dim source As String = If(text, "")
    Dim target As Integer = NormalizedCaret(source, caret)
    Dim limit As Integer = Math.Max(1, maxChars)
    ' The window is centred on the caret, then pulled left so it ends at the text's end; e.g.
    ' length 20, caret 15, limit 6 gives start 12, slice 12 to 17, caret 3.
    Dim start As Integer = Math.Max(0, target - limit \ 2)
    start = Math.Min(start, Math.Max(0, source.Length - limit))
    If target > start + limit Then start = target - limit
    Dim length As Integer = Math.Min(limit, source.Length - start)
    Return New AnswerState(source.Substring(start, length), target - start)
  End Function

  Public Shared Function ExpectedSubmitLength(targetSource As String, groupLength As Integer) As Integer
    Select Case targetSource
      Case "Characters"
        Return 1
      Case "Groups"
        ' A group length of 7 gives 5 and 0 gives 2; unrecognised sources give 0.
        Return Math.Max(GroupLengthMin, Math.Min(GroupLengthMax, groupLength))
      Case Else
        Return 0
    End Select
  End Function

  Public Structure AnswerState
    Public ReadOnly Text As String
    Public ReadOnly Caret As Integer

    Public Sub New(text As String, caret As Integer)
      Me.Text = If(text, "")
      ' The caret is kept exactly as passed; only the helpers above clamp it.
      Me.Caret = caret
    End Sub
  End Structure
End Class
End Namespace
