Namespace CW1
''' <summary>
''' One keyed element or pause of a timing list: TimingType 0 is a signal, 1 the pause after it
''' (see TimingType). DotDash (1 dot, 2 dash) and PauseType (1 intra, 2 character, 3 word) are
''' what the decoder read it as.
''' </summary>
Public Class ClassTiming
    Public Property SequenceNumber As Long
    Public Property TimingType As Integer
    Public Property TimingMicroSeconds As Long
    Public Property DotDash As Integer
    Public Property PauseType As Integer
    Public Property DecodedSign As String = ""
    Public Property TimeStamp As TimeSpan
    Public Property IsDebounced As Boolean
    Public Property IsVirtual As Boolean
    Public Property Checked As Boolean
    Public Property DitMicroseconds As Long

    Public Function Clone() As ClassTiming
        Return DirectCast(MemberwiseClone(), ClassTiming)
    End Function
End Class
End Namespace
