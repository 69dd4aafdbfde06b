Namespace CW1
''' <summary>
''' Immutable once built. A null comment is stored as empty, while Callsign is kept exactly as
''' passed.
''' </summary>
Public Class ArenaDxSpot
    ''' <summary>
    ''' Holds one spot as a callsign, frequency in hertz, UTC time, comment, band, signal report and
    ''' own-spot flag, all set only by the constructor.
    ''' </summary>
    Public ReadOnly Property Callsign As String
    Public ReadOnly Property Hz As Long
    Public ReadOnly Property SpottedUtc As DateTime
    Public ReadOnly Property Comment As String
    ''' <summary>
    ''' Defaults to 0 and is not worked out from Hz, so a 14025000 Hz spot built without it still
    ''' reads 0.
    ''' </summary>
    Public ReadOnly Property BandMeters As Integer
    ''' <summary>
    ''' Both reports default to 0, so an omitted report cannot be told apart from a real zero.
    ''' </summary>
    Public ReadOnly Property ReportSnrDb As Integer
    Public ReadOnly Property ReportWpm As Integer
    Public ReadOnly Property IsOwn As Boolean
    Sub New(callsign As String, hz As Long, spottedUtc As DateTime, Optional comment As String = "", Optional bandMeters As Integer = 0, Optional reportSnrDb As Integer = 0, Optional reportWpm As Integer = 0, Optional isOwn As Boolean = False)
        Me.Callsign = callsign
        Me.Hz = hz
        Me.SpottedUtc = spottedUtc
        Me.Comment = If(comment, "")
        Me.BandMeters = bandMeters
        Me.ReportSnrDb = reportSnrDb
        Me.ReportWpm = reportWpm
        Me.IsOwn = isOwn
    End Sub
End Class
End Namespace
