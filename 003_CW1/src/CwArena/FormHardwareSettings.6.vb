Imports CW1.ClassCatSdrDatabase
Imports CW1.Radio
Imports CW1.ClassControllerProfile
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Timers
Imports System.Threading.Channels
Imports System.Net.Http
Imports Concentus
Imports Concentus.Oggfile
Imports Concentus.Structs
Imports SIPSorceryMedia.Abstractions
Imports NAudio
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports NAudio.CoreAudioApi

Namespace CW1
Partial Public Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase


    ''' <summary>
    ''' cmbAudioRoute_SelectedIndexChanged
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Private Async Sub cmbAudioRoute_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAudioRoute.SelectedIndexChanged
        ' Changes made while _suppressUiEvents is set, or while disconnected, send nothing to the
        ' box.
        If _suppressUiEvents OrElse Not _isConnected Then Return
        Try
            ' A missing selection becomes an empty string, so it falls through to AUTO.
            ' Upper-casing makes the match ignore case.
            Dim route As String = (If(cmbAudioRoute.SelectedItem, String.Empty)).ToString().ToUpperInvariant()
            If route = "BOTH" Then
                Await SendCommand("AUDIO:ROUTE:BOTH", True)
            ElseIf route = "SPEAKER" Then
                Await SendCommand("AUDIO:ROUTE:SPEAKER", True)
            Else
                Await SendCommand("AUDIO:ROUTE:AUTO", True)
            End If
        Catch ex As Exception
            AppendLog("Audio route change error: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' swAudioPaOff_CheckedChanged
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Private Async Sub swAudioPaOff_CheckedChanged(sender As Object, e As EventArgs) Handles swAudioPaOff.CheckedChanged
        If _suppressUiEvents OrElse Not _isConnected Then Return
        Try
            Await SendCommand(SpeakerOffCommand(swAudioPaOff.Checked), True)
        Catch ex As Exception
            AppendLog("Speaker off toggle error: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' btnLineInApply_Click
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Private Async Sub btnLineInApply_Click(sender As Object, e As EventArgs) Handles btnLineInApply.Click
        Try
            ' If one step throws, the rest of the sequence is skipped. Commands already sent stay
            ' applied.
            Await ApplyLineInSettingsAsync()
        Catch ex As Exception
            AppendLog("Line-in apply error: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Apply Mix and Audio I/O route settings from Audio Mixer Settings to radio.
    ''' </summary>
    Private Async Function ApplyLineInSettingsAsync() As Task
        ' Capture the current UI state before sending any command.
        Dim mixOn As Boolean = swAudioMix.Checked
        ' MIXMODE is DIGITAL when the mode toggle is digital or only digital mix is allowed.
        Dim useDigital As Boolean = (swMixMode.Checked OrElse DigitalMixOnly)
        ' Convert.ToInt32 on a Decimal rounds half to even, so 2.5 sends 2 and 3.5 sends 4.
        Dim mixVol As Integer = Convert.ToInt32(nudMixVol.Value)
        Dim mixFilter As Boolean = swMixFilter.Checked
        Dim filterLow As Integer = Convert.ToInt32(nudFilterLowCut.Value)
        Dim filterHigh As Integer = Convert.ToInt32(nudFilterHighCut.Value)
        ' With no route selected this becomes AUTO, the same result as the route handler gives.
        Dim route As String = (If(cmbAudioRoute.SelectedItem, "AUTO")).ToString().ToUpperInvariant()
        Dim paOff As Boolean = swAudioPaOff.Checked

        ' Order matters: push mix state first, then layer the mode / volume / filter,
        ' then the route, then the speaker-off.
        Await SendCommand(If(mixOn, "AUDIO:MIX:ON", "AUDIO:MIX:OFF"), True)
        ' Each command is followed by a 30 ms pause. Five pauses add at least 150 ms before
        ' speaker-off is sent.
        Await Task.Delay(30)
        Await SendCommand(If(useDigital, "AUDIO:MIXMODE:DIGITAL", "AUDIO:MIXMODE:ANALOG"), True)
        Await Task.Delay(30)
        Await SendCommand($"AUDIO:MIXVOL:{mixVol}", True)
        Await Task.Delay(30)

        If mixFilter Then
            ' The cut values go out only when the filter is on, low first, for example
            ' AUDIO:MIXFILTER:300:2700.
            Await SendCommand($"AUDIO:MIXFILTER:{filterLow}:{filterHigh}", True)
        Else
            Await SendCommand("AUDIO:MIXFILTER:OFF", True)
        End If

        Await Task.Delay(30)
        ' Any route other than SPEAKER or BOTH sends AUTO.
        Dim radioRouteCommand As String = "AUDIO:ROUTE:AUTO"
        If route = "SPEAKER" Then
            radioRouteCommand = "AUDIO:ROUTE:SPEAKER"
        ElseIf route = "BOTH" Then
            radioRouteCommand = "AUDIO:ROUTE:BOTH"
        End If

        Await SendCommand(radioRouteCommand, True)
        Await Task.Delay(30)
        ' Speaker-off is applied after the route.
        Await SendCommand(SpeakerOffCommand(paOff), True)
    End Function


    ''' <summary>
    ''' swBluetoothAudio_CheckedChanged
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Private Async Sub swBluetoothAudio_CheckedChanged(sender As Object, e As EventArgs) Handles swBluetoothAudio.CheckedChanged
        If _suppressUiEvents OrElse Not _isConnected Then Return
        ' When this refuses, the UI state is not updated and no command is sent.
        If RefuseClassicBluetoothCommand() Then Return
        Try
            ' The UI is updated before sending, so it reflects the toggle even if the send fails.
            UpdateBluetoothUiState()
            Await SendCommand(If(swBluetoothAudio.Checked, "BT:ON", "BT:OFF"), True)
            Await Task.Delay(150)
            ' This is reached only if the toggle command did not throw, and at least 150 ms after
            ' it.
            Await SendCommand("BT:SHOW", True)
        Catch ex As Exception
            AppendLog("Bluetooth toggle error: " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
