Imports System.Net.Http
Imports System.Threading

Namespace CW1
''' <summary>
''' The URL switcher: a station device (relay board, smart plug) switched by calling a URL.
''' </summary>
Public Module ClassAuxDevUrlSwitcher

    ''' <summary>
    ''' Calls the switcher's URLs one after the other (only the AutoOn ones when autoOnOnly), each
    ''' with the given timeout, reporting each result through progress.
    ''' </summary>
    Public Async Function FireAutoUrlsAsync(config As UrlSwitcherConfig, autoOnOnly As Boolean, timeoutSeconds As Integer,
                                            progress As Action(Of String), ct As CancellationToken) As Task
        If config Is Nothing OrElse config.Entries Is Nothing Then Return
        Using client As New HttpClient With {.Timeout = TimeSpan.FromSeconds(Math.Max(1, timeoutSeconds))}
            For Each entry In config.Entries.Where(Function(e) e IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(e.Url) AndAlso (e.AutoOn OrElse Not autoOnOnly))
                ct.ThrowIfCancellationRequested()
                Try
                    Using response = Await client.GetAsync(entry.Url.Trim(), ct).ConfigureAwait(False)
                        progress?.Invoke($"{config.DeviceName}: {entry.Url} -> {CInt(response.StatusCode)} {response.ReasonPhrase}")
                    End Using
                Catch ex As Exception When Not ct.IsCancellationRequested
                    progress?.Invoke($"{config.DeviceName}: {entry.Url} failed: {ex.Message}")
                End Try
            Next
        End Using
    End Function

End Module
End Namespace
