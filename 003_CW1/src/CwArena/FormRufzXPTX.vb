' Plays Morse text through connected external hardware or the PC sound card. PlayMorseAsync
' resolves the Farnsworth setting and then tries hardware output through SendAnnounceAsync,
' waiting out an estimated duration. If no hardware link is live, it falls back to MorsePlayer.
' SendAnnounceAsync prefers the decoding form's command channel over the box connection.
Namespace CW1
Partial Public Class FormRufzXPTX

    Inherits ClassRemoteControlV2FormBase

    Private Async Function SendAnnounceAsync(text As String, characterWpm As Integer, Optional farnsworthWpm As Integer = 0) As Task

        Dim selectedFrequency As Double = CDbl(ComboBoxFrequency.SelectedItem)

        If (Not _useKeyboardInput) AndAlso (_decodingForm IsNot Nothing) AndAlso (Not _decodingForm.IsDisposed) AndAlso (_decodingForm.IsHardwareConnected) Then

            ' Character speed is clamped to 5–100, so a requested 150 becomes 100.
            Dim normalizedCharWpm As Integer = Math.Max(5, Math.Min(100, characterWpm))
            Dim normalizedText As String = text.ToUpperInvariant()

            If (farnsworthWpm > 0) AndAlso (farnsworthWpm < normalizedCharWpm) Then

                ' Farnsworth speed is kept between 5 and one below the character speed; for
                ' example, character 20 with Farnsworth 3 gives 5.
                Dim normalizedFarnsworth As Integer = Math.Max(5, Math.Min(normalizedCharWpm - 1, farnsworthWpm))
                Await _decodingForm.SendCommandAsync($"ANNOUNCEWPMFREQFARNS:{normalizedCharWpm}:{selectedFrequency}:{normalizedFarnsworth}:{normalizedText}")

            Else

                Await _decodingForm.SendCommandAsync($"ANNOUNCEWPMFREQ:{normalizedCharWpm}:{selectedFrequency}:{normalizedText}")

            End If

        ElseIf (_boxConnection IsNot Nothing) AndAlso (_boxConnection.IsConnected) Then

            ' This path passes the unclamped speeds, with the frequency rounded to an integer.
            Await _boxConnection.AnnounceAsync(text, characterWpm, farnsworthWpm, CInt(selectedFrequency))

        End If

    End Function

    Private Async Function PlayMorseAsync(text As String, wpm As Integer, Optional prepareBluetooth As Boolean = False) As Task

        Dim useBoxAudio As Boolean = _useBoxAudio OrElse chkUseBoxAudio.Checked
        Dim farnsworthWpm As Integer = 0
        If (cmbFarnsworth.SelectedItem IsNot Nothing) AndAlso (cmbFarnsworth.SelectedItem.ToString() <> "off") Then

            farnsworthWpm = CInt(cmbFarnsworth.SelectedItem)

            ' A Farnsworth speed at or above the character speed is treated as off.
            If (farnsworthWpm >= wpm) Then

                farnsworthWpm = 0

            End If

        End If

        If (useBoxAudio) Then

            Dim canUseBoxAudio As Boolean = False
            If (Not _useKeyboardInput) AndAlso (_decodingForm IsNot Nothing) AndAlso (Not _decodingForm.IsDisposed) AndAlso (_decodingForm.IsHardwareConnected) Then

                canUseBoxAudio = True

            ElseIf (_boxConnection IsNot Nothing) AndAlso (_boxConnection.IsConnected) Then

                canUseBoxAudio = True

            End If

            If (canUseBoxAudio) Then

                Await SendAnnounceAsync(text, wpm, farnsworthWpm)
                Dim effectiveWpm As Integer = If((farnsworthWpm > 0), farnsworthWpm, wpm)
                ' Estimates playback time from the 1200/wpm dot length; for example, 20 wpm and 10
                ' characters give 60 × 10 × 3.5 = 2100 ms, with 500 ms as the floor.
                Dim announceDuration As Integer = CInt(1200.0 / effectiveWpm * text.Length * 3.5)
                Await Task.Delay(Math.Max(500, announceDuration))
                Return

            End If

            ' Reached only when box audio was requested but neither hardware link is connected.
            SwitchToPcAudioFallback("OpenShack Box unavailable. Continuing with sound card output.")

        End If

        If (farnsworthWpm > 0) Then

            Await MorsePlayer.PlayTextAsync(text, wpm, farnsworthWpm, prepareBluetooth)

        Else

            ' The value -1 tells MorsePlayer that Farnsworth spacing is off.
            Await MorsePlayer.PlayTextAsync(text, wpm, -1, prepareBluetooth)

        End If

    End Function

    Private Enum GameState As Integer
        Setup = 0
        WaitingForRoundStart = 1
        PlayingCallsign = 2
        WaitingForInput = 3
        Scoring = 4
        Finished = 5
    End Enum

End Class

End Namespace
