Namespace CW1
''' <summary>Writes to a TCP link's writer one text at a time, each flushed at once; a link that
''' has gone (or goes while writing) is left to its reader to notice.</summary>
Friend NotInheritable Class ClassLinkLineWriter

    Private ReadOnly _lock As New Threading.SemaphoreSlim(1, 1)

    ''' <summary>Writes the text that the function gives, called while no other write runs;
    ''' nothing while the writer is Nothing. A failed write is handed to failed, when given.</summary>
    Public Async Function WriteAsync(writer As IO.StreamWriter, text As Func(Of String), Optional failed As Action(Of Exception) = Nothing) As Task
        If writer Is Nothing Then Return
        Await _lock.WaitAsync().ConfigureAwait(False)
        Try
            Await writer.WriteAsync(text()).ConfigureAwait(False)
            Await writer.FlushAsync().ConfigureAwait(False)
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
            failed?.Invoke(ex)
        Finally
            _lock.Release()
        End Try
    End Function

End Class
End Namespace
