Namespace CW1
''' <summary>
''' The receiver's AGC over the band: the loudest live signal (a station at its faded level, or a
''' static crash) sets the gain so that it lands at 0.9, capped at Gmax; the bed noise is pulled
''' down with it and recovers smoothly to idle when the band is quiet again. A station silent
''' beyond the hang time no longer holds the gain down.
''' </summary>
Public Class BandAgcController
    ''' <summary>The gain at rest, with nothing sounding.</summary>
    Public ReadOnly Property Gmax As Single = 3.5F
    ''' <summary>The level the AGC aims the loudest signal at.</summary>
    Private Const TargetLevel As Single = 0.9F
    ''' <summary>The noise level the AGC keeps under a signal (noise gain × signal level).</summary>
    Private Const NoiseUnderSignal As Single = 0.175F
    ''' <summary>The noise gain's recovery time constant, in samples (0.75 s at 44.1 kHz).</summary>
    Private Const RecoverySamples As Double = 0.75 * 44100
    ''' <summary>The largest fall of the noise gain in one sample, so that no step clicks.</summary>
    Private Const MaxStepPerSample As Single = 0.0009F

    Private ReadOnly _lock As New Object()
    ' Each sounding station: its amplitude, its live fade (0..1) and whether it is silent beyond the hang.
    Private ReadOnly _stations As New Dictionary(Of Object, (Amplitude As Single, Fade As Single, Silent As Boolean))()
    Private _transient As Single

    Public Property Enabled As Boolean

    ''' <summary>A station starts sounding at the given amplitude.</summary>
    Public Sub SetSounding(key As Object, amplitude As Single)
        If key Is Nothing Then Return
        SyncLock _lock
            _stations(key) = (Math.Max(0F, amplitude), 1.0F, False)
        End SyncLock
    End Sub

    ''' <summary>The live state of a sounding station: its fade, and whether it has been silent beyond
    ''' the hang time. A station that no longer sounds is not brought back.</summary>
    Public Sub SetLive(key As Object, fade As Single, silentBeyondHang As Boolean)
        If key Is Nothing Then Return
        SyncLock _lock
            Dim s As (Amplitude As Single, Fade As Single, Silent As Boolean)
            If Not _stations.TryGetValue(key, s) Then Return
            _stations(key) = (s.Amplitude, Math.Max(0F, fade), silentBeyondHang)
        End SyncLock
    End Sub

    ''' <summary>A static crash of the given strength (0: over).</summary>
    Public Sub SetTransient(level As Single)
        SyncLock _lock
            _transient = Math.Max(0F, level)
        End SyncLock
    End Sub

    ''' <summary>A station stopped sounding.</summary>
    Public Sub ClearSounding(key As Object)
        If key Is Nothing Then Return
        SyncLock _lock
            _stations.Remove(key)
        End SyncLock
    End Sub

    ''' <summary>The run's end: every station and a crash let go, the gain back at rest.</summary>
    Public Sub Reset()
        SyncLock _lock
            _stations.Clear()
            _transient = 0F
        End SyncLock
    End Sub

    ''' <summary>The loudest live signal now.</summary>
    Private Function LiveLevel() As Single
        SyncLock _lock
            Dim loudest = _transient
            For Each s In _stations.Values
                If Not s.Silent Then loudest = Math.Max(loudest, s.Amplitude * s.Fade)
            Next
            Return loudest
        End SyncLock
    End Function

    ''' <summary>The gain for the voices: the loudest live signal at 0.9, at most Gmax.</summary>
    Public Function TargetGain() As Single
        If Not Enabled Then Return Gmax
        Dim level = LiveLevel()
        Return If(level <= 0F, Gmax, Math.Min(Gmax, TargetLevel / level))
    End Function

    ''' <summary>The gain the bed noise is pulled to under the loudest live signal.</summary>
    Public ReadOnly Property NoiseTargetGain As Single
        Get
            If Not Enabled Then Return Gmax
            Dim level = LiveLevel()
            Return If(level <= 0F, Gmax, Math.Min(Gmax, NoiseUnderSignal / level))
        End Get
    End Property

    ''' <summary>Moves the running noise gain one sample toward its target: down within the click
    ''' limit, up along the recovery time.</summary>
    Public Sub AdvanceNoiseGain(ByRef gain As Single)
        Dim target = NoiseTargetGain
        If target < gain Then
            gain = Math.Max(target, gain - MaxStepPerSample)
        Else
            gain = CSng(gain + (target - gain) / RecoverySamples)
        End If
    End Sub
End Class
End Namespace
