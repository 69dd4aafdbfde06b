Namespace CW1
''' <summary>
''' Keeps the Box's own Box-to-Box link off while a program uses the Box for itself (training
''' mode), so that its keying does not travel to a peer Box.
''' </summary>
Public Module ClassBox2BoxGuard

    ''' <summary>
    ''' Switches B2B off through the TX Decoder's Box session. The decoder is taken late-bound: it
    ''' needs only its SendCommandAsync(command) As Task.
    ''' </summary>
    Public Async Function EnsureOffViaDecoderAsync(decoder As Object) As Task
        If decoder Is Nothing Then Return
        Await CType(decoder.SendCommandAsync("B2B:OFF"), Task).ConfigureAwait(False)
    End Function

End Module
End Namespace
