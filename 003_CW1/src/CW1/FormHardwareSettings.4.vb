' Audio-tab event handlers turn control values into text commands sent through SendCommand,
' awaiting each send and pausing 30 ms between consecutive sends. The two switch handlers do
' nothing while _suppressUiEvents is set or _isConnected is false, so programmatic toggles and
' disconnected use send nothing. Each handler catches any exception and logs its message through
' AppendLog, since an Async Sub handler's caller cannot await it to observe failures.
Namespace CW1
Partial Public Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

#Region "Audio Tab"

    ''' <summary>
    ''' The on/off state goes first, then frequency, gain, the two mix levels only when
    ''' HasNoSidetoneMix is false, and ramp last, with no delay after the final command.
    ''' </summary>
    Private Async Sub btnSidetoneApply_Click(sender As Object, e As EventArgs) Handles btnSidetoneApply.Click
        Try
            Dim enabled As Boolean = swSidetone.Checked
            ' Convert.ToInt32 rounds a Decimal to the nearest integer with halves going to even,
            ' so 700.5 becomes 700 and 701.5 becomes 702.
            Dim frequency As Integer = Convert.ToInt32(nudSidetoneFreq.Value)
            Dim gain As Integer = Convert.ToInt32(nudSidetoneGain.Value)
            Dim mixHp As Integer = Convert.ToInt32(nudSidetoneMixHp.Value)
            Dim mixSpk As Integer = Convert.ToInt32(nudSidetoneMixSpk.Value)
            Dim ramp As Integer = Convert.ToInt32(nudSidetoneRamp.Value)

            Await SendCommand(If(enabled, "SIDETONE:ON", "SIDETONE:OFF"), True)
            Await Task.Delay(30)

            Await SendCommand($"SIDETONE:FREQ:{frequency}", True)
            Await Task.Delay(30)

            Await SendCommand($"SIDETONE:GAIN:{gain}", True)
            Await Task.Delay(30)

            If Not HasNoSidetoneMix Then
                Await SendCommand($"SIDETONE:MIXHP:{mixHp}", True)
                Await Task.Delay(30)

                Await SendCommand($"SIDETONE:MIXSPK:{mixSpk}", True)
                Await Task.Delay(30)
            End If

            Await SendCommand($"SIDETONE:RAMP:{ramp}", True)
        Catch ex As Exception
            AppendLog($"Sidetone apply error: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Speaker volume is sent before headphone volume, 30 ms apart; unlike the switch handlers,
    ''' this button does not check _isConnected.
    ''' </summary>
    Private Async Sub btnVolumeApply_Click(sender As Object, e As EventArgs) Handles btnVolumeApply.Click
        Try
            Dim spkVol As Integer = Convert.ToInt32(nudSpkVol.Value)
            Dim hpVol As Integer = Convert.ToInt32(nudHpVol.Value)

            Await SendCommand($"AUDIO:SPK:{spkVol}", True)
            Await Task.Delay(30)

            Await SendCommand($"AUDIO:HP:{hpVol}", True)
        Catch ex As Exception
            AppendLog($"Volume apply error: {ex.Message}")
        End Try
    End Sub

    Private Async Sub swAudioMix_CheckedChanged(sender As Object, e As EventArgs) Handles swAudioMix.CheckedChanged
        If _suppressUiEvents OrElse Not _isConnected Then Return

        Try
            ' Switching on calls ApplyLineInSettingsAsync twice with a 30 ms gap, while switching
            ' off sends the single AUDIO:MIX:OFF command.
            If swAudioMix.Checked Then
                Await ApplyLineInSettingsAsync()
                Await Task.Delay(30)
                Await ApplyLineInSettingsAsync()
            Else
                Await SendCommand("AUDIO:MIX:OFF", True)
            End If
        Catch ex As Exception
            AppendLog($"Audio mix toggle error: {ex.Message}")
        End Try
    End Sub

    Private Async Sub swMixFilter_CheckedChanged(sender As Object, e As EventArgs) Handles swMixFilter.CheckedChanged
        If _suppressUiEvents OrElse Not _isConnected Then Return

        Try
            If swMixFilter.Checked Then
                Dim lowCut As Integer = Convert.ToInt32(nudFilterLowCut.Value)
                Dim highCut As Integer = Convert.ToInt32(nudFilterHighCut.Value)
                ' Both cutoffs travel in one colon-separated command, so 300 and 2700 produce
                ' AUDIO:MIXFILTER:300:2700.
                Await SendCommand($"AUDIO:MIXFILTER:{lowCut}:{highCut}", True)
            Else
                Await SendCommand("AUDIO:MIXFILTER:OFF", True)
            End If
        Catch ex As Exception
            AppendLog($"Mix filter toggle error: {ex.Message}")
        End Try
    End Sub

#End Region

End Class
End Namespace
