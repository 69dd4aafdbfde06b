Namespace CW1
''' <summary>
''' Fixtures of the DX Arena regression pieces of the own keyer (CW1 9, CwArena 16) that the pieces
''' use and no piece declares.
''' </summary>
Partial Module TestDxArenaRegression

    ''' <summary>A VFO knob listener that notes each chord slot it gets.</summary>
    Friend NotInheritable Class KnobProbe
        Implements IVfoKnobListener
        Public ReadOnly Slots As New List(Of Integer)
        Public Sub OnVfoKnobChord(slot As Integer) Implements IVfoKnobListener.OnVfoKnobChord
            Slots.Add(slot)
        End Sub
    End Class

    ''' <summary>A Box whose sends are logged; while Done is set, a send reports SendStarted and
    ''' completes only once ReleaseSend does.</summary>
    Partial Friend NotInheritable Class BoxSessionFixture
        Public SendStarted As TaskCompletionSource(Of Boolean)
        Public ReleaseSend As TaskCompletionSource(Of Boolean)
        Friend Function SendCommandAsync(command As String) As Task
            SyncLock Log
                Log.Add(command)
            End SyncLock
            If Not Done Then Return Task.CompletedTask
            SendStarted.TrySetResult(True)
            Return ReleaseSend.Task
        End Function
    End Class

    ''' <summary>A Box for the audio router: sends are logged, and the keyer state query reports
    ''' SendStarted and answers once ShowReply is given.</summary>
    Friend NotInheritable Class RouterSessionFixture
        Public Commands As List(Of String)
        Public SendStarted As TaskCompletionSource(Of Boolean)
        Public ShowReply As TaskCompletionSource(Of String)
        Friend Function SendCommandAsync(command As String) As Task
            SyncLock Commands
                Commands.Add(command)
            End SyncLock
            Return Task.CompletedTask
        End Function
        Friend Function QueryShowAsync() As Task(Of String)
            SendStarted.TrySetResult(True)
            Return ShowReply.Task
        End Function
    End Class

End Module
End Namespace
