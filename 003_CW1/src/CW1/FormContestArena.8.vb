' Makes sure a hidden decoder window is open and connected to a configured box before keyed input
' is used, returning False and noting keyboard/ESM-only mode when the box is absent or
' unconnected.
Namespace CW1
Partial Public Class FormContestArena
    Inherits ClassRemoteControlV2FormBase

    Private Async Function EnsureDecodingFormReadyAsync() As Task(Of Boolean)
        If Not IsBoxHardwareConfigured() Then Return False

        ' With no live decoder window, the box must be present before one is opened.
        If _decodingForm Is Nothing OrElse _decodingForm.IsDisposed Then
            If Not IsBoxHardwarePresent() Then
                _engine.LogDiagnostic($"Box configured but not present ({ConfiguredBoxPortName()}) — decoder not opened.")
                AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ", $"NO BOX ON {ConfiguredBoxPortName()} — KEYBOARD/ESM ONLY")
                Return False
            End If
        End If
        If _decodingForm Is Nothing OrElse _decodingForm.IsDisposed Then
            _decodingForm = New FormDecoding With {.ShowStandaloneControls = False}
            _decodingForm.Show()
            _decodingForm.Location = New Point(Location.X, Location.Y + Height)
            _decodingForm.WindowState = FormWindowState.Minimized
            ' Handlers are attached only when the form is created, so reuse never doubles them.
            AddHandler _decodingForm.TextDecoded, AddressOf Decoder_PaddleTextDecoded
            AddHandler _decodingForm.KeyerWpmReported, AddressOf Decoding_KeyerWpmReported
        ElseIf _decodingForm.WindowState <> FormWindowState.Minimized Then
            _decodingForm.WindowState = FormWindowState.Minimized
        End If

        ' A single 500 ms wait gives the connection time to come up before the final check.
        If Not _decodingForm.IsHardwareConnected Then
            Await Task.Delay(500)
        End If
        If Not _decodingForm.IsHardwareConnected Then
            AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ", "BOX NOT CONNECTED — KEYBOARD/ESM ONLY")
            Return False
        End If

        ' A failure to enable training mode is ignored, and the method still returns True.
        Try
            Await _decodingForm.EnableTrainingModeAsync()
        Catch
        End Try
        Return True
    End Function

    Private Enum BandPreset As Integer
        Clean = 0
        Calm = 1
        Real = 2
        Wild = 3
        Custom = 4
    End Enum

End Class
End Namespace
