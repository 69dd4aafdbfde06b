Imports System.Runtime.ExceptionServices
Imports System.Diagnostics

Namespace CW1
' While a debugger is attached, counts every first-chance exception by type and throwing
' method, so a run can report how many exceptions were thrown under the debugger.
Friend NotInheritable Class ClassArenaDebuggerExceptionLog
    Implements IDisposable

    ' report cap -- sources named per line
    Private Const MaxSourcesPerLine As Integer = 4

    Private ReadOnly _lock As New Object()
    Private ReadOnly _sources As New Dictionary(Of String, Integer)()
    Private _total As Integer = 0
    Private _attached As Boolean = False

    ' Re-entrancy guard: an exception thrown inside the handler raises the event again on the same thread.
    <ThreadStatic> Private Shared _inHandler As Boolean = False

    ''' <summary>
    ''' Only a debugger attached at construction is seen; attaching later counts nothing.
    ''' </summary>
    Sub New()
        If Debugger.IsAttached Then
            AddHandler AppDomain.CurrentDomain.FirstChanceException, AddressOf OnFirstChance
            _attached = True
        End If
    End Sub

    Private Sub OnFirstChance(sender As Object, e As FirstChanceExceptionEventArgs)
        If _inHandler Then Exit Sub
        _inHandler = True
        ' Any failure while recording drops that one exception from the count, and nothing escapes
        ' the handler.
        Try
            Dim key = e.Exception.GetType().Name & " @ " & FirstOwnFrame()
            SyncLock _lock
                _total += 1
                Dim n As Integer = 0
                _sources.TryGetValue(key, n)
                _sources(key) = n + 1
            End SyncLock
        Catch
        Finally
            ' Cleared in Finally so the guard can't stay set after a failure.
            _inHandler = False
        End Try
    End Sub

    ' First stack frame that belongs to this program, other than this class.
    Private Shared Function FirstOwnFrame() As String
        ' Skips this method and OnFirstChance, so the search starts at the frame that invoked the
        ' handler.
        For Each frame In New StackTrace(2, False).GetFrames()
            Dim method = frame.GetMethod()
            Dim declaringType = method?.DeclaringType
            If declaringType?.FullName IsNot Nothing AndAlso declaringType.FullName.StartsWith("CW1.", StringComparison.Ordinal) AndAlso declaringType IsNot GetType(ClassArenaDebuggerExceptionLog) Then
                ' Drops the "CW1." prefix.
                Return declaringType.FullName.Substring(4) & "." & method.Name
            End If
        Next
        Return "framework"
    End Function

    ' The report line, or Nothing when no exception was seen.
    ' Resets the log -- each arena run reports only its own exceptions.
    Function TakeReport() As String
        SyncLock _lock
            If _total = 0 Then Return Nothing
            Dim top = _sources.OrderByDescending(Function(kv) kv.Value).Take(MaxSourcesPerLine) _
                .Select(Function(kv) If(kv.Value > 1, $"{kv.Key} ×{kv.Value}", kv.Key)).ToList()
            ' Sources beyond the shown four are summarised by count.
            Dim more = _sources.Count - top.Count
            Dim line = $"EXCEPTIONS UNDER THE DEBUGGER: {_total} — {String.Join(", ", top)}" &
                If(more > 0, $", {more} MORE SOURCES", "") &
                " (EACH ONE STOPS THE AUDIO FOR A MOMENT)"
            ' Cleared after the line is built, so the next run starts at zero.
            _total = 0
            _sources.Clear()
            Return line
        End SyncLock
    End Function

    Sub Dispose() Implements IDisposable.Dispose
        ' Repeat calls do nothing once the handler is removed.
        If _attached Then
            _attached = False
            RemoveHandler AppDomain.CurrentDomain.FirstChanceException, AddressOf OnFirstChance
        End If
    End Sub

End Class
End Namespace
