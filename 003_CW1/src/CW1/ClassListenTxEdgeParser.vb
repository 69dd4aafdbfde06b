Imports System.Globalization
Imports System.Text

Namespace CW1
''' <summary>
''' Parser for the firmware's real-time CW key-edge stream.
'''
''' The radio always emits "TX:" lines as keying transitions occur. This parser
''' runs in EVERY session (TX, RX, and Standby, independent of the mic PTT
''' switch), accumulates raw serial bytes into lines, splits on line feeds, and
''' classifies each complete line into:
'''
'''   "TX: <state> <duration_ms>"   key edge event
'''                                 state 1 = key down (mark / RF on)
'''                                 state 0 = key up (gap / RF off)
'''                                 duration = completed edge length in MS as
'''                                            reported by the firmware; it is
'''                                            passed on in seconds.
'''
'''   "PTT:SET:ON" / "PTT:SET:OFF"  firmware reports the PTT input GPIO
'''                                 changed state. Reported as a diagnostic
'''                                 and through PttChanged. The mic push-to-talk
'''                                 switch is INDEPENDENT of this and gated
'''                                 elsewhere in the form.
'''
'''   Anything else                 Passed on through OtherLine.
'''
''' Thread-safe; Push can be called from the serial port DataReceived
''' background thread. Events fire on that thread — UI consumers must marshal
''' to the UI thread themselves (via InvokeRequired / BeginInvoke).
''' </summary>
Public Class ClassListenTxEdgeParser
    Public Event KeyEdge(ByVal isKeyDown As Boolean, ByVal completedDurationMs As Double)
    Public Event PttChanged(ByVal isOn As Boolean)
    Public Event OtherLine(ByVal line As String)
    Public Event Diagnostic(ByVal message As String)

    Private ReadOnly _lineBuffer As New System.Text.StringBuilder()
    Private ReadOnly _sync As New Object()
    Private _lastKeyDown As Boolean = False

    Private Const MaxBufferChars As Integer = 8192

    ''' <summary>
    ''' Partial lines stay buffered until their line feed arrives.
    ''' </summary>
    Public Sub Push(ByVal bytes() As Byte)
        If bytes Is Nothing OrElse bytes.Length = 0 Then Return

        Dim text As String
        Try
            ' ASCII is single-byte, so a line split across chunks still decodes correctly. Bytes
            ' above 0x7F become "?".
            text = Encoding.ASCII.GetString(bytes)
        Catch ex As Exception
            RaiseEvent Diagnostic(String.Format("TX parser decode error: {0}", ex.Message))
            Return
        End Try
        If String.IsNullOrEmpty(text) Then Return

        Dim completedLines As New List(Of String)()
        SyncLock _sync
            _lineBuffer.Append(text)
            Dim s As String = _lineBuffer.ToString()
            While s.IndexOf(ControlChars.Lf) >= 0
                Dim idx As Integer = s.IndexOf(ControlChars.Lf)
                ' Trimming the carriage return accepts both CRLF and LF endings. Blank lines are
                ' discarded.
                Dim line As String = s.Substring(0, idx).TrimEnd(ControlChars.Cr)
                s = s.Substring(idx + 1)
                If Not String.IsNullOrWhiteSpace(line) Then
                    completedLines.Add(line)
                End If
            End While
            _lineBuffer.Clear()
            ' After splitting, the buffer holds only the text after the last line feed. If that
            ' exceeds 8192 characters it is dropped whole instead of growing without limit.
            If s.Length > MaxBufferChars Then
                RaiseEvent Diagnostic(String.Format("TX parser dropping {0} buffered chars (no newline).", s.Length))
                s = String.Empty
            End If
            If s.Length > 0 Then _lineBuffer.Append(s)
        End SyncLock

        ' Lines are parsed after the lock is released, so event handlers never run while _sync is
        ' held. Lines from one chunk keep their arrival order.
        For Each ln As String In completedLines
            ParseLine(ln)
        Next
    End Sub

    Public Sub ParseLine(ByVal line As String)
        If String.IsNullOrWhiteSpace(line) Then Return

        If line.StartsWith("TX:", StringComparison.OrdinalIgnoreCase) Then
            ParseTxEdge(line)
            Return
        End If

        ' PTT:SET:ON / PTT:SET:OFF - firmware-reported PTT input GPIO state.
        ' This is INDEPENDENT of the mic push-to-talk toggle and is NOT a
        ' reliable TX enable. TX stays driven by the TX: key-edge stream.
        If line.StartsWith("PTT:SET:", StringComparison.OrdinalIgnoreCase) Then
            ' Any "ON" after the prefix means on. Every other suffix is treated as off.
            Dim isOn As Boolean = (line.IndexOf("ON", StringComparison.OrdinalIgnoreCase) >= 0)
            RaiseEvent Diagnostic(String.Format("TX parser PTT -> {0} ({1}).",
                               If(isOn, "ON", "OFF"), line))
            RaiseEvent PttChanged(isOn)
            Return
        End If

        RaiseEvent OtherLine(line)
    End Sub

    Private Sub ParseTxEdge(ByVal line As String)
        Try
            Dim body As String = line.Substring(3)
            Dim toks() As String = body.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim stateVal As Integer = -1
            Dim durationMs As Double = 0.0
            Dim haveVals As Boolean = False

            ' With three or more tokens the first is skipped, and state and duration come from the
            ' second and third. Extra tokens are ignored.
            If toks.Length >= 3 Then
                If Integer.TryParse(toks(1), stateVal) AndAlso Double.TryParse(toks(2), NumberStyles.Any, CultureInfo.InvariantCulture, durationMs) Then
                    haveVals = True
                End If
            ElseIf toks.Length = 2 Then
                If Integer.TryParse(toks(0), stateVal) AndAlso Double.TryParse(toks(1), NumberStyles.Any, CultureInfo.InvariantCulture, durationMs) Then
                    haveVals = True
                End If
            End If

            If Not haveVals Then
                RaiseEvent Diagnostic(String.Format("TX parser could not parse edge: '{0}'.", line))
                Return
            End If

            ' Any state other than 1, not just 0, is treated as key up.
            Dim isKeyDown As Boolean = (stateVal = 1)
            ' KeyEdge receives seconds, so 120 ms is passed on as 0.12.
            Dim durationSeconds As Double = durationMs / 1000.0
            ' This is updated only on a successfully parsed edge. A malformed line leaves the
            ' previous state.
            _lastKeyDown = isKeyDown
            RaiseEvent KeyEdge(isKeyDown, durationSeconds)

        Catch ex As Exception
            RaiseEvent Diagnostic(String.Format("TX parser edge exception: {0} ('{1}').", ex.Message, line))
        End Try
    End Sub

    Public ReadOnly Property LastKeyDown() As Boolean
        Get
            Return _lastKeyDown
        End Get
    End Property

    Public Sub Reset()
        SyncLock _sync
            _lineBuffer.Clear()
        End SyncLock
        _lastKeyDown = False
    End Sub
End Class
End Namespace
