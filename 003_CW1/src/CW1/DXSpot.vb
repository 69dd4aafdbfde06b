Imports System.Globalization

Namespace CW1

''' <summary>One DX spot, from a cluster line, the spot feed or the host simulator.</summary>
Public Class DXSpot
    Private _band As String
    Private _mode As String

    Public Property Spotter As String = ""
    Public Property DXCall As String = ""
    Public Property FrequencyKHz As Double
    Public Property Comment As String = ""
    ''' <summary>The spot's time as the line gives it, "HHmm".</summary>
    Public Property TimeUtc As String = ""
    ''' <summary>The exact time where the source knows it; Date.MinValue where not.</summary>
    Public Property ExactTimeUtc As Date = Date.MinValue
    Public Property ReceivedAt As Date = Date.UtcNow
    ''' <summary>Where the spot came from: "CLUSTER", "FEED" or "HOST".</summary>
    Public Property Source As String = ""

    ''' <summary>The band, from the frequency unless the source set it.</summary>
    Public Property Band As String
        Get
            If _band Is Nothing Then Return ClassBandPlan.GetBand(FrequencyKHz)
            Return _band
        End Get
        Set(value As String)
            _band = value
        End Set
    End Property

    ''' <summary>The mode, from the band plan segment of the frequency unless the source set it.</summary>
    Public Property Mode As String
        Get
            If _mode IsNot Nothing Then Return _mode
            Dim entry = ClassBandPlan.GetNarrowestEntryForFreq(FrequencyKHz)
            Return If(entry Is Nothing, "", entry.Mode)
        End Get
        Set(value As String)
            _mode = value
        End Set
    End Property

    Public ReadOnly Property FrequencyHz As Long
        Get
            Return CLng(Math.Round(FrequencyKHz * 1000.0))
        End Get
    End Property

    Public ReadOnly Property FrequencyDisplay As String
        Get
            Return FrequencyKHz.ToString("0.0", CultureInfo.InvariantCulture)
        End Get
    End Property

    ''' <summary>When the spot was made: the exact time, else today's HHmm from the line (yesterday's if that
    ''' lies ahead of the receive time), else the receive time.</summary>
    Public ReadOnly Property SpotTimeUtc As Date
        Get
            If ExactTimeUtc <> Date.MinValue Then Return ExactTimeUtc
            Dim hhmm As Date
            If DateTime.TryParseExact(If(TimeUtc, "").TrimEnd("Z"c), "HHmm", CultureInfo.InvariantCulture,
                                      DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, hhmm) Then
                Dim t = ReceivedAt.Date.Add(hhmm.TimeOfDay)
                If t > ReceivedAt.AddMinutes(5) Then t = t.AddDays(-1)
                Return t
            End If
            Return ReceivedAt
        End Get
    End Property

    ''' <summary>The spotter's continent from cty.dat ("" when unknown); skimmer suffixes such as -# or -2 are dropped.</summary>
    Public ReadOnly Property SpotterContinent As String
        Get
            Dim body = If(Spotter, "").Trim()
            Dim dash = body.IndexOf("-"c)
            If dash > 0 Then body = body.Substring(0, dash)
            If body.Length = 0 Then Return ""
            Dim m = ClassCtyDat.Instance.Resolve(body)
            Return If(m IsNot Nothing AndAlso m.Resolved, m.Continent, "")
        End Get
    End Property
End Class

End Namespace
