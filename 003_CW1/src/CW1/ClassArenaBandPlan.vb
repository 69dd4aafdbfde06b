' Holds a fixed table of nine amateur bands, ordered from low to high frequency. For each band it
' keeps the segment edges, run start, split transmit frequency and offsets, WARC flag and
' everyday-use fraction, plus a separate table of each band's allocation top. The lookups walk
' that table in order, so its order decides which entry matches first and how StepBand climbs.
' ForFrequency matches only the narrow segment, while DialBand accepts anything up to the
' allocation top.
Namespace CW1
Public NotInheritable Class ClassArenaBandPlan
    Public Sub New()

    End Sub

    Public NotInheritable Class BandEntry

        Public ReadOnly Property Meters As Integer
        Public ReadOnly Property StartHz As Long
        Public ReadOnly Property EndHz As Long
        Public ReadOnly Property RunStartHz As Long
        Public ReadOnly Property SplitTxHz As Long
        Public ReadOnly Property SplitMinOffsetHz As Integer
        Public ReadOnly Property SplitMaxOffsetHz As Integer
        Public ReadOnly Property SplitStartOffsetHz As Integer
        Public ReadOnly Property IsWarc As Boolean
        Public ReadOnly Property EverydayUse As Double
        Public ReadOnly Property CenterMHz As Double

        ''' <summary>
        ''' Split offsets arrive in kHz and are stored in Hz; for 20 M, 3, 18 and 5 become 3000,
        ''' 18000 and 5000. CenterMHz is the segment midpoint, so for 20 M it is (14000000 +
        ''' 14060000) / 2 / 1e6 = 14.03.
        ''' </summary>
        Friend Sub New(meters As Integer, startHz As Long, endHz As Long, runStartHz As Long, splitTxHz As Long, splitMinKhz As Integer, splitMaxKhz As Integer, splitStartKhz As Integer, isWarc As Boolean, everydayUse As Double)
            Me.Meters = meters
            Me.StartHz = startHz
            Me.EndHz = endHz
            Me.RunStartHz = runStartHz
            Me.SplitTxHz = splitTxHz
            SplitMinOffsetHz = splitMinKhz * 1000
            SplitMaxOffsetHz = splitMaxKhz * 1000
            SplitStartOffsetHz = splitStartKhz * 1000
            Me.IsWarc = isWarc
            Me.EverydayUse = everydayUse
            CenterMHz = (startHz + endHz) / 2.0 / 1000000.0
        End Sub

        ''' <summary>The run part of the segment: from the run start up to the top edge.</summary>
        Public ReadOnly Property RunSpanHz As Long
            Get
                ' For 20 M this is 14060000 - 14025000 = 35000 Hz.
                Return EndHz - RunStartHz
            End Get
        End Property

        Public ReadOnly Property WidthHz As Long
            Get
                ' The 20 M segment is 60000 Hz wide, which is the reference width StationCountFor
                ' divides by.
                Return EndHz - StartHz
            End Get
        End Property

        Public ReadOnly Property Label As String
            Get
                Return $"{Meters} M"
            End Get
        End Property

        Public Function Contains(hz As Long) As Boolean
            ' Both edges are inclusive.
            Return hz >= StartHz AndAlso hz <= EndHz
        End Function

        Public Function StationCountFor(crowd As Integer, contest As Boolean) As Integer
            Dim frac As Double = If(contest, 1.0, EverydayUse)
            ' Scales the crowd's station count by the segment width per 60 kHz, and by EverydayUse
            ' outside contests. For 12 M outside a contest with a base count of 30: 30 * 25000 /
            ' 60000 * 0.4 = 5. CInt rounds to nearest, and Max keeps at least one station.
            Return Math.Max(1, CInt(ClassArenaBand.StationCountFor(crowd) * WidthHz / 60000.0 * frac))
        End Function

        Public Overrides Function ToString() As String
            Return Label
        End Function

    End Class

    ' All nine bands, low band to high
    Public Shared ReadOnly Bands As IReadOnlyList(Of BandEntry) = New BandEntry() {
        New BandEntry(160, 1810000, 1838000, 1825000, 1824500, 1, 6, 2, False, 0.5),
        New BandEntry(80, 3500000, 3570000, 3525000, 3505000, 2, 12, 5, False, 0.9),
        New BandEntry(40, 7000000, 7040000, 7025000, 7005000, 2, 10, 5, False, 1.0),
        New BandEntry(30, 10100000, 10130000, 10115000, 10105000, 2, 10, 5, True, 0.5),
        New BandEntry(20, 14000000, 14060000, 14025000, 14030000, 3, 18, 5, False, 1.0),
        New BandEntry(17, 18068000, 18095000, 18080000, 18070000, 2, 10, 5, True, 0.5),
        New BandEntry(15, 21000000, 21070000, 21025000, 21025000, 3, 18, 5, False, 0.8),
        New BandEntry(12, 24890000, 24915000, 24900000, 24893000, 2, 8, 3, True, 0.4),
        New BandEntry(10, 28000000, 28070000, 28025000, 28025000, 3, 18, 5, False, 0.7)
    }

    ''' <summary>How far either side of the run start the band keeps clear of stations.</summary>
    Public Const RunKeepClearHz As Integer = ClassArenaBand.KeepClearDistanceHz

    ' The 20 M band.
    Public Shared ReadOnly Band20 As BandEntry = Bands(4)

    ''' <summary>
    ''' AllMeters follows the Bands order; ContestMeters leaves out the three bands flagged IsWarc
    ''' (30, 17 and 12).
    ''' </summary>
    Public Shared ReadOnly AllMeters As Integer() = {160, 80, 40, 30, 20, 17, 15, 12, 10}
    Public Shared ReadOnly ContestMeters As Integer() = {160, 80, 40, 20, 15, 10}

    ' The top of each band's allocation (Hz)
    Private Shared ReadOnly AllocationTop As New Dictionary(Of Integer, Long) From {
        {160, 2000000},
        {80, 3800000},
        {40, 7200000},
        {30, 10150000},
        {20, 14350000},
        {17, 18168000},
        {15, 21450000},
        {12, 24990000},
        {10, 29700000}
    }

    Public Shared Function ByMeters(meters As Integer) As BandEntry
        For Each b In Bands
            ' Meters not in the table give Nothing.
            If b.Meters = meters Then Return b
        Next
        Return Nothing
    End Function

    Public Shared Function ForFrequency(hz As Long) As BandEntry
        For Each b In Bands
            ' The segments do not overlap, so at most one band matches. A frequency between
            ' segments, such as 14100000, gives Nothing.
            If b.Contains(hz) Then Return b
        Next
        Return Nothing
    End Function

    Public Shared Function AllocationTopHz(meters As Integer) As Long
        Dim top As Long
        ' Unknown meters give 0.
        If AllocationTop.TryGetValue(meters, top) Then Return top
        Return 0
    End Function

    ' The band whose section, up to the allocation top, holds a tuned rig frequency
    Public Shared Function DialBand(hz As Long) As BandEntry
        For Each b In Bands
            ' Widens each band up to its allocation top, so 14100000 resolves to 20 M here even
            ' though ForFrequency rejects it.
            If hz >= b.StartHz AndAlso hz <= AllocationTopHz(b.Meters) Then Return b
        Next
        Return Nothing
    End Function

    ' The band to move to when stepping up or down among the allowed bands.
    ' An empty or null set leaves the band unchanged.
    Public Shared Function StepBand(meters As Integer, direction As Integer, allowed As IReadOnlyCollection(Of Integer)) As Integer
        ' Returns meters unchanged when no bands are allowed.
        If allowed Is Nothing OrElse allowed.Count = 0 Then Return meters
        ' The ladder keeps the Bands order, so a positive direction moves toward higher frequency
        ' and shorter wavelengths.
        Dim ladder As List(Of Integer) = (From b In Bands Where allowed.Contains(b.Meters) Select m = b.Meters).ToList()
        ' An allowed set that names no known band, such as {6}, leaves the band unchanged.
        If ladder.Count = 0 Then Return meters
        Dim i As Integer = ladder.IndexOf(meters)
        ' A current band outside the allowed set jumps to the lowest-frequency allowed band.
        If i < 0 Then Return ladder(0)
        ' Only the sign of direction counts, and the index is clamped at both ends. With {80, 40,
        ' 20} allowed, 40 stepped by +5 gives 20, and 20 stepped by +1 stays at 20.
        Return ladder(Math.Max(0, Math.Min(ladder.Count - 1, i + Math.Sign(direction))))
    End Function

End Class
End Namespace
