' Emulates the command side of a radio's serial control protocol. Incoming text is buffered and
' split on semicolons, and each command is matched against a fixed series of two-letter codes; the
' first match wins, and unknown codes are ignored. Queries answer through the caller's response
' callback. Set commands either change the backend rig (frequency, mode, VFOs, split, RIT/XIT,
' PTT) or update levels held only in this class. Apart from DC, set commands send no reply. Feed
' takes commands out of the shared buffer under a lock and runs them after releasing it, so
' replies are never sent while the lock is held.
Option Strict On
Option Explicit On
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Text

Namespace CW1
''' <summary>
''' Plain record pairing an expected character and its expected element pattern with what was
''' decoded, plus a match flag and a message; nothing in this file reads or fills it.
''' </summary>
Public Class KeyingResult
    Public Property ExpectedChar As Char
    Public Property ExpectedPattern As String = ""
    Public Property DecodedPattern As String = ""
    Public Property ElementsReceived As Integer = 0
    Public Property IsMatch As Boolean = False
    Public Property Message As String = ""
End Class

Public Class ClassTs2000CatResponder
    ''' <summary>
    ''' Frequency, mode, VFO, split, RIT/XIT and PTT state are read from and written to the backend
    ''' on every command; this class keeps no copy of them.
    ''' </summary>
    Private ReadOnly _rig As ITs2000RigBackend
    ''' <summary>
    ''' Holds text received after the last semicolon until its terminator arrives; touched only
    ''' inside _bufferLock.
    ''' </summary>
    Private ReadOnly _commandBuffer As New System.Text.StringBuilder()
    Private ReadOnly _bufferLock As New Object()

    ''' <summary>
    ''' These levels exist only here: set commands clamp them and queries echo them, and none is
    ''' passed to the backend. _smA, _smB, _keySpeed and _cwWidth are never assigned in this class,
    ''' so their queries return the initial values.
    ''' </summary>
    Private _afGain As Integer = 50
    Private _agcLevel As Integer = 128
    Private _speechLevel As Integer = 0
    Private _sqlLevel As Integer = 0
    Private _toneCode As Integer = 0
    Private _preampA As Integer = 0
    Private _preampB As Integer = 0
    Private _nrEnabled As Integer = 0
    Private _nbEnabled As Integer = 0
    Private _smA As Integer = 0
    Private _smB As Integer = 0
    Private _keySpeed As Integer = 10
    Private _cwWidth As Integer = 0

    Public Sub New(rig As ITs2000RigBackend)
        _rig = rig
    End Sub

    ''' <summary>
    ''' Example: with "FA" buffered, feeding "00007030000;IF;MD" yields commands "FA00007030000" and
    ''' "IF" and leaves "MD" buffered for the next call. Commands run in arrival order.
    ''' </summary>
    Public Sub Feed(incomingText As String, responseSink As Action(Of String))
        ' Null input is treated as empty text.
        incomingText = If(incomingText, "")
        Dim completeCommands As New List(Of String)()
        SyncLock _bufferLock
            _commandBuffer.Append(incomingText)
            Dim json As String = _commandBuffer.ToString()
            Dim semicolonIndex As Integer = json.IndexOf(";"c)
            While semicolonIndex >= 0
                Dim command As String = json.Substring(0, semicolonIndex).Trim()
                ' Empty or whitespace-only segments, such as those from ";;", are dropped.
                If command.Length > 0 Then
                    completeCommands.Add(command)
                End If

                json = json.Substring(semicolonIndex + 1)
                semicolonIndex = json.IndexOf(";"c)
            End While

            ' Only the unterminated tail stays buffered.
            _commandBuffer.Clear()
            _commandBuffer.Append(json)
        End SyncLock

        ' Runs outside the lock so a slow or re-entrant response callback cannot block other
        ' callers of Feed or ResetInput.
        For Each command As String In completeCommands
            ProcessCommand(command, responseSink)
        Next
    End Sub

    ''' <summary>
    ''' Discards any partial command; commands already extracted by a running Feed still execute.
    ''' </summary>
    Public Sub ResetInput()
        SyncLock _bufferLock
            _commandBuffer.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds the fixed-width status reply from the VFO selected by RxVfo: 11-digit frequency,
    ''' 4-digit step, sign plus 5-digit RIT offset, then the flag, mode and VFO fields. Example: VFO
    ''' A at 7,030,000 Hz with RIT -250 gives "IF00007030000" + "0010" + "-00250" followed by the
    ''' remaining fields.
    ''' </summary>
    Public Function BuildIfResponse() As String
        Dim activeVfoHz As Long = If(_rig.RxVfo = 1, _rig.VfoBHz, _rig.VfoAHz)
        Dim stepHz As Integer = 10
        Dim ritOffset As Integer = _rig.RitOffsetHz
        Dim ritEnabled As Integer = _rig.RitEnabled
        Dim xitEnabled As Integer = _rig.XitEnabled
        Dim filler As Integer = 0
        Dim filler2 As Integer = 0
        Dim ptt As Integer = _rig.Ptt
        Dim modeCode As String = _rig.ModeCode
        Dim rxVfo As Integer = _rig.RxVfo
        Dim vfo As Integer = 0
        Dim splitEnabled As Integer = _rig.SplitEnabled
        Dim filler3 As Integer = 0
        Dim filler4 As Integer = 0
        Dim filler5 As Integer = 0
        ' Zero is written as "+00000".
        Dim ritOffsetText As String = If(ritOffset < 0, "-", "+") & Math.Abs(ritOffset).ToString("00000")
        ' The backend integers are written without a width, so field positions hold only while
        ' each one is a single digit; ModeCode is inserted as is.
        Return $"IF{activeVfoHz:00000000000}{stepHz:0000}{ritOffsetText}{ritEnabled}{xitEnabled}{filler}{filler2:00}{ptt}{modeCode}{rxVfo}{vfo}{splitEnabled}{filler3}{filler4:00}{filler5};"
    End Function

    ''' <summary>
    ''' The command is trimmed and upper-cased, so "fa;" and "FA;" behave alike. Exact query checks
    ''' come before their prefix-based set branches so that a bare "MD" is answered rather than
    ''' taken as a set.
    ''' </summary>
    Private Sub ProcessCommand(command As String, responseSink As Action(Of String))
        Dim text As String = If(command, "").Trim.ToUpperInvariant
        If text.Length = 0 Then Exit Sub

        _rig.Trace("CAT-RX", text)

        ' Commands containing a colon are traced, then dropped with no reply.
        If text.Contains(":"c, StringComparison.Ordinal) Then Exit Sub

        If text = "ID" Then
            Reply(responseSink, "ID019;")
            Exit Sub
        End If

        If text = "AI" OrElse text = "AI0" Then
            Reply(responseSink, "AI0;")
            Exit Sub
        End If

        If text = "IF" Then
            ' The backend is refreshed before its values are read for the reply.
            _rig.RefreshForRead(True)
            Reply(responseSink, BuildIfResponse())
            Exit Sub
        End If

        If text = "MD" Then
            _rig.RefreshForRead(False)
            Reply(responseSink, $"MD{_rig.ModeCode};")
            Exit Sub
        End If

        ' Only the single character after "MD" is used; "MD3X" sets mode "3". The backend is
        ' called only when the mode actually changes.
        If text.StartsWith("MD", StringComparison.Ordinal) AndAlso text.Length > 2 Then
            Dim mode = text.Substring(2, 1)
            If Not String.Equals(_rig.ModeCode, mode, StringComparison.Ordinal) Then _rig.SetMode(mode)
            Exit Sub
        End If

        If text = "FA" Then
            _rig.RefreshForRead(True)
            Reply(responseSink, $"FA{_rig.VfoAHz:00000000000};")
            Exit Sub
        End If

        ' Unparsable or out-of-range frequencies are ignored without a reply; the backend is
        ' called only for a real change.
        If text.StartsWith("FA", StringComparison.Ordinal) AndAlso text.Length > 2 Then
            Dim freq As Long
            If TryParseFrequency(text.Substring(2), freq) Then
                If _rig.VfoAHz <> freq Then _rig.SetFrequency(0, freq)
            End If
            Exit Sub
        End If

        If text = "FB" Then
            _rig.RefreshForRead(False)
            Reply(responseSink, $"FB{_rig.VfoBHz:00000000000};")
            Exit Sub
        End If

        If text.StartsWith("FB", StringComparison.Ordinal) AndAlso text.Length > 2 Then
            Dim freq As Long
            If TryParseFrequency(text.Substring(2), freq) Then
                If _rig.VfoBHz <> freq Then _rig.SetFrequency(1, freq)
            End If
            Exit Sub
        End If

        ' "UP" steps once; "UP5" steps five times, which is +50 Hz.
        If text = "UP" OrElse text.StartsWith("UP", StringComparison.Ordinal) Then
            AdjustFrequencyByStep(ParseOptionalStepCount(text, 2))
            Exit Sub
        End If

        If text = "DN" OrElse text.StartsWith("DN", StringComparison.Ordinal) Then
            AdjustFrequencyByStep(-ParseOptionalStepCount(text, 2))
            Exit Sub
        End If

        If text = "AG0" Then
            Reply(responseSink, $"AG0{_afGain:000};")
            Exit Sub
        End If

        ' Both "AG0" and bare "AG" report the gain with a fixed "0" prefix.
        If text = "AG" Then
            Reply(responseSink, $"AG0{_afGain:000};")
            Exit Sub
        End If

        ' The suffix includes the leading digit, so "AG0128" parses as 128. The value is clamped
        ' to 0..255.
        If text.StartsWith("AG", StringComparison.Ordinal) Then
            Dim gain As Integer
            If Integer.TryParse(ExtractNumericSuffix(text), gain) Then
                _afGain = Math.Max(0, Math.Min(255, gain))
            End If
            Exit Sub
        End If

        If text = "FR" Then
            Reply(responseSink, "FR" & _rig.RxVfo.ToString() & ";")
            Exit Sub
        End If

        ' Only exactly "FR0" or "FR1" changes the receive VFO; other suffixes fall through and
        ' match nothing.
        If text = "FR0" OrElse text = "FR1" Then
            _rig.SetRxVfo(If(text.EndsWith("1", StringComparison.Ordinal), 1, 0))
            Exit Sub
        End If

        If text = "FT" Then
            Reply(responseSink, "FT" & _rig.TxVfo.ToString() & ";")
            Exit Sub
        End If

        ' The same value is used for both the TX VFO and the split flag; the backend is called if
        ' either disagrees.
        If text = "FT0" OrElse text = "FT1" Then
            Dim txVfo = If(text.EndsWith("1", StringComparison.Ordinal), 1, 0)
            If _rig.TxVfo <> txVfo OrElse _rig.SplitEnabled <> txVfo Then
                _rig.SetSplit(txVfo)
            End If
            Exit Sub
        End If

        If text = "DC" Then
            Reply(responseSink, "DC" & _rig.SplitEnabled.ToString() & ";")
            Exit Sub
        End If

        ' Any positive value requests split on. Unlike the other set commands, DC always replies
        ' with the split state read after the call, whether or not anything changed.
        If text.StartsWith("DC", StringComparison.Ordinal) AndAlso text.Length > 2 Then
            Dim split As Integer
            If Integer.TryParse(ExtractNumericSuffix(text), split) Then
                Dim requestedSplit = If(split > 0, 1, 0)
                If _rig.SplitEnabled = requestedSplit AndAlso _rig.TxVfo = requestedSplit Then
                    Reply(responseSink, "DC" & _rig.SplitEnabled.ToString() & ";")
                Else
                    _rig.SetSplit(requestedSplit)
                    Reply(responseSink, "DC" & _rig.SplitEnabled.ToString() & ";")
                End If
            End If
            Exit Sub
        End If

        If text = "TN" Then
            Reply(responseSink, $"TN{_toneCode:00};")
            Exit Sub
        End If

        If text.StartsWith("TN", StringComparison.Ordinal) AndAlso text.Length > 2 Then
            Dim toneCode As Integer
            ' Clamped to 0..99.
            If Integer.TryParse(ExtractNumericSuffix(text), toneCode) Then _toneCode = Math.Max(0, Math.Min(99, toneCode))
            Exit Sub
        End If

        If text = "PA" Then
            Reply(responseSink, $"PA{_preampA}{_preampB};")
            Exit Sub
        End If

        ' Needs two digits after "PA", read one character each: "PA10" sets A=1 and B=0. Any
        ' nonzero digit counts as 1, and a non-digit leaves that preamp unchanged.
        If text.StartsWith("PA", StringComparison.Ordinal) AndAlso text.Length >= 4 Then
            Dim firstValue As Integer
            If Integer.TryParse(text.Substring(2, 1), firstValue) Then _preampA = If(firstValue = 0, 0, 1)
            Dim secondValue As Integer
            If Integer.TryParse(text.Substring(3, 1), secondValue) Then _preampB = If(secondValue = 0, 0, 1)
            Exit Sub
        End If

        If text = "XT" Then
            Reply(responseSink, "XT" & _rig.XitEnabled.ToString() & ";")
            Exit Sub
        End If

        ' Only the on/off state changes; the existing XIT offset is passed back unchanged.
        If text.StartsWith("XT", StringComparison.Ordinal) AndAlso text.Length > 2 Then
            Dim xit As Integer
            If Integer.TryParse(ExtractNumericSuffix(text), xit) Then
                Dim requestedXit = If(xit <> 0, 1, 0)
                If _rig.XitEnabled <> requestedXit Then _rig.SetXit(requestedXit, _rig.XitOffsetHz)
            End If
            Exit Sub
        End If

        If text = "RT" Then
            Reply(responseSink, "RT" & _rig.RitEnabled.ToString() & ";")
            Exit Sub
        End If

        If text.StartsWith("RT", StringComparison.Ordinal) AndAlso text.Length > 2 Then
            Dim rit As Integer
            If Integer.TryParse(ExtractNumericSuffix(text), rit) Then
                Dim requestedRit = If(rit <> 0, 1, 0)
                If _rig.RitEnabled <> requestedRit Then _rig.SetRit(requestedRit, _rig.RitOffsetHz)
            End If
            Exit Sub
        End If

        ' The sign is discarded, so "RU-50" and "RU50" both raise the offset, and RIT is forced
        ' on. Example: offset 9980 with RU50 gives 10030, which is clamped to 9999.
        If text.StartsWith("RU", StringComparison.Ordinal) AndAlso text.Length > 2 Then
            Dim deltaHz As Integer
            If Integer.TryParse(ExtractNumericSuffix(text), deltaHz) Then
                If deltaHz < 0 Then deltaHz = -deltaHz
                Dim newOffsetHz = ClampOffsetHz(_rig.RitOffsetHz + deltaHz)
                If _rig.RitOffsetHz <> newOffsetHz OrElse _rig.RitEnabled <> 1 Then
                    _rig.SetRit(1, newOffsetHz)
                End If
            End If
            Exit Sub
        End If

        ' Mirrors RU: the magnitude is subtracted, the result is clamped to -9999, and RIT is
        ' switched on.
        If text.StartsWith("RD", StringComparison.Ordinal) AndAlso text.Length > 2 Then
            Dim deltaHz As Integer
            If Integer.TryParse(ExtractNumericSuffix(text), deltaHz) Then
                If deltaHz < 0 Then deltaHz = -deltaHz
                Dim newOffsetHz = ClampOffsetHz(_rig.RitOffsetHz - deltaHz)
                If _rig.RitOffsetHz <> newOffsetHz OrElse _rig.RitEnabled <> 1 Then
                    _rig.SetRit(1, newOffsetHz)
                End If
            End If
            Exit Sub
        End If

        ' Clears the offset and also turns RIT off.
        If text = "RC" Then
            If _rig.RitOffsetHz <> 0 OrElse _rig.RitEnabled <> 0 Then
                _rig.SetRit(0, 0)
            End If
            Exit Sub
        End If

        If text = "NR" Then
            Reply(responseSink, "NR" & _nrEnabled.ToString() & ";")
            Exit Sub
        End If

        If text.StartsWith("NR", StringComparison.Ordinal) AndAlso text.Length > 2 Then
            Dim value As Integer
            If Integer.TryParse(ExtractNumericSuffix(text), value) Then _nrEnabled = If(value <> 0, 1, 0)
            Exit Sub
        End If

        If text = "NB" Then
            Reply(responseSink, "NB" & _nbEnabled.ToString() & ";")
            Exit Sub
        End If

        If text.StartsWith("NB", StringComparison.Ordinal) AndAlso text.Length > 2 Then
            Dim value As Integer
            If Integer.TryParse(ExtractNumericSuffix(text), value) Then _nbEnabled = If(value <> 0, 1, 0)
            Exit Sub
        End If

        If text = "PR" Then
            Reply(responseSink, $"PR{_speechLevel:000};")
            Exit Sub
        End If

        ' PR, GT and SQ each clamp their value to 0..255.
        If text.StartsWith("PR", StringComparison.Ordinal) AndAlso text.Length > 2 Then
            Dim value As Integer
            If Integer.TryParse(ExtractNumericSuffix(text), value) Then _speechLevel = Math.Max(0, Math.Min(255, value))
            Exit Sub
        End If

        If text = "GT" Then
            Reply(responseSink, $"GT{_agcLevel:000};")
            Exit Sub
        End If

        If text.StartsWith("GT", StringComparison.Ordinal) AndAlso text.Length > 2 Then
            Dim value As Integer
            If Integer.TryParse(ExtractNumericSuffix(text), value) Then _agcLevel = Math.Max(0, Math.Min(255, value))
            Exit Sub
        End If

        If text = "SQ" Then
            Reply(responseSink, $"SQ{_sqlLevel:000};")
            Exit Sub
        End If

        If text.StartsWith("SQ", StringComparison.Ordinal) AndAlso text.Length > 2 Then
            Dim value As Integer
            If Integer.TryParse(ExtractNumericSuffix(text), value) Then _sqlLevel = Math.Max(0, Math.Min(255, value))
            Exit Sub
        End If

        ' Always replies "RX0"; PTT is released only if it was keyed.
        If text = "RX" Then
            If _rig.Ptt = 0 Then
                Reply(responseSink, "RX0;")
            Else
                _rig.SetPtt(0)
                Reply(responseSink, "RX0;")
            End If
            Exit Sub
        End If

        If text = "TX" Then
            ' TX sends no reply, even when PTT is already keyed.
            If _rig.Ptt = 1 Then Exit Sub
            _rig.SetPtt(1)
            Exit Sub
        End If

        ' Power is always reported as on; PS0 and PS1 are accepted and have no effect.
        If text = "PS" Then
            Reply(responseSink, "PS1;")
            Exit Sub
        End If

        If text = "PS0" OrElse text = "PS1" Then Exit Sub

        If text = "SM0" Then
            Reply(responseSink, $"SM0{_smA:0000};")
            Exit Sub
        End If

        If text = "SM1" Then
            Reply(responseSink, $"SM1{_smB:0000};")
            Exit Sub
        End If

        If text = "KS" Then
            Reply(responseSink, $"KS{_keySpeed:000};")
            Exit Sub
        End If

        If text = "SL" Then
            Reply(responseSink, $"SL{_cwWidth:00};")
            Exit Sub
        End If

        If text = "SA" Then
            Reply(responseSink, "SA0;")
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Returns 1 when the count is missing, unparsable, zero or negative, and caps it at 100:
    ''' "UP250" gives 100 steps, which is 1000 Hz.
    ''' </summary>
    Private Shared Function ParseOptionalStepCount(command As String, prefixLength As Integer) As Integer
        If String.IsNullOrWhiteSpace(command) Then Return 1
        If prefixLength < 0 Then prefixLength = 0
        If command.Length <= prefixLength Then Return 1

        Dim value As Integer
        If Integer.TryParse(command.Substring(prefixLength).Trim(), value) AndAlso value > 0 Then
            Return Math.Min(value, 100)
        End If

        Return 1
    End Function

    ''' <summary>
    ''' Each step is 10 Hz on the VFO selected by RxVfo. A non-positive current frequency falls back
    ''' to the larger VFO value, then to 7,000,000 Hz. The result never drops below 100,000 Hz:
    ''' 100,050 with DN10 gives 99,950, which is raised to 100,000.
    ''' </summary>
    Private Sub AdjustFrequencyByStep(stepCount As Integer)
        If stepCount = 0 Then Exit Sub

        Dim stepHz = 10L * CLng(stepCount)
        Dim activeVfo = _rig.RxVfo
        Dim currentFrequency = If(activeVfo = 1, _rig.VfoBHz, _rig.VfoAHz)
        If currentFrequency <= 0 Then currentFrequency = Math.Max(_rig.VfoAHz, _rig.VfoBHz)
        If currentFrequency <= 0 Then currentFrequency = 7000000

        Dim nextFrequency = currentFrequency + stepHz
        If nextFrequency < 100000 Then nextFrequency = 100000

        _rig.SetFrequency(If(activeVfo = 1, 1, 0), nextFrequency)
    End Sub

    ''' <summary>
    ''' Blank replies and a missing callback are skipped. Exceptions thrown by the callback are
    ''' traced and swallowed so the rest of the batch still runs.
    ''' </summary>
    Private Sub Reply(responseSink As Action(Of String), response As String)
        If responseSink Is Nothing OrElse String.IsNullOrWhiteSpace(response) Then Exit Sub
        _rig.Trace("CAT-TX", response)
        Try
            responseSink(response)
        Catch ex As Exception
            _rig.Trace("CAT-ERR", ex.GetType().Name & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' An input of 12 or more characters starting with "0" or "1" loses its first character to fit
    ''' the 11-digit field: "000007030000" becomes 7,030,000. The accepted range is 100,000 Hz to
    ''' 1,000,000,000 Hz inclusive, and frequencyHz is 0 on failure.
    ''' </summary>
    Public Shared Function TryParseFrequency(rawText As String, ByRef frequencyHz As Long) As Boolean
        frequencyHz = 0
        If String.IsNullOrWhiteSpace(rawText) Then Return False

        Dim value = rawText.Trim()
        If value.Length >= 12 AndAlso (value.StartsWith("0", StringComparison.Ordinal) OrElse
                                       value.StartsWith("1", StringComparison.Ordinal)) Then
            value = value.Substring(1)
        End If

        Dim parsedHz As Long
        If Not Long.TryParse(value, parsedHz) Then Return False
        If parsedHz < 100000L OrElse parsedHz > 1000000000L Then Return False

        frequencyHz = parsedHz
        Return True
    End Function

    ''' <summary>
    ''' Assumes a two-letter prefix. With no suffix it returns an empty string, which makes the
    ''' callers' TryParse fail and leaves the setting unchanged.
    ''' </summary>
    Private Shared Function ExtractNumericSuffix(command As String) As String
        If String.IsNullOrWhiteSpace(command) Then Return ""
        If command.Length <= 2 Then Return ""
        Return command.Substring(2).Trim()
    End Function

    ''' <summary>
    ''' Keeps RIT offsets within ±9999 Hz, which fits the five-digit offset field of the IF reply.
    ''' </summary>
    Public Shared Function ClampOffsetHz(value As Integer) As Integer
        Return Math.Max(-9999, Math.Min(9999, value))
    End Function

End Class
End Namespace
