Imports System.Globalization
Imports System.Text

Namespace CW1
''' <summary>
''' Keeps the Box's quick settings (sidetone pitch and gain, headphone and
''' speaker volume, keyer speed) current from the Box's own reply lines.
''' Every line of new text is searched for replies; recognized values are
''' remembered, and a readable list of the changes comes back for the log.
'''
''' Line forms understood:
'''   query replies -- &lt;BOARD id=.. tone=lo-hi&gt;, &lt;SIDETONE freq=.. gain=..&gt;,
'''                    &lt;AUDIO spk_vol=.. hp_vol=.. tone=.. sidetone_gain=..&gt;,
'''                    &lt;KEYER SPK= HP= WPM= TONE= ...&gt;
'''   confirms      -- &lt;KEYER wpm 20&gt;
'''   rejections    -- &lt;ERR KEYER:WPM ...&gt;, &lt;ERR SIDETONE:GAIN ...&gt;,
'''                    &lt;SIDETONE freq invalid ... range lo..hi&gt;, &lt;ERR AUDIO volume ...&gt;
''' </summary>
Public NotInheritable Class ClassBoxQuickSettings
    ''' <summary>
    ''' The order is the index into _items, so each member must sit at the same position as its Item
    ''' in the constructor.
    ''' </summary>
    Public Enum Setting
        SidetoneHz                  '  0 SIDETONE:FREQ   Hz   step 10
        SidetoneVolume              '  1 SIDETONE:GAIN   %    step 5  (5..200)
        Headphones                  '  2 AUDIO:HP volume %    step 5  (0..100)
        Speaker                     '  3 AUDIO:SPK volume %   step 5  (0..100)
        Wpm                         '  4 KEYER:WPM       WPM  step 1  (5..100)
    End Enum

    ''' <summary>
    ''' Reported is the last value the Box gave. Pending is a value sent by TryStep and not yet
    ''' echoed, stamped with PendingTicks.
    ''' </summary>
    Private NotInheritable Class Item
        Public Reported As Integer?
        Public Pending As Integer?
        Public PendingTicks As Long
        ''' <summary>
        ''' These are not ReadOnly because the sidetone range is replaced when the Box reports one.
        ''' </summary>
        Public Minimum, Maximum As Integer
        Public ReadOnly StepSize As Integer
        Public ReadOnly CommandPrefix As String
        Public ReadOnly Unit As String
        ' name used for this setting in the change log
        Public ReadOnly LogName As String
        Public Sub New(minimum As Integer, maximum As Integer, stepSize As Integer, commandPrefix As String, unit As String, logName As String)
            Me.Minimum = minimum
            Me.Maximum = maximum
            Me.StepSize = stepSize
            Me.CommandPrefix = commandPrefix
            Me.Unit = unit
            Me.LogName = logName
        End Sub
    End Class

    ''' <summary>
    ''' Guards every Item field; the methods ending in Locked expect the caller to hold it already.
    ''' </summary>
    Private ReadOnly _sync As New Object()
    Private ReadOnly _items As Item()

    Public Sub New()
        ' Sidetone starts on the legacy range until a BOARD line or a range rejection replaces it.
        _items = New Item() {
            New Item(LegacyBoxToneMinHz, LegacyBoxToneMaxHz, 10, "SIDETONE:FREQ:", " Hz", "sidetone"),
            New Item(5, 200, 5, "SIDETONE:GAIN:", " %", "sidetone volume"),
            New Item(0, 100, 5, "AUDIO:HP:", " %", "headphones"),
            New Item(0, 100, 5, "AUDIO:SPK:", " %", "speaker"),
            New Item(5, 100, 1, "KEYER:WPM:", " WPM", "speed")}
    End Sub

    ''' <summary>
    ''' The queries that make the Box report the current settings; none of
    ''' them changes anything on the Box.
    ''' </summary>
    Public Shared ReadOnly QueryCommands As String() =
        {"BOARD:SHOW", "SIDETONE:SHOW", "KEYER:SHOW"}

    ''' <summary>How long a written value counts as on its way before an echo overrules it, in milliseconds.</summary>
    Public Const PendingTimeoutMs As Integer = 2000

    ''' <summary>The SidetoneHz range presumed until the Box reports one.</summary>
    Public Const LegacyBoxToneMinHz As Integer = 550

    ''' <summary>As LegacyBoxToneMinHz.</summary>
    Public Const LegacyBoxToneMaxHz As Integer = 750

    ''' <summary>The SidetoneHz range of a Box whose board id is not one of the legacy boards.</summary>
    Public Const PortToneMinHz As Integer = 300

    ''' <summary>As PortToneMinHz.</summary>
    Public Const PortToneMaxHz As Integer = 1500

    Public Sub Reset()
        SyncLock _sync
            For Each item In _items
                item.Reported = Nothing
                item.Pending = Nothing
            Next
            ' Index 0 is SidetoneHz; a reset also forgets any range the Box reported.
            _items(0).Minimum = LegacyBoxToneMinHz
            _items(0).Maximum = LegacyBoxToneMaxHz
        End SyncLock
    End Sub

    Public Function GetReported(which As Setting) As Integer?
        SyncLock _sync
            Return _items(CInt(which)).Reported
        End SyncLock
    End Function

    Public Function GetRange(which As Setting) As (Minimum As Integer, Maximum As Integer)
        SyncLock _sync
            Return (_items(CInt(which)).Minimum, _items(CInt(which)).Maximum)
        End SyncLock
    End Function

    ''' <summary>The widget text: the reported value with its unit; "—" until the Box gives an answer.</summary>
    Public Function FormatValue(which As Setting) As String
        SyncLock _sync
            Dim item = _items(CInt(which))
            If Not item.Reported.HasValue Then Return "—"
            Return item.Reported.Value.ToString(CultureInfo.InvariantCulture) & item.Unit
        End SyncLock
    End Function

    ''' <summary>
    ''' Whether one stepper press in direction (+1 up, -1 down) still moves
    ''' the setting from the shown value inside the live range.
    ''' </summary>
    Public Function CanStep(which As Setting, direction As Integer) As Boolean
        SyncLock _sync
            Dim item = _items(CInt(which))
            If Not item.Reported.HasValue OrElse direction = 0 Then Return False
            Dim current = item.Reported.Value
            ' A reported value outside the live range, for example after the range narrowed,
            ' disables both directions. Only Reported is used here, while TryStep may start from
            ' Pending.
            If current < item.Minimum OrElse current > item.Maximum Then Return False
            Return If(direction > 0, current < item.Maximum, current > item.Minimum)
        End SyncLock
    End Function

    ''' <summary>
    ''' One stepper press: when it still moves the setting, the new value is
    ''' marked pending and the Box command that sets it comes back through
    ''' <paramref name="command"/>. False means the step does nothing.
    ''' </summary>
    Public Function TryStep(which As Setting, direction As Integer, nowTicks As Long, ByRef command As String) As Boolean
        ' command stays Nothing whenever False is returned.
        command = Nothing
        SyncLock _sync
            Dim item = _items(CInt(which))
            If Not item.Reported.HasValue OrElse direction = 0 Then Return False
            Dim current = item.Reported.Value
            ' Presses within the timeout build on the unconfirmed value, so they add up. With
            ' reported 600 and pending 610 at tick 1000, a press at tick 2500 asks for 620; at
            ' tick 3001 it starts from 600 again. nowTicks must count milliseconds.
            If item.Pending.HasValue AndAlso nowTicks - item.PendingTicks <= PendingTimeoutMs Then current = item.Pending.Value
            If current < item.Minimum OrElse current > item.Maximum Then Return False
            ' Clamped to the range: sidetone 745 stepped up in 550..750 gives 750, not 755. At the
            ' edge the clamp equals current and the press is refused.
            Dim target = Math.Max(item.Minimum, Math.Min(item.Maximum, current + Math.Sign(direction) * item.StepSize))
            If target = current Then Return False
            item.Pending = target
            item.PendingTicks = nowTicks
            ' For example "SIDETONE:FREQ:620"; invariant formatting keeps the digits plain
            ' regardless of the user's culture.
            command = item.CommandPrefix & target.ToString(CultureInfo.InvariantCulture)
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Applies a raw text fragment; every reply line recognized in it
    ''' updates the matching setting, and the comma separated list of actual
    ''' changes comes back for the log window ("" when nothing changed).
    ''' </summary>
    Public Function ApplyText(text As String) As String
        ' No reply line can exist in text without a "<".
        If String.IsNullOrEmpty(text) OrElse text.IndexOf("<"c) < 0 Then Return ""
        Dim changes As New StringBuilder()
        ' Splits on LF only; a trailing CR is removed by the Trim in ApplyLine. Each line takes
        ' the lock on its own.
        For Each line As String In text.Split({ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
            Dim part = ApplyLine(line)
            If part.Length = 0 Then Continue For
            If changes.Length > 0 Then changes.Append(", ")
            changes.Append(part)
        Next
        Return changes.ToString()
    End Function

    ''' <summary>
    ''' Applies one whole reply line -- query, confirm, or rejection -- to the
    ''' matching settings, and returns the comma separated list of actual
    ''' changes ("" when nothing changed).
    ''' </summary>
    Public Function ApplyLine(line As String) As String
        If line Is Nothing Then Return ""
        Dim body = line.Trim()
        ' Needs at least one character between the angle brackets; anything not wrapped in them is
        ' ignored.
        If body.Length < 3 OrElse body(0) <> "<"c OrElse body(body.Length - 1) <> ">"c Then Return ""
        body = body.Substring(1, body.Length - 2).Trim()
        Dim changes As New List(Of String)()
        SyncLock _sync
            If body.StartsWith("BOARD ", StringComparison.Ordinal) Then
                ApplyBoardLocked(body, changes)
            ElseIf body.StartsWith("SIDETONE ", StringComparison.Ordinal) Then
                ' Must be tested before the freq=/gain= reply, since both start with "SIDETONE ".
                If body.StartsWith("SIDETONE freq invalid", StringComparison.Ordinal) Then
                    ' the rejection carries the valid range; adopt it
                    RefuseLocked(Setting.SidetoneHz, changes)
                    ' Takes everything after "range " and expects "lo..hi"; "range 300..1500"
                    ' gives 300 and 1500.
                    Dim rangeText = body.Substring(body.IndexOf("range ", StringComparison.Ordinal) + 6).Split({".."}, StringSplitOptions.None)
                    Dim rangeLo As Integer
                    Dim rangeHi As Integer
                    ' Both ends must parse. TryParseInt ignores text after the digits, so a
                    ' trailing word does not matter.
                    If rangeText.Length = 2 AndAlso TryParseInt(rangeText(0), rangeLo) AndAlso TryParseInt(rangeText(1), rangeHi) Then
                        SetToneRangeLocked(rangeLo, rangeHi, changes)
                    End If
                Else
                    ReportLocked(Setting.SidetoneHz, TokenValue(body, "freq="), changes)
                    ReportLocked(Setting.SidetoneVolume, TokenValue(body, "gain="), changes)
                End If
            ElseIf body.StartsWith("AUDIO ", StringComparison.Ordinal) Then
                ReportLocked(Setting.Speaker, TokenValue(body, "spk_vol="), changes)
                ReportLocked(Setting.Headphones, TokenValue(body, "hp_vol="), changes)
                ' Here tone= is a single pitch, unlike the lo-hi range in the BOARD line.
                ReportLocked(Setting.SidetoneHz, TokenValue(body, "tone="), changes)
                ReportLocked(Setting.SidetoneVolume, TokenValue(body, "sidetone_gain="), changes)
            ElseIf body.StartsWith("KEYER ", StringComparison.Ordinal) Then
                ' The lowercase confirm form is tested first; the status form uses uppercase keys.
                If body.StartsWith("KEYER wpm ", StringComparison.Ordinal) Then
                    ' 10 is the length of "KEYER wpm ", so "KEYER wpm 20" yields "20".
                    ReportLocked(Setting.Wpm, body.Substring(10), changes)
                Else
                    ReportLocked(Setting.Speaker, TokenValue(body, "SPK="), changes)
                    ReportLocked(Setting.Headphones, TokenValue(body, "HP="), changes)
                    ReportLocked(Setting.Wpm, TokenValue(body, "WPM="), changes)
                    ReportLocked(Setting.SidetoneHz, TokenValue(body, "TONE="), changes)
                End If
            ElseIf body.StartsWith("ERR KEYER:WPM", StringComparison.Ordinal) Then
                RefuseLocked(Setting.Wpm, changes)
            ElseIf body.StartsWith("ERR SIDETONE:GAIN", StringComparison.Ordinal) Then
                RefuseLocked(Setting.SidetoneVolume, changes)
            ElseIf body.StartsWith("ERR AUDIO volume", StringComparison.Ordinal) Then
                ' one combined volume failure answers both devices
                RefuseLocked(Setting.Headphones, changes)
                RefuseLocked(Setting.Speaker, changes)
            End If
        End SyncLock
        Return String.Join(", ", changes)
    End Function

    ''' <summary>Whether a line is the keyer status line ("&lt;KEYER SPK=...").</summary>
    Public Shared Function AnswersLastQuery(line As String) As Boolean
        ' Ordinal, case-sensitive match on the raw line; leading blanks are allowed and the
        ' closing ">" is not checked.
        Return line IsNot Nothing AndAlso line.TrimStart().StartsWith("<KEYER SPK=", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Board identity: the sidetone pitch range comes from the "tone=lo-hi"
    ''' field when present, else from the board id (the legacy 550 - 750 Hz
    ''' for A1S and S3, 300 - 1500 Hz for any other board).
    ''' </summary>
    Private Sub ApplyBoardLocked(body As String, changes As List(Of String))
        Dim tone = TokenValue(body, "tone=")
        Dim separator = (If(tone, "")).IndexOf("-"c)
        Dim rangeLow As Integer
        Dim rangeHigh As Integer
        ' separator > 0 rejects a value that starts with "-"; "tone=300-1500" gives 300 and 1500.
        If separator > 0 AndAlso TryParseInt(tone.Substring(0, separator), rangeLow) AndAlso TryParseInt(tone.Substring(separator + 1), rangeHigh) Then
            SetToneRangeLocked(rangeLow, rangeHigh, changes)
            Return
        End If
        Select Case (If(TokenValue(body, "id="), "")).ToUpperInvariant()
            ' With no id, the current range is kept.
            Case ""
            Case "A1S", "S3" : SetToneRangeLocked(LegacyBoxToneMinHz, LegacyBoxToneMaxHz, changes)
            Case Else : SetToneRangeLocked(PortToneMinHz, PortToneMaxHz, changes)
        End Select
    End Sub

    ''' <summary>Adopts a new sidetone range; a changed range is added to the change list.</summary>
    Private Sub SetToneRangeLocked(lo As Integer, hi As Integer, changes As List(Of String))
        ' Ranges below 100 Hz, above 4000 Hz, or with hi not above lo are ignored without a log
        ' entry.
        If lo < 100 OrElse hi <= lo OrElse hi > 4000 Then Return
        Dim item = _items(0)
        ' An unchanged range is not logged again.
        If item.Minimum = lo AndAlso item.Maximum = hi Then Return
        item.Minimum = lo
        item.Maximum = hi
        changes.Add(String.Format("sidetone range {0}-{1} Hz", lo, hi))
    End Sub

    ''' <summary>Adopts a value the Box reported; a changed value is added to the change list.</summary>
    Private Sub ReportLocked(which As Setting, text As String, changes As List(Of String))
        Dim value As Integer
        ' Only the 0..4000 sanity bound applies, not the item's range, so a reported value can lie
        ' outside it. CanStep and TryStep then refuse.
        If Not TryParseInt(text, value) OrElse value < 0 OrElse value > 4000 Then Return
        Dim item = _items(CInt(which))
        ' An echo equal to the pending value confirms it even when Reported was already equal. A
        ' different echo leaves Pending to expire by timeout.
        If item.Pending.HasValue AndAlso item.Pending.Value = value Then item.Pending = Nothing
        If item.Reported.HasValue AndAlso item.Reported.Value = value Then Return
        item.Reported = value
        changes.Add(item.LogName & " " & value.ToString(CultureInfo.InvariantCulture) & item.Unit)
    End Sub

    ''' <summary>The Box refused a step; a pending value is dropped and logged as refused.</summary>
    Private Sub RefuseLocked(which As Setting, changes As List(Of String))
        Dim item = _items(CInt(which))
        ' A rejection with nothing pending changes nothing and is not logged.
        If Not item.Pending.HasValue Then Return
        changes.Add(String.Format("{0} {1}{2} refused by the Box", item.LogName, item.Pending.Value, item.Unit))
        item.Pending = Nothing
    End Sub

    ''' <summary>The word-bounded "key=value" token's raw value; "" when the key is not present.</summary>
    Private Shared Function TokenValue(body As String, key As String) As String
        Dim search = 0
        Do
            Dim hit = body.IndexOf(key, search, StringComparison.Ordinal)
            If hit < 0 Then Return ""
            ' The key must start the body or follow a space, so "gain=" does not match inside
            ' "sidetone_gain=".
            If hit = 0 OrElse body(hit - 1) = " "c Then
                Dim start = hit + key.Length
                ' The value runs to the next space or to the end of the body.
                Dim [end] = body.IndexOf(" "c, start)
                Return If([end] < 0, body.Substring(start), body.Substring(start, [end] - start))
            End If
            search = hit + 1
        Loop
    End Function

    ''' <summary>Reads up to six digits at the start of the trimmed text, or fails when there are none.</summary>
    Private Shared Function TryParseInt(text As String, ByRef value As Integer) As Boolean
        value = 0
        If String.IsNullOrEmpty(text) Then Return False
        Dim numberText = text.Trim()
        Dim digits = 0
        ' At most six digits, so the parse cannot overflow: "1234567" reads as 123456. A sign
        ' stops the scan, so negative numbers fail.
        While digits < numberText.Length AndAlso digits < 6 AndAlso Char.IsDigit(numberText(digits))
            digits += 1
        End While
        If digits = 0 Then Return False
        ' Char.IsDigit also accepts non-ASCII digits, which NumberStyles.None parsing rejects, so
        ' such text returns False.
        Return Integer.TryParse(numberText.Substring(0, digits), NumberStyles.None, CultureInfo.InvariantCulture, value)
    End Function

End Class
End Namespace
