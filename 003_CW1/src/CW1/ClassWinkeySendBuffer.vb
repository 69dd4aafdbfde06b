Namespace CW1
''' <summary>
''' A WinKeyer-style send buffer: characters and buffered speed changes wait here until the
''' software keyer locks them one by one. Characters not yet locked can still be edited with the
''' WinKeyer pointer commands (overwrite, append, insert nulls); positions count from the start of
''' the current run, which begins again once everything is keyed.
''' </summary>
Public NotInheritable Class ClassWinkeySendBuffer

    Public Enum EntryKind
        Character
        SpeedSet
        Null
    End Enum

    ''' <summary>One buffer entry as handed to the keyer by <see cref="TryLockNext"/>.</summary>
    Public NotInheritable Class Entry
        Public Property Kind As EntryKind
        Public Property Ch As Char
        Public Property Wpm As Integer
    End Class

    Private ReadOnly _sync As New Object()
    Private ReadOnly _entries As New List(Of Entry)()
    Private ReadOnly _sent As New Text.StringBuilder()
    Private _locked As Integer
    ''' <summary>-1: new input goes to the end.</summary>
    Private _pointer As Integer = -1

    Public Sub AppendCharacter(c As Char)
        Put(New Entry With {.Kind = EntryKind.Character, .Ch = c})
    End Sub

    Public Sub AppendSpeedSet(wpm As Integer)
        Put(New Entry With {.Kind = EntryKind.SpeedSet, .Wpm = wpm})
    End Sub

    Private Sub Put(item As Entry)
        SyncLock _sync
            If _pointer < 0 OrElse _pointer >= _entries.Count Then
                _entries.Add(item)
                If _pointer >= 0 Then _pointer = _entries.Count
            Else
                ' Overwrite: a place already keyed stays as it went out.
                If _pointer >= _locked Then _entries(_pointer) = item
                _pointer += 1
            End If
        End SyncLock
    End Sub

    ''' <summary>0x16 0x01 nn: new input overwrites from position nn on (the first character is 1).</summary>
    Public Sub PointerMoveOverwrite(position As Integer)
        SyncLock _sync
            _pointer = Math.Max(0, position - 1)
        End SyncLock
    End Sub

    ''' <summary>0x16 0x02 nn: what stands from position nn on (not yet keyed) is dropped, new
    ''' input is appended there.</summary>
    Public Sub PointerMoveAppend(position As Integer)
        SyncLock _sync
            Dim cut As Integer = Math.Max(_locked, Math.Min(position - 1, _entries.Count))
            _entries.RemoveRange(cut, _entries.Count - cut)
            _pointer = -1
        End SyncLock
    End Sub

    ''' <summary>0x16 0x03 nn: nn nulls put at the input position as any input is (appended, or over
    ''' what stands there in overwrite mode), the pointer moving past them; the keyer skips them.</summary>
    Public Sub PointerInsertNulls(count As Integer)
        For i As Integer = 1 To count
            Put(New Entry With {.Kind = EntryKind.Null})
        Next
    End Sub

    ''' <summary>0x08: the last character not yet keyed is taken back.</summary>
    Public Sub Backspace()
        SyncLock _sync
            If _pointer < 0 AndAlso _entries.Count > _locked Then _entries.RemoveAt(_entries.Count - 1)
        End SyncLock
    End Sub

    ''' <summary>Hands the next entry to the keyer (nulls skipped); False when none waits.</summary>
    Public Function TryLockNext(entry As Entry) As Boolean
        SyncLock _sync
            While _locked < _entries.Count AndAlso _entries(_locked).Kind = EntryKind.Null
                _locked += 1
            End While
            If _locked >= _entries.Count Then
                ' Everything went out: the next input starts a new run at position 0.
                If _pointer < 0 Then
                    _entries.Clear()
                    _locked = 0
                End If
                Return False
            End If
            Dim item As Entry = _entries(_locked)
            _locked += 1
            entry.Kind = item.Kind
            entry.Ch = item.Ch
            entry.Wpm = item.Wpm
            If item.Kind = EntryKind.Character AndAlso AscW(item.Ch) >= 32 Then _sent.Append(item.Ch)
            Return True
        End SyncLock
    End Function

    Public ReadOnly Property HasPending As Boolean
        Get
            SyncLock _sync
                For i As Integer = _locked To _entries.Count - 1
                    If _entries(i).Kind <> EntryKind.Null Then Return True
                Next
                Return False
            End SyncLock
        End Get
    End Property

    ''' <summary>The places of the current run handed to the keyer (nulls skipped included).</summary>
    Public ReadOnly Property LockedCount As Integer
        Get
            SyncLock _sync
                Return _locked
            End SyncLock
        End Get
    End Property

    ''' <summary>Every character locked for keying since the last <see cref="Clear"/>.</summary>
    Public ReadOnly Property SentText As String
        Get
            SyncLock _sync
                Return _sent.ToString()
            End SyncLock
        End Get
    End Property

    Public Sub Clear()
        SyncLock _sync
            _entries.Clear()
            _sent.Clear()
            _locked = 0
            _pointer = -1
        End SyncLock
    End Sub

End Class
End Namespace
