Namespace CW1
    Public Class TxPreStartRecord
        Public Property Trigger As String = ""
        Public Property WindowSeconds As Integer
        Public Property DecoderText As String = ""
        ''' <summary>
        ''' Starts as an empty list, so timings can be added without creating one first.
        ''' </summary>
        Public Property Timings As New List(Of ClassTiming)
        ''' <summary>
        ''' Defaults to TimeSpan.Zero until assigned.
        ''' </summary>
        Public Property Silence As TimeSpan
    End Class
End Namespace
