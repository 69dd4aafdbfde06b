Namespace CW1
''' <summary>
''' Minimal structure-style record describing the selected segment, antenna and band.
''' </summary>
Public NotInheritable Class Acom2000ASegmentInfo
    ' Segment index
    Public Property Segment As Integer

    ' Antenna
    Public Property Antenna As Integer

    ' Indicates whether the segment was changed by the user.
    Public Property IsUserTuned As Boolean

    ' Band
    Public Property Band As Integer

End Class
End Namespace
