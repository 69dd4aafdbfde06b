Namespace CW1
''' <summary>
''' Decoded contents of an ANTENNA_BAND message (0x27, 17 bytes).
''' </summary>
Public NotInheritable Class AcomSAntennaBand
    ''' <summary>
    ''' Fields follow frame bytes 3-7, then four little-endian kHz pairs from bytes 8-15.
    ''' </summary>
    Public Property Antenna As Integer
    Public Property AntennaType As Integer
    Public Property Band As Integer
    Public Property SegmentCount As Integer
    Public Property Segment As Integer
    Public Property BandLowKhz As Integer
    Public Property BandHighKhz As Integer
    Public Property SegmentLowKhz As Integer
    Public Property SegmentHighKhz As Integer
End Class
End Namespace
