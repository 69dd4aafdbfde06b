Namespace CW1
''' <summary>TX with the decoder window: the attempt is keyed on the paddle and read by the
''' decoder, whose text comes in through OnDecodedTextReceived.</summary>
Partial Public Class FormTX

    Private WithEvents _decodingForm As FormDecoding

    Private Sub FormTX_Load(sender As Object, e As EventArgs) Handles Me.Load
        If ClassDesignerHelper.IsInDesignerHost() OrElse _decodingForm IsNot Nothing Then Return
        _decodingForm = New FormDecoding()
        _decodingForm.Show()
        _decodingForm.Location = New Point(Location.X, Location.Y + Height)
    End Sub

    Private Sub _decodingForm_TextDecoded(text As String, newSign As String) Handles _decodingForm.TextDecoded
        If InvokeRequired Then
            BeginInvoke(Sub() OnDecodedTextReceived(text, newSign))
        Else
            OnDecodedTextReceived(text, newSign)
        End If
    End Sub

    Private Sub ClearDecoder()
        If _decodingForm IsNot Nothing AndAlso Not _decodingForm.IsDisposed Then _decodingForm.ClearData(True)
    End Sub

    Private Sub CollectDecoderTimings(ByRef timings As List(Of ClassTiming))
        If _decodingForm IsNot Nothing AndAlso Not _decodingForm.IsDisposed Then timings = _decodingForm.GetLocalTimingSnapshot()
    End Sub

    Private Sub ShowAttemptInDecoder(timings As List(Of ClassTiming), decoded As String)
        If _decodingForm Is Nothing OrElse _decodingForm.IsDisposed Then Return
        _decodingForm.ShowAttempt(timings, decoded)
    End Sub

End Class
End Namespace
