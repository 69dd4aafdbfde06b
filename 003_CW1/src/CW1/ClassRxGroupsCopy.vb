Namespace CW1
''' <summary>
''' The state of one transcript group copy: the characters the operator has typed
''' into a fixed grid, with a caret, blank cells and an undo history.
'''
''' A blank is represented by a placeholder char so the string stays index-aligned.
''' Input maps into the active character set: '*' and '_' give a blank,
''' '-' becomes '=', '#' becomes '/'; other off-set keys vanish.
'''
''' Every destructive edit pushes a (content, caret) snapshot onto a bounded
''' stack and UNDO restores the most recent one.
''' </summary>
Public Class ClassRxGroupsCopy
    ''' <summary>The placeholder representing a blank cell.</summary>
    Public Const Blank As Char = "_"c

    ''' <summary>A copy is capped so one pass stays a reasonable size.</summary>
    Public Const MaxCells As Integer = 4000

    Private Const UndoDepth As Integer = 200

    ''' <summary>
    ''' Cells hold typed characters with Blank as a placeholder, so index i is always grid cell i.
    ''' </summary>
    Private ReadOnly _cells As New List(Of Char)
    ''' <summary>
    ''' Each snapshot is the full Text plus caret, taken before an edit. PushUndo keeps at most
    ''' UndoDepth of them.
    ''' </summary>
    Private ReadOnly _undo As New Stack(Of (content As String, caret As Integer))

    Private _caret As Integer

    ''' <summary>Raised when the typing content (cells or caret) changes.</summary>
    Public Event Changed()

    Public Property CharacterSet As String = ClassRxGroupsText.CharacterSet("Mixed")
    Public Property CellsPerRow As Integer = 25

    ''' <summary>The number of typed cells.</summary>
    Public ReadOnly Property Count As Integer
        Get
            Return _cells.Count
        End Get
    End Property

    ''' <summary>The caret's grid index; clamped to the valid range when set.</summary>
    Public Property Caret As Integer
        Get
            Return _caret
        End Get
        Set(ByVal value As Integer)
            ' The caret may sit at Count, one past the last cell, which is where the next key is
            ' inserted. Moves that hit an edge are clamped and raise no Changed.
            Dim clamped As Integer = Math.Max(0, Math.Min(_cells.Count, value))
            If clamped = _caret Then Return
            _caret = clamped
            RaiseEvent Changed()
        End Set
    End Property

    ''' <summary>The cell at an index; blank reads as the placeholder char.</summary>
    Public Function CellAt(ByVal index As Integer) As Char
        Return _cells(index)
    End Function

    ''' <summary>Everything held, blanks and all, in order.</summary>
    Public ReadOnly Property Text As String
        Get
            Return New String(_cells.ToArray())
        End Get
    End Property

    ''' <summary>The operator's content with the blank placeholders stripped out.</summary>
    Public ReadOnly Property ScoringText As String
        Get
            Return Text.Replace(Blank.ToString(), "")
        End Get
    End Property

    ''' <summary>
    ''' The operator's grid read in groups of five characters with a space between
    ''' groups.
    ''' </summary>
    Public Function GroupedText() As String
        ' Capacity is one space per five cells plus slack. For example, 12 cells reserve 15 and
        ' "ABCDE FGHIJ KL" uses 14.
        Dim builder As New System.Text.StringBuilder(_cells.Count + _cells.Count \ 5 + 1)
        For ix As Integer = 0 To _cells.Count - 1
            If ix > 0 AndAlso ix Mod 5 = 0 Then builder.Append(" "c)
            builder.Append(_cells(ix))
        Next
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Maps one input key into the character set: '-' becomes '=', '#' becomes
    ''' '/'; '*' and the blank key give the blank placeholder. Any other key is
    ''' upper-cased and accepted only if the set allows it, otherwise Nothing so it
    ''' vanishes.
    ''' </summary>
    Public Function MapKey(ByVal ch As Char) As Char
        Select Case ch
            Case "-"c
                ch = "="c
            Case "#"c
                ch = "/"c
            ' This returns before the set check, so a blank is accepted whatever CharacterSet
            ' holds.
            Case "*"c, Blank
                Return Blank
        End Select

        ' '=' and '/' from the remaps above still have to be in the set.
        ch = Char.ToUpperInvariant(ch)
        If If(Me.CharacterSet, "").IndexOf(ch) >= 0 Then Return ch
        ' Nothing is Chr(0) for a Char, which is what callers test against.
        Return Nothing
    End Function

    ''' <summary>Inserts a typed character at the caret after character-set
    ''' routing; returns False (and the caret does not move) if the key maps to
    ''' nothing or the copy is at its cap.</summary>
    Public Function TypeCharacter(ByVal ch As Char) As Boolean
        Dim mapped As Char = MapKey(ch)
        ' Refusals return before PushUndo, so a rejected key leaves no undo entry.
        If mapped = Nothing OrElse _cells.Count >= MaxCells Then Return False
        PushUndo()
        ' This inserts rather than overwrites, so the cells after the caret shift right by one.
        _cells.Insert(_caret, mapped)
        _caret += 1
        RaiseEvent Changed()
        Return True
    End Function

    ''' <summary>SPACE: pads with blanks up to the next group-of-five boundary so
    ''' the caret rests past a completed group. Nothing happens when the caret is
    ''' already on a boundary or the padding would pass the cap.</summary>
    Public Sub TypeSpace()
        ' For example, caret 7 gives 2, so three blanks are inserted and the caret ends at 10. The
        ' cells after the caret shift right by that many.
        Dim toCommitBoundary As Integer = _caret Mod 5
        If toCommitBoundary = 0 Then Return
        Dim padCount As Integer = 5 - toCommitBoundary
        ' The padding is applied in full or not at all.
        If _cells.Count + padCount > MaxCells Then Return
        PushUndo()
        For pad As Integer = 1 To padCount
            _cells.Insert(_caret, Blank)
            _caret += 1
        Next
        RaiseEvent Changed()
    End Sub

    ''' <summary>Backspace: deletes the character before the caret; the caret closes
    ''' around - there are no gaps to fall into.</summary>
    Public Sub Backspace()
        ' No-op guards sit before PushUndo so they do not fill the history.
        If _caret = 0 Then Return
        PushUndo()
        _cells.RemoveAt(_caret - 1)
        _caret -= 1
        RaiseEvent Changed()
    End Sub

    ''' <summary>Delete: deletes the character at the caret; the caret doesn't move.</summary>
    Public Sub Delete()
        If _caret >= _cells.Count Then Return
        PushUndo()
        _cells.RemoveAt(_caret)
        RaiseEvent Changed()
    End Sub

    Public Sub MoveLeft()
        Caret = _caret - 1
    End Sub

    Public Sub MoveRight()
        Caret = _caret + 1
    End Sub

    Public Sub MoveRowStart()
        ' CellsPerRow must be above zero, because Mod by zero throws. With 25 per row, caret 37
        ' goes to 25.
        Caret = _caret - (_caret Mod CellsPerRow)
    End Sub

    Public Sub MoveRowEnd()
        Dim rowStart As Integer = _caret - (_caret Mod CellsPerRow)
        ' The row end is one past the row's last cell. Caret 37 gives 50, clamped to Count.
        Caret = Math.Min(_cells.Count, rowStart + CellsPerRow)
    End Sub

    Public Sub MoveSheetStart()
        Caret = 0
    End Sub

    Public Sub MoveSheetEnd()
        Caret = _cells.Count
    End Sub

    ''' <summary>One row up, clamping at the first cell.</summary>
    Public Sub MoveUp()
        ' From the top row the caret jumps to cell 0 rather than staying in its column.
        Caret = If(_caret >= CellsPerRow, _caret - CellsPerRow, 0)
    End Sub

    Public Sub MoveDown()
        ' Past the end, the setter clamps this to Count.
        Caret = _caret + CellsPerRow
    End Sub

    ''' <summary>Undoes the last destructive edit by restoring the most recent
    ''' recorded snapshot.</summary>
    Public Sub Undo()
        If _undo.Count = 0 Then Return
        Dim earlier = _undo.Pop()
        _cells.Clear()
        _cells.AddRange(earlier.content)
        ' The caret is written directly so only one Changed is raised.
        _caret = Math.Max(0, Math.Min(_cells.Count, earlier.caret))
        RaiseEvent Changed()
    End Sub

    Public ReadOnly Property CanUndo As Boolean
        Get
            Return _undo.Count > 0
        End Get
    End Property

    ''' <summary>Empties the copy (preserving the character set). Clear is not
    ''' undoable - the undo stack is dropped.</summary>
    Public Sub Clear()
        _cells.Clear()
        _undo.Clear()
        _caret = 0
        RaiseEvent Changed()
    End Sub

    ''' <summary>Re-creates the copy from previously saved text, caret at the end;
    ''' whitespace and characters outside the active character set are dropped on
    ''' the way in. Not undoable - the undo stack is dropped; blanks survive as
    ''' placeholders.</summary>
    Public Sub Load(ByVal copyText As String)
        _cells.Clear()
        _undo.Clear()
        ' Nothing loads as an empty copy.
        For Each c As Char In If(copyText, "")
            ' This drops the group spaces that GroupedText adds, so its output reloads cleanly.
            If Char.IsWhiteSpace(c) Then Continue For
            Dim mapped As Char = MapKey(c)
            ' Input beyond MaxCells is silently cut off.
            If mapped <> Nothing AndAlso _cells.Count < MaxCells Then _cells.Add(mapped)
        Next
        _caret = _cells.Count
        RaiseEvent Changed()
    End Sub

    ''' <summary>Snapshots content and caret onto the undo stack; the bound keeps
    ''' the newest UndoDepth states (dropping the oldest only past that far back).</summary>
    Private Sub PushUndo()
        ' Stack enumeration runs newest first. Take keeps the newest UndoDepth-1, and Reverse
        ' re-pushes them oldest first so the newest is back on top. At 200 entries, only the
        ' oldest is dropped.
        If _undo.Count >= UndoDepth Then
            Dim earlier = _undo.Take(UndoDepth - 1).Reverse().ToList()
            _undo.Clear()
            For Each snapshot In earlier
                _undo.Push(snapshot)
            Next
        End If
        _undo.Push((Text, _caret))
    End Sub
End Class
End Namespace
