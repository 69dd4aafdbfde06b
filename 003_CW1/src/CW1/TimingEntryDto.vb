' Plain data holder for one timing entry: a sequence number, a timing type, a duration in
' microseconds, and dot-dash and pause codes.
Namespace CW1
Public Class TimingEntryDto
    Public Property SequenceNumber As Long
    Public Property TimingType As Integer
    Public Property TimingMicroSeconds As Long
    Public Property DotDash As Integer
    Public Property PauseType As Integer
End Class
End Namespace
