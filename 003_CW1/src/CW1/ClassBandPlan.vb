Namespace CW1

''' <summary>The amateur band plan (IARU Region 1 segments): which band and which mode segment a frequency lies in.</summary>
Public Module ClassBandPlan

    Private _entries As List(Of BandPlanEntry)

    ''' <summary>Band edges and the CW / DIGI / SSB segments, kHz.</summary>
    Private ReadOnly Defaults As (Band As String, StartKHz As Double, EndKHz As Double, Mode As String)() = {
        ("160m", 1810, 2000, ""), ("160m", 1810, 1838, "CW"), ("160m", 1838, 1843, "DIGI"), ("160m", 1843, 2000, "SSB"),
        ("80m", 3500, 3800, ""), ("80m", 3500, 3570, "CW"), ("80m", 3570, 3600, "DIGI"), ("80m", 3600, 3800, "SSB"),
        ("60m", 5351.5, 5366.5, ""), ("60m", 5351.5, 5354, "CW"),
        ("40m", 7000, 7200, ""), ("40m", 7000, 7040, "CW"), ("40m", 7040, 7060, "DIGI"), ("40m", 7060, 7200, "SSB"),
        ("30m", 10100, 10150, ""), ("30m", 10100, 10130, "CW"), ("30m", 10130, 10150, "DIGI"),
        ("20m", 14000, 14350, ""), ("20m", 14000, 14070, "CW"), ("20m", 14070, 14099, "DIGI"), ("20m", 14101, 14350, "SSB"),
        ("17m", 18068, 18168, ""), ("17m", 18068, 18095, "CW"), ("17m", 18095, 18109, "DIGI"), ("17m", 18111, 18168, "SSB"),
        ("15m", 21000, 21450, ""), ("15m", 21000, 21070, "CW"), ("15m", 21070, 21149, "DIGI"), ("15m", 21151, 21450, "SSB"),
        ("12m", 24890, 24990, ""), ("12m", 24890, 24915, "CW"), ("12m", 24915, 24929, "DIGI"), ("12m", 24931, 24990, "SSB"),
        ("10m", 28000, 29700, ""), ("10m", 28000, 28070, "CW"), ("10m", 28070, 28190, "DIGI"), ("10m", 28300, 29700, "SSB"),
        ("6m", 50000, 54000, ""), ("6m", 50000, 50100, "CW"), ("6m", 50100, 50500, "SSB"),
        ("2m", 144000, 146000, ""), ("2m", 144000, 144150, "CW"), ("2m", 144150, 144400, "SSB")}

    ''' <summary>Sets the plan back to its built-in segments.</summary>
    Public Sub LoadOrReset()
        _entries = Defaults.Select(Function(d) New BandPlanEntry With {
            .Band = d.Band, .StartKHz = d.StartKHz, .EndKHz = d.EndKHz, .Mode = d.Mode}).ToList()
    End Sub

    Private ReadOnly Property Entries As List(Of BandPlanEntry)
        Get
            If _entries Is Nothing Then LoadOrReset()
            Return _entries
        End Get
    End Property

    ''' <summary>The band of a frequency in kHz, e.g. "20m"; "" outside the bands.</summary>
    Public Function GetBand(kHz As Double) As String
        Dim entry = Entries.FirstOrDefault(Function(e) e.Mode.Length = 0 AndAlso e.ContainsFreq(kHz))
        Return If(entry Is Nothing, "", entry.Band)
    End Function

    ''' <summary>The narrowest segment that holds the frequency (a mode segment before the whole band); Nothing outside the bands.</summary>
    Public Function GetNarrowestEntryForFreq(kHz As Double) As BandPlanEntry
        Return Entries.Where(Function(e) e.ContainsFreq(kHz)).OrderBy(Function(e) e.EndKHz - e.StartKHz).FirstOrDefault()
    End Function

End Module

End Namespace
