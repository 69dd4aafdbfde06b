Namespace CW1
''' <summary>Simple data store for the QSO Trainer user settings.</summary>
Public Class QsoTrainerSettings
    ''' <summary>
    ''' Json.NET sets only properties present in the file, so these initializers remain for anything
    ''' an older file lacks.
    ''' </summary>
    Public Property MyCall As String = ""
    Public Property MyName As String = ""
    Public Property MyQth As String = ""
    Public Property Wpm As Integer = 20
    Public Property ToneHz As Double = 600.0
    Public Property PcDeviceNumber As Integer = -1
    Public Property PcVolume As Single = 0.8F
    Public Property SidetoneVolume As Single = 0.8F
    Public Property IdleGapMs As Integer = 2000
    Public Property StraightKeyEnabled As Boolean = False
    Public Property EyeModeEnabled As Boolean = False
    Public Property TxTextEnabled As Boolean = True
    Public Property MonEnabled As Boolean = False
    Public Property LogPanelHeight As Integer = 0
    Public Property ImmediateSendEnabled As Boolean = False
    ''' <summary>Active macro style id (qsoMacroStyles key).</summary>
    Public Property StyleId As String = "standard"
    ''' <summary>Active exchange-level id (qsoLevels key).</summary>
    Public Property LevelId As String = "beginner"
    ''' <summary>QSO mode: auto, cq, single, pileup.</summary>
    Public Property Mode As String = "auto"
    ''' <summary>Enunciate Serial Numbers (ESM): force caller serials phonetic.</summary>
    Public Property EsmEnabled As Boolean = False
    ''' <summary>QRN - random past-station noises when idle.</summary>
    Public Property QrnEnabled As Boolean = False
    ''' <summary>QRM - off-frequency QRM transmissions.</summary>
    Public Property QrmEnabled As Boolean = False
    ''' <summary>QSB - slow in/out sidetone fading.</summary>
    Public Property QsbEnabled As Boolean = False
    ''' <summary>Flutter (orbital motion) after a distant station's exchange.</summary>
    Public Property FlutterEnabled As Boolean = False
    ''' <summary>Our CQ-zone number ("14"), sent by the {MYZONE} macro token and
    '''  used by zone-exchange contests (CQ WPX etc).</summary>
    Public Property MyZone As String = "14"
    ''' <summary>Our ITU-zone number ("28") for {MYITUZONE} on CW/Phone/Digital contests.</summary>
    Public Property MyItuZone As String = "28"
    ''' <summary>Our own contest serial number, emitted by the {MYNR} /
    ''' `{MYNR:N}` macro tokens (see Qso.SubstituteTokens). Stored as a
    ''' String to preserve the raw digits (leading zeros / custom prefix
    ''' padding where the user cares). Defaults to "1" - the first QSO.</summary>
    Public Property MyContestNumber As String = "1"
    ''' <summary>Custom macro overrides: key = "styleId|run-or-sp", value = slot strings.</summary>
    Public Property CustomMacros As New Dictionary(Of String, List(Of String))
    ''' <summary>Tracks which built-in default batches have already been applied to CustomMacros.
    ''' Version 1 = fill an empty slot 11 with "{WIPE}".
    ''' Version 2 = contest run-mode F3 "TU" becomes "TU {MYCALL}".
    ''' Version 3 = contest S&amp;P-mode F3 "TU {MYCALL}" becomes "TU".</summary>
    Public Property MacroDefaultsVersion As Integer = 0
    ''' <summary>Gap between macro slots while transmitting: "quarter", "half", or "full" (default - one full word-space, ~7 dit).</summary>
    Public Property MacroSpacing As String = "full"
    ''' <summary>Cut-number substitutions applied to numeric content sent
    ''' by the macros. These are uniform across every style.</summary>
    Public Property CutLeadingZeros As Boolean = True
    Public Property CutZeroAsT As Boolean = True
    Public Property CutNineAsN As Boolean = True
    Public Property CutOneAsA As Boolean = False
    ''' <summary>Snapshot current cut-number flags into a QsoCutNumberStyle
    ''' record; ready to pass into Qso.SubstituteWithStyle.</summary>
    Public Function CutStyle() As QsoCutNumberStyle
        Return New QsoCutNumberStyle With {
            .LeadingZeros = CutLeadingZeros,
            .ZeroAsT = CutZeroAsT,
            .NineAsN = CutNineAsN,
            .OneAsA = CutOneAsA}
    End Function
    ''' <summary>Maps a MacroSpacing setting to a gap length in dit units
    ''' (full = the standard 7-unit word space; quarter and half are shorter).</summary>
    Public Shared Function SpacingUnits(ByVal value As String) As Double
        ' Null, blank or unknown values fall back to the full 7-unit gap; case and surrounding
        ' spaces are ignored, so " Half " gives 5.
        Select Case (If(value, "")).Trim.ToLowerInvariant
            Case "quarter" : Return 4
            Case "half" : Return 5
            Case Else : Return 7
        End Select
    End Function
    ''' <summary>If the saved file is older than this build, re-apply any built-in
    ''' defaults added since then to the loaded CustomMacros. Returns True when
    ''' something was upgraded so the caller can re-save.</summary>
    Friend Function NormalizeMacroDefaults() As Boolean
        ' Each batch below is gated by its own version, so a file at 3 or later is left untouched
        ' and no re-save is requested.
        If MacroDefaultsVersion >= 3 Then Return False
        ' With no macro dictionary there is nothing to upgrade, but the version is still stamped
        ' and True returned.
        If CustomMacros IsNot Nothing Then
            ' Only built-in arena contest ids qualify, matched ignoring case; other style ids keep
            ' their F3 text.
            Dim contestPrefixes As HashSet(Of String) _
                = New HashSet(Of String)(ClassContestDefinition.ArenaBuiltIns().Select(Function(c) c.Id), StringComparer.OrdinalIgnoreCase)
            For Each kvp In CustomMacros
                Dim slots = kvp.Value
                If slots Is Nothing Then Continue For

                ' Version 1: fill an empty remove slot with "{WIPE}".
                If MacroDefaultsVersion < 1 AndAlso slots.Count >= 11 AndAlso String.IsNullOrEmpty(slots(10)) Then slots(10) = "{WIPE}"

                ' A null key splits to one part and so skips batches 2 and 3; keys must be exactly
                ' "style|mode", as MacroKey builds them, e.g. "standard|run".
                Dim parts() As String = (If(kvp.Key, "")).Split("|"c)

                ' Version 2: contest run-mode F3 still holding "TU".
                If MacroDefaultsVersion < 2 AndAlso parts.Length = 2 AndAlso parts(1) = "run" AndAlso
                   contestPrefixes.Contains(parts(0)) AndAlso
                   slots.Count >= 3 AndAlso slots(2) = "TU" Then
                    ' Only the exact untouched default is rewritten; user-edited F3 text is kept.
                    slots(2) = "TU {MYCALL}"
                End If

                ' Version 3: contest S&P-mode F3 still holding "TU {MYCALL}".
                If MacroDefaultsVersion < 3 AndAlso parts.Length = 2 AndAlso parts(1) = "sp" AndAlso
                   contestPrefixes.Contains(parts(0)) AndAlso
                   slots.Count >= 3 AndAlso slots(2) = "TU {MYCALL}" Then
                    ' This undoes batch 2 for S&P banks only; the mode part is compared
                    ' case-sensitively, matching the lower case MacroKey writes.
                    slots(2) = "TU"
                End If
            Next
        End If
        ' Stamped even when no slot changed, so a file below version 3 is re-saved once and
        ' skipped on later loads.
        MacroDefaultsVersion = 3
        Return True
    End Function
    ''' <summary>Composite CustomMacros key for one style + run/S&amp;P slot bank.</summary>
    Friend Shared Function MacroKey(ByVal styleId As String, ByVal runMode As Boolean) As String
        ' A style id containing "|" would split into more than two parts and miss the upgrade
        ' batches.
        Return String.Format("{0}|{1}", styleId, If(runMode, "run", "sp"))
    End Function
End Class
End Namespace
