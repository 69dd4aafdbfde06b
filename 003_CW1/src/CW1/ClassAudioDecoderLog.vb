Imports System.IO
Imports System.Text

Namespace CW1
''' <summary>
''' The Audio Decoder's diagnostic log: one text file per session
''' (decoder_yyyyMMdd_HHmmss_fff.log) in the decoder's log directory, with a line for each
''' signal change, speed and threshold update and each repair or drop the decoder makes.
''' Lines are buffered and written on Flush and EndSession; outside a session nothing is kept.
''' </summary>
Public NotInheritable Class ClassAudioDecoderLog
    Private Const LogPattern As String = "decoder_*.log"
    Private ReadOnly _sync As New Object()
    Private ReadOnly _pending As New StringBuilder()
    Private _path As String
    Private _open As Boolean
    Private _startUtc As DateTime

    ''' <summary>The unit bias the decoder reads from the keying, written with each signal change.</summary>
    Public Property UnitBiasUs As Double
    ''' <summary>The share of the dot the unit bias may take.</summary>
    Public Property UnitBiasShare As Double

    Public Shared Function GetLogDirectory() As String
        Return Path.Combine(ClassAppDataPaths.GetRoot(), "Logs", "AudioDecoder")
    End Function

    ''' <summary>The file of the running or last session, or "" before the first.</summary>
    Public ReadOnly Property CurrentLogFilePath As String
        Get
            SyncLock _sync
                Return If(_path, "")
            End SyncLock
        End Get
    End Property

    Public Sub StartSession(source As String, sampleRate As Integer, frequencyHz As Double, bandwidthHz As Double)
        EndSession()
        SyncLock _sync
            _startUtc = DateTime.UtcNow
            _path = Path.Combine(GetLogDirectory(), $"decoder_{_startUtc:yyyyMMdd_HHmmss_fff}.log")
            _open = True
        End SyncLock
        Write($"SESSION source={source} rate={sampleRate} freq={frequencyHz:F0}Hz bw={bandwidthHz:F0}Hz")
    End Sub

    Public Sub EndSession()
        Dim closed As String
        SyncLock _sync
            If Not _open Then Return
            _pending.AppendLine($"{Stamp()} END")
            closed = _path
        End SyncLock
        Flush()
        SyncLock _sync
            _open = False
        End SyncLock
        ClassDebugRecordingRetention.RecordingWritten(GetLogDirectory(), LogPattern, {closed})
    End Sub

    ''' <summary>Appends the buffered lines to the session file.</summary>
    Public Sub Flush()
        SyncLock _sync
            If Not _open OrElse _pending.Length = 0 Then Return
            Try
                Directory.CreateDirectory(Path.GetDirectoryName(_path))
                File.AppendAllText(_path, _pending.ToString())
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
            _pending.Clear()
        End SyncLock
    End Sub

    Public Sub LogCaptureChunk(path As String, seconds As Double)
        Write($"CAPTURE {IO.Path.GetFileName(path)} {seconds:F1}s")
    End Sub

    Public Sub LogSignalChange(isOn As Boolean, durationUs As Double, metric As Double, bandPower As Double, noise As Double, snr As Double,
                               onThreshold As Double, offThreshold As Double, dotUs As Double, dashUs As Double)
        Write($"{If(isOn, "ON ", "OFF")} after {durationUs:F0}us metric={metric:F3} band={bandPower:F3} noise={noise:F3} snr={snr:F1} " &
              $"on={onThreshold:F3} off={offThreshold:F3} {Units(dotUs, dashUs)} bias={UnitBiasUs:F0}/{UnitBiasShare:F3}")
    End Sub

    Public Sub LogDeepKeyUp(markUs As Double, pauseUs As Double, deepBand As Double, stepLevel As Double, dotUs As Double, dashUs As Double)
        Write($"DEEPKEYUP mark={markUs:F0}us pause={pauseUs:F0}us band={deepBand:F3} step={stepLevel:F3} {Units(dotUs, dashUs)}")
    End Sub

    Public Sub LogSpeedUpdate(dotUs As Double, dashUs As Double, lowUs As Double, highUs As Double, clustersOk As Boolean)
        Write($"SPEED {Units(dotUs, dashUs)} clusters={lowUs:F0}/{highUs:F0}us ok={clustersOk}")
    End Sub

    Public Sub LogSpeedReset(oldDotUs As Double, oldDashUs As Double, dotUs As Double, dashUs As Double)
        Write($"SPEEDRESET from {Units(oldDotUs, oldDashUs)} to {Units(dotUs, dashUs)}")
    End Sub

    Public Sub LogThresholdUpdate(onThreshold As Double, offThreshold As Double, noise As Double, signal As Double, transitions As Integer)
        Write($"THRESHOLD on={onThreshold:F3} off={offThreshold:F3} noise={noise:F3} signal={signal:F3} transitions={transitions}")
    End Sub

    Public Sub LogWordGap(gapUs As Double, dotUs As Double, dashUs As Double, thresholdUs As Double, rule As String)
        Write($"WORDGAP {gapUs:F0}us >= {thresholdUs:F0}us {Units(dotUs, dashUs)} {rule}")
    End Sub

    Public Sub LogFadeGap(gapUs As Double, dotUs As Double, dashUs As Double, detail As String)
        Write($"FADEGAP {gapUs:F0}us {Units(dotUs, dashUs)} {detail}")
    End Sub

    Public Sub LogFadeRepair(detail As String, dotUs As Double, dashUs As Double)
        Write($"FADEREPAIR {detail} {Units(dotUs, dashUs)}")
    End Sub

    Public Sub LogLevelStepSplit(markUs As Double, levelMedian As Double, stepLevel As Double, dotUs As Double, dashUs As Double, detail As String)
        Write($"LEVELSTEP mark={markUs:F0}us median={levelMedian:F3} step={stepLevel:F3} {Units(dotUs, dashUs)} {detail}")
    End Sub

    Public Sub LogLoneDrop(markUs As Double, dotUs As Double, dashUs As Double, detail As String)
        Write($"LONEDROP mark={markUs:F0}us {Units(dotUs, dashUs)} {detail}")
    End Sub

    Public Sub LogNoiseLeadDrop(index As Integer, marks As Integer, dropUs As Double, dotUs As Double, dashUs As Double, detail As String)
        Write($"NOISELEAD at={index} marks={marks} dropped={dropUs:F0}us {Units(dotUs, dashUs)} {detail}")
    End Sub

    Private Shared Function Units(dotUs As Double, dashUs As Double) As String
        Return $"dot={dotUs:F0} dash={dashUs:F0}"
    End Function

    Private Function Stamp() As String
        Return $"{(DateTime.UtcNow - _startUtc).TotalSeconds,9:F3}"
    End Function

    Private Sub Write(line As String)
        SyncLock _sync
            If Not _open Then Return
            _pending.Append(Stamp()).Append(" "c).AppendLine(line)
        End SyncLock
    End Sub
End Class
End Namespace
