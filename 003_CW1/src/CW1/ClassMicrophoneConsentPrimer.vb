' Opens an audio input device briefly in the background so Windows asks for microphone access
' before the first session, then records in the general settings store that this was done. Start
' checks that stored flag and an interlocked running flag, so at most one background check runs at
' a time. The task runs PrimeOnce, which picks a device, captures for HoldOpenMs, then disposes
' the capture and the device. Errors are logged through SafeLog instead of being thrown.
Imports System.Threading
Imports NAudio.Wave
Imports NAudio.CoreAudioApi

Namespace CW1

Public NotInheritable Class ClassMicrophoneConsentPrimer
    Private Const HoldOpenMs As Integer = 1500
    ''' <summary>
    ''' 0 when idle, 1 while a check task runs.
    ''' </summary>
    Private Shared _running As Integer = 0

    Private Sub New()
    End Sub

    ''' <summary>Starts the microphone access check in the background unless it
    ''' has already completed on this system.  Cheap to call every start.</summary>
    Public Shared Sub Start(log As Action(Of String))
        If ClassGeneralSettingsStore.MicrophoneConsentPrimed Then Return
        ' Sets 1 only if the value was 0; a nonzero result means a check is already running.
        If Interlocked.CompareExchange(_running, 1, 0) <> 0 Then Return
        Task.Run(Sub()
                     Try
                         PrimeOnce(log)
                     Catch ex As Exception
                         SafeLog(log, $"Microphone access check failed: {ex.GetType().Name}: {ex.Message}")
                     Finally
                         ' Reset in Finally, so a later Start can retry whenever the stored flag
                         ' was not set.
                         Interlocked.Exchange(_running, 0)
                     End Try
                 End Sub)
    End Sub

    Private Shared Sub PrimeOnce(log As Action(Of String))
        Using enumerator As New MMDeviceEnumerator()
            Dim device As MMDevice = FindInputDevice(enumerator)
            If device Is Nothing Then
                SafeLog(log, "Microphone access check skipped: no active audio input device.")
                Return
            End If

            Dim name As String = SafeName(device)
            SafeLog(log, $"Microphone access check: opening '{name}' for {HoldOpenMs} ms so Windows asks for microphone access before the first session.")

            Dim capture As WasapiCapture = Nothing
            Dim bytes As Long = 0
            Try
                capture = New WasapiCapture(device, True, 20)
                ' The event fires on the capture thread, so the count is added and read with
                ' Interlocked.
                AddHandler capture.DataAvailable, Sub(s As Object, e As WaveInEventArgs) Interlocked.Add(bytes, e.BytesRecorded)
                capture.StartRecording()
                ' Keeps the device open long enough for the system to notice microphone use.
                Threading.Thread.Sleep(HoldOpenMs)
                capture.StopRecording()
                SafeLog(log, $"Microphone access check done on '{name}' ({Interlocked.Read(bytes)} bytes received).")
            Catch ex As Exception
                SafeLog(log, $"Microphone access check: '{name}' could not be opened ({ex.GetType().Name}: {ex.Message}).")
            Finally
                Try
                    capture?.Dispose()
                Catch
                End Try
                Try
                    device.Dispose()
                Catch
                End Try
            End Try
        End Using

        ' Also reached when opening the device failed, because that exception is caught above;
        ' skipped when no device was found.
        ClassGeneralSettingsStore.MicrophoneConsentPrimed = True
    End Sub

    ''' <summary>Prefers the default capture endpoint; if there is none, falls
    ''' back to the first active input device.</summary>
    Private Shared Function FindInputDevice(enumerator As MMDeviceEnumerator) As MMDevice
        Try
            ' If this check throws, control falls through to enumerating active devices.
            If enumerator.HasDefaultAudioEndpoint(DataFlow.Capture, Role.Console) Then
                Return enumerator.GetDefaultAudioEndpoint(DataFlow.Capture, Role.Console)
            End If
        Catch
        End Try
        Try
            For Each d As MMDevice In enumerator.EnumerateAudioEndPoints(DataFlow.Capture, DeviceState.Active)
                Return d
            Next
        Catch
        End Try
        Return Nothing
    End Function

    Private Shared Function SafeName(device As MMDevice) As String
        Try
            Return device.FriendlyName
        Catch
            Return "(unnamed input device)"
        End Try
    End Function

    Private Shared Sub SafeLog(log As Action(Of String), message As String)
        Try
            ' Logger exceptions are swallowed so they cannot abort the check or skip the
            ' running-flag reset.
            log?.Invoke(message)
        Catch
        End Try
    End Sub
End Class
End Namespace
