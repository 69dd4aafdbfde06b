' Sends audio-key settings and actions from the form's controls to the connected device as text
' commands, and logs any failure instead of raising it. The Apply handler reads four control
' values, then sends frequency, an optional automatic-frequency command, bandwidth and speed one
' after another with 30 ms pauses between sends. Apply and Center clear the shared user-edited
' flag.
Imports System.Drawing
Imports System.IO.Ports
Imports System.Management
Imports Newtonsoft.Json
Imports NAudio.CoreAudioApi
Imports NAudio.Wave

Namespace CW1
Partial Public Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

#Region "Audio Key Callbacks"

    ''' <summary>
    ''' Handles Apply audio key.
    ''' </summary>
    Private Async Sub btnAudioKeyApply_Click(sender As Object, e As EventArgs) Handles btnAudioKeyApply.Click
        Try
            ' Converting the Decimal rounds half to even, so 700.5 becomes 700 and 701.5 becomes
            ' 702.
            Dim freq As Integer = Convert.ToInt32(nudAudioKeyFreq.Value)
            Dim afc As Boolean = swAudioKeyAfc.Checked
            Dim bw As Integer = Convert.ToInt32(nudAudioKeyBw.Value)
            Dim wpm As Integer = Convert.ToInt32(nudAudioKeyWpm.Value)

            Await SendCommand($"AUDIOKEY:FREQ:{freq}", True)
            ' The fixed frequency is always sent first, and AUTO follows only when the checkbox is
            ' set.
            If afc Then
                Await Task.Delay(30)
                Await SendCommand("AUDIOKEY:FREQ:AUTO", True)
            End If
            Await Task.Delay(30)
            Await SendCommand($"AUDIOKEY:BW:{bw}", True)
            ' The flag is cleared before the speed command, so it stays cleared even if that last
            ' send throws.
            _audioKeyFieldsUserEdited = False
            Await Task.Delay(30)
            Await SendCommand($"AUDIOKEY:WPM:{wpm}", True)
        Catch ex As Exception
            AppendLog("Audio key apply error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Handles Center Tone Search action.</summary>
    Private Async Sub btnAudioKeyCenter_Click(sender As Object, e As EventArgs) Handles btnAudioKeyCenter.Click
        Try
            _audioKeyFieldsUserEdited = False
            Await SendCommand("AUDIOKEY:FREQ:TONE", True)
        Catch ex As Exception
            AppendLog("Audio key center error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Handles Reset audio key statistics.</summary>
    Private Async Sub btnAudioKeyStatsReset_Click(sender As Object, e As EventArgs) Handles btnAudioKeyStatsReset.Click
        Try
            Await SendCommand("AUDIOKEY:STATS:RESET", True)
        Catch ex As Exception
            AppendLog("Audio key statistics reset error: " & ex.Message)
        End Try
    End Sub

#End Region

    Private Enum BoardDetectionSource As Integer
        None = 0
        ShowAllFallback = 1
        MapLine = 2
        FirmwareName = 3
        BoardLine = 4
    End Enum

End Class
End Namespace
