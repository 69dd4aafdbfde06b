Namespace CW1
''' <summary>
''' Test fixture of the DX Arena regression pieces: an audio router that keys nothing. Each own
''' message goes into Messages; it ends at once (whole when CompleteNormally), or, with Hold set,
''' stays on the air until FinishSend or an abort ends it. An abort counts in AbortCount, reports
''' KeyedOnAbort as the words keyed so far, and with DeferAbortCompletion the aborted message
''' returns only at FinishAbort.
''' </summary>
Friend Class ControlledRouter
    Inherits ClassQsoAudioRouter

    Private ReadOnly _messages As New List(Of String)
    Private ReadOnly _held As New List(Of TaskCompletionSource(Of Boolean))
    Private ReadOnly _aborted As New List(Of TaskCompletionSource(Of Boolean))
    Private _keyedOnLastAbort As String = ""

    Public Property Hold As Boolean
    Public Property CompleteNormally As Boolean
    Public Property DeferAbortCompletion As Boolean
    Public Property KeyedOnAbort As String = ""
    Public Property AbortCount As Integer

    ''' <summary>The own messages keyed so far, oldest first.</summary>
    Public ReadOnly Property Messages As List(Of String)
        Get
            SyncLock _messages
                Return New List(Of String)(_messages)
            End SyncLock
        End Get
    End Property

    Public Overrides ReadOnly Property LastOwnAbortKeyedWords As String
        Get
            Return _keyedOnLastAbort
        End Get
    End Property

    Public Overrides Function PlayOwnAsync(text As String, Optional turnaroundGate As Func(Of Boolean) = Nothing,
                                           Optional callToken As String = "") As Task(Of Boolean)
        SyncLock _messages
            _messages.Add(text)
            If Not Hold Then Return Task.FromResult(CompleteNormally)
            Dim onAir As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
            _held.Add(onAir)
            Return onAir.Task
        End SyncLock
    End Function

    ''' <summary>Ends the held messages; whole = True when they went out in full.</summary>
    Public Sub FinishSend(whole As Boolean)
        For Each onAir In Take(_held)
            onAir.TrySetResult(whole)
        Next
    End Sub

    ''' <summary>Lets the messages an abort cut short return (with DeferAbortCompletion).</summary>
    Public Sub FinishAbort()
        For Each onAir In Take(_aborted)
            onAir.TrySetResult(False)
        Next
    End Sub

    Public Overrides Sub AbortAll()
        Dim cut = Take(_held)
        SyncLock _messages
            AbortCount += 1
            _keyedOnLastAbort = If(KeyedOnAbort, "")
            If DeferAbortCompletion Then
                _aborted.AddRange(cut)
                cut.Clear()
            End If
        End SyncLock
        MyBase.AbortAll()
        For Each onAir In cut
            onAir.TrySetResult(False)
        Next
    End Sub

    Private Function Take(list As List(Of TaskCompletionSource(Of Boolean))) As List(Of TaskCompletionSource(Of Boolean))
        SyncLock _messages
            Dim taken As New List(Of TaskCompletionSource(Of Boolean))(list)
            list.Clear()
            Return taken
        End SyncLock
    End Function

End Class
End Namespace
