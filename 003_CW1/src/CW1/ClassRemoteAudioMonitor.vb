Option Strict On
Option Explicit On

Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports System.Threading
Imports System.Threading.Tasks

Namespace CW1
''' <summary>Plays the remote client's transmitted audio (TX) and received audio (RX) on a
''' chosen output device.
'''
''' Two streams, one per call direction, each with its own player and volume, but one shared
''' device. Input is PCM16; each stream buffers it in a BufferedWaveProvider that discards on
''' overflow, so a stuck player drops old audio instead of blocking.
'''
''' Concurrency: any thread can adjust volume and device while audio threads push packets;
''' each stream has its own lock. Players are stopped and disposed outside the lock.
''' </summary>
Public Class ClassRemoteAudioMonitor

    Private Class MonitorStream

        Private ReadOnly _lock As New Object()
        Private _out As WasapiOut
        Private _buffer As BufferedWaveProvider
        Private _volProvider As VolumeWaveProvider16
        Private _fmtRate As Integer
        Private _fmtChannels As Integer

        Private _deviceId As String = ""
        Private _deviceName As String = ""
        Private _enabled As Boolean = False
        Private _volume As Single = 1.0F

        Private _lastFailTick As Integer = 0
        Private _hasFailed As Boolean = False
        Private Const RetryThrottleMs As Integer = 1500

        Public ReadOnly Property IsActive As Boolean
            Get
                SyncLock _lock
                    Return _enabled AndAlso _out IsNot Nothing
                End SyncLock
            End Get
        End Property

        Public Sub SetEnabled(enabled As Boolean)
            SyncLock _lock
                If _enabled = enabled Then Return
                _enabled = enabled
                ' Enabling builds nothing; the player is created on the next Push.
                If Not enabled Then StopLocked()
            End SyncLock
        End Sub

        Public Sub SetVolume(volume As Single)
            ' Volume is clamped to 0..1. A running provider gets it straight away, and a later
            ' build starts with it.
            Dim v As Single = Math.Max(0.0F, Math.Min(1.0F, volume))
            SyncLock _lock
                _volume = v
                ' Changing the volume of a running player.
                If _volProvider IsNot Nothing Then
                    Try
                        _volProvider.Volume = v
                    Catch
                    End Try
                End If
            End SyncLock
        End Sub

        Public Sub SetDevice(deviceId As String, deviceName As String)
            ' A null id or name is stored as empty, and an empty id makes Push do nothing.
            Dim id As String = If(deviceId, "")
            Dim nm As String = If(deviceName, "")
            SyncLock _lock
                If String.Equals(id, _deviceId, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(nm, _deviceName, StringComparison.OrdinalIgnoreCase) Then Return
                _deviceId = id
                _deviceName = nm
                ' A new device gets an immediate attempt instead of waiting out the retry
                ' throttle.
                _hasFailed = False
                StopLocked() ' the existing player is bound to the old device; rebuild on the next push
            End SyncLock
        End Sub

        ' Queues PCM16 audio for playback, building the player on first use or when the format changes.
        Public Sub Push(pcm16 As Byte(), count As Integer, sampleRate As Integer, channels As Integer,
                        deviceService As ClassRemoteAudioDeviceService)

            ' Arguments are checked before taking the lock; count must not exceed the array
            ' length.
            If pcm16 Is Nothing OrElse count <= 0 OrElse count > pcm16.Length OrElse sampleRate <= 0 OrElse channels <= 0 Then Return
            SyncLock _lock
                ' At zero volume nothing is queued and no player is built. A player that is
                ' already running stays open, but its buffer is no longer fed.
                If Not _enabled OrElse String.IsNullOrEmpty(_deviceId) OrElse _volume <= 0.0F Then Return

                ' A change in sample rate or channel count rebuilds the player, because the buffer
                ' format is fixed at build time.
                If _out Is Nothing OrElse _fmtRate <> sampleRate OrElse _fmtChannels <> channels Then
                    If Not TryBuildLocked(sampleRate, channels, deviceService) Then Return
                End If
                Try
                    _buffer.AddSamples(pcm16, 0, count)
                Catch
                    ' A failed AddSamples drops the player without marking a failure, so the next
                    ' push builds a new one at once.
                    StopLocked()
                End Try
            End SyncLock
        End Sub

        Public Sub StopStream()
            SyncLock _lock
                StopLocked()
            End SyncLock
        End Sub

        ' Resolves the device and opens the player. After a failure, retries are throttled
        ' to once every RetryThrottleMs.
        Private Function TryBuildLocked(sampleRate As Integer, channels As Integer,
                                        deviceService As ClassRemoteAudioDeviceService) As Boolean
            If _out IsNot Nothing Then StopLocked()
            ' After a failure, builds are refused for RetryThrottleMs, so an unavailable device is
            ' not reopened on every packet.
            If _hasFailed AndAlso (Environment.TickCount - _lastFailTick) < RetryThrottleMs Then Return False
            Try
                Dim device = deviceService.ResolveDevice(DataFlow.Render, _deviceId, _deviceName)
                If device Is Nothing Then
                    MarkFailedLocked()
                    Return False
                End If
                Dim fmt As New WaveFormat(sampleRate, 16, channels)
                ' This holds 500 ms of audio. At 48000 Hz stereo 16-bit that is 192000 bytes/s, so
                ' 96000 bytes; data that does not fit is discarded rather than raising.
                _buffer = New BufferedWaveProvider(fmt) With {
                    .BufferDuration = TimeSpan.FromMilliseconds(500),
                    .DiscardOnBufferOverflow = True
                }
                _volProvider = New VolumeWaveProvider16(_buffer) With {.Volume = _volume}
                _out = New WasapiOut(device, AudioClientShareMode.Shared, True, 50)
                AddHandler _out.PlaybackStopped, AddressOf OnPlaybackStopped
                _out.Init(_volProvider)
                _out.Play()
                _fmtRate = sampleRate
                _fmtChannels = channels
                _hasFailed = False
                Return True
            Catch
                MarkFailedLocked()
                StopLocked()
                Return False
            End Try
        End Function

        Private Sub OnPlaybackStopped(sender As Object, e As StoppedEventArgs)
            SyncLock _lock
                ' Only a stop that carries an exception counts as a failure. A plain stop is
                ' rebuilt on the next push without delay.
                If e IsNot Nothing AndAlso e.Exception IsNot Nothing Then MarkFailedLocked()
                StopLocked()
            End SyncLock
        End Sub

        Private Sub MarkFailedLocked()
            _hasFailed = True
            _lastFailTick = Environment.TickCount
        End Sub

        ' Tears down the player. Stop() can block while a device changes state, so it runs
        ' on a pool thread instead of under the lock.
        Private Sub StopLocked()
            ' The fields are cleared first, under the lock, so a following Push sees no player and
            ' builds a new one while the old one stops on the pool thread.
            Dim output = _out
            _out = Nothing
            _volProvider = Nothing
            _buffer = Nothing
            _fmtRate = 0
            _fmtChannels = 0
            If output IsNot Nothing Then
                Task.Run(Sub()
                             Try
                                 ' The handler is removed before Stop, so the stop triggered here
                                 ' does not run OnPlaybackStopped, which would tear down whatever
                                 ' player is current by then.
                                 RemoveHandler output.PlaybackStopped, AddressOf OnPlaybackStopped
                                 output.Stop()
                                 output.Dispose()
                             Catch
                             End Try
                         End Sub)
            End If
        End Sub

    End Class

    Private ReadOnly _deviceService As New ClassRemoteAudioDeviceService()
    Private ReadOnly _tx As New MonitorStream()
    Private ReadOnly _rx As New MonitorStream()
    Private _deviceId As String = ""
    Private _deviceName As String = ""

    ' --- settings ----------------------------------------------------------------------

    Public Sub SetDevice(deviceId As String, Optional deviceName As String = "")
        _deviceId = If(deviceId, "")
        _deviceName = If(deviceName, "")
        _tx.SetDevice(_deviceId, _deviceName)
        _rx.SetDevice(_deviceId, _deviceName)
    End Sub

    Public Sub SetTxEnabled(enabled As Boolean)
        _tx.SetEnabled(enabled)
    End Sub

    Public Sub SetRxEnabled(enabled As Boolean)
        _rx.SetEnabled(enabled)
    End Sub

    Public Sub SetTxVolume(volume As Single)
        _tx.SetVolume(volume)
    End Sub

    Public Sub SetRxVolume(volume As Single)
        _rx.SetVolume(volume)
    End Sub

    Public ReadOnly Property IsTxActive As Boolean
        Get
            Return _tx.IsActive
        End Get
    End Property

    Public Sub PushTx(pcm16 As Byte(), sampleRate As Integer, channels As Integer)
        If pcm16 IsNot Nothing Then
            ' The whole array is queued, whereas PushRx takes a separate valid byte count.
            _tx.Push(pcm16, pcm16.Length, sampleRate, channels, _deviceService)
        End If
    End Sub

    Public Sub PushRx(pcm16 As Byte(), validByteCount As Integer, sampleRate As Integer, channels As Integer)
        _rx.Push(pcm16, validByteCount, sampleRate, channels, _deviceService)
    End Sub

    Public Sub StopAll()
        _tx.StopStream()
        _rx.StopStream()
    End Sub
End Class
End Namespace
