Namespace CW1
Partial Public Class FormRemoteControlV2

    ''' <summary>Logs each read-back attempt of an advanced noise-blanker change, under the rig reply it reads (EXT-NBDEPTH / EXT-NBWIDTH).</summary>
    Friend Class NoiseBlankerConfirmationLogger
        Public Property Capture As NoiseBlankerContext
        Public Property Source As String

        Public Sub LogConfirmationAttempt(attempt As Integer, value As Integer?)
            Capture.Form.RaiseDebug(String.Format("{0} read-back {1}: {2} (requested {3})", Source, attempt,
                If(value.HasValue, value.Value.ToString(Globalization.CultureInfo.InvariantCulture), "no answer"), Capture.RequestedValue))
        End Sub
    End Class

End Class
End Namespace
