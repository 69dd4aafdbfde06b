Namespace CW1
''' <summary>
''' What DX Arena reads from the TX decoder: the Box's sidetone pitch, so that the partner is
''' pitched around it. Written for the arena while the decoder's Box session is out of the build;
''' the decoder's own members take its place when they come.
''' </summary>
Partial Public Class FormDecoding

    ''' <summary>The Box's sidetone pitch from its last report; 0 while unknown.</summary>
    Public Property LastKnownSidetoneHz As Integer

    ''' <summary>Asks the Box for its sidetone pitch; with no Box session here nothing is asked and
    ''' LastKnownSidetoneHz stays as it was.</summary>
    Public Function QuerySidetoneFreqAsync() As Task
        Return Task.CompletedTask
    End Function

End Class
End Namespace
