' Reads an S3 board's status through a fixed sequence of show commands and lets the user drive the
' board LED with single-colour test values or a restore command. All handlers send through
' SendCommand and act only while connected to an S3 board. A shared flag keeps refreshes from
' overlapping. Exceptions are written to the log rather than escaping the async event handlers.
Namespace CW1
Partial Public Class FormHardwareSettings


    Inherits ClassRemoteControlV2FormBase

#Region "S3 status queries + board LED bench"

    Private Async Function RefreshS3BoardAsync() As Task
        If Not _isConnected OrElse Not IsS3Board OrElse _s3RefreshRunning Then Return
        ' The flag is set before the first await, so a second click during a refresh returns at
        ' the guard; the Finally clears it even when a command throws, otherwise every later
        ' refresh would be blocked.
        _s3RefreshRunning = True
        Try
            ClassBoxAudioEnhancements.ApplyAsync("Hardware Settings: S3 status read")
            ' The updater identity is only queried when the session is not in network mode.
            Dim CheckUsbUpdate As Boolean = Not _isNetworkMode
            Await SendCommand("BOARD:SHOW", True)
            ' Each command except the last is followed by a 30 ms pause before the next one is
            ' sent.
            Await Task.Delay(30)
            Await SendCommand("USB:SHOW", True)
            Await Task.Delay(30)
            If CheckUsbUpdate Then
                Await SendCommand("USB:UPDATE:SHOW", True)
                Await Task.Delay(30)
            Else
                ' In network mode the updater query is skipped, and this fixed text is shown
                ' immediately instead.
                _usbUpdateText = "Updater identity: local USB only (this session runs over the network)"
                UpdateS3StatusTexts()
            End If
            Await SendCommand("USB:AUDIO:SHOW", True)
            Await Task.Delay(30)
            Await SendCommand("AUDIO:BENCH:SHOW", True)
            Await Task.Delay(30)
            Await SendCommand("LED:SHOW", True)
        Finally
            _s3RefreshRunning = False
        End Try
    End Function

    ' Manual refresh button.
    Private Async Sub btnS3Refresh_Click(sender As Object, e As EventArgs)
        Try
            ' Clears the previous reply before new results arrive.
            SetS3Reply("", False)
            Await RefreshS3BoardAsync()
        Catch ex As Exception
            AppendLog("S3 refresh error: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "S3 board LED bench (manual local control)"

    ''' <summary>
    ''' Each colour button sets one channel to LED_TEST_LEVEL and the other two to 0; green, for
    ''' example, sends "LED:SET:0,&lt;level&gt;,0".
    ''' </summary>
    Private Async Sub btnS3LedRed_Click(sender As Object, e As EventArgs)
        Await SendLedTestAsync(LED_TEST_LEVEL, 0, 0)
    End Sub
    Private Async Sub btnS3LedGreen_Click(sender As Object, e As EventArgs)
        Await SendLedTestAsync(0, LED_TEST_LEVEL, 0)
    End Sub
    Private Async Sub btnS3LedBlue_Click(sender As Object, e As EventArgs)
        Await SendLedTestAsync(0, 0, LED_TEST_LEVEL)
    End Sub
    Private Async Sub btnS3LedRestore_Click(sender As Object, e As EventArgs)
        If _isConnected AndAlso IsS3Board Then
            Try
                SetS3Reply("", False)
                Await SendCommand(LED_RESTORE_COMMAND, True)
            Catch ex As Exception
                AppendLog("LED restore error: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Silently does nothing unless connected to an S3 board, like the restore handler.
    ''' </summary>
    Private Async Function SendLedTestAsync(r As Integer, g As Integer, b As Integer) As Task
        If _isConnected AndAlso IsS3Board Then
            Try
                SetS3Reply("", False)
                Await SendCommand(String.Format("LED:SET:{0},{1},{2}", r, g, b), True)
            Catch ex As Exception
                AppendLog("LED test error: " & ex.Message)
            End Try
        End If
    End Function


#End Region

End Class
End Namespace
