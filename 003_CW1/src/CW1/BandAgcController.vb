Namespace CW1
''' <summary>
''' The receiver's AGC over the band: the loudest station that sounds sets the gain, so a strong
''' signal pulls the bed noise down; when it ends the noise gain rises smoothly back to idle
''' (Gmax). A station that fades keeps the gain it set through the hang.
''' </summary>
Public Class BandAgcController
    ''' <summary>The gain at rest, with no station sounding.</summary>
    Public ReadOnly Property Gmax As Single = 1.0F
    ''' <summary>The level the AGC aims the loudest station at.</summary>
    Private Const TargetLevel As Single = 0.2F
    ''' <summary>Recovery of the noise gain toward its target, per sample (about 0.25 s e-time at 44.1 kHz).</summary>
    Private Const RecoveryPerSample As Double = 1.0 / (0.25 * 44100)
    ''' <summary>The largest change of the noise gain in one sample, so that no step clicks.</summary>
    Private Const MaxStepPerSample As Single = 0.0009F

    Private ReadOnly _lock As New Object()
    Private ReadOnly _levels As New Dictionary(Of Object, Single)()
    Private ReadOnly _held As New Dictionary(Of Object, Single)()

    Public Property Enabled As Boolean

    ''' <summary>A station sounds (or its level changes) at the given amplitude.</summary>
    Public Sub SetSounding(key As Object, amplitude As Single)
        If key Is Nothing Then Return
        SyncLock _lock
            _levels(key) = Math.Max(0F, amplitude)
            _held.Remove(key)
        End SyncLock
    End Sub

    ''' <summary>The live level of a station: a fade lowers it, but during the hang (a key-up
    ''' inside an over) the gain keeps the peak the station set.</summary>
    Public Sub SetLive(key As Object, amplitude As Single, hang As Boolean)
        If key Is Nothing Then Return
        SyncLock _lock
            Dim peak As Single
            If hang Then
                If Not _held.TryGetValue(key, peak) Then _levels.TryGetValue(key, peak)
                _held(key) = peak
                _levels(key) = Math.Max(peak, amplitude)
            Else
                _held.Remove(key)
                _levels(key) = Math.Max(0F, amplitude)
            End If
        End SyncLock
    End Sub

    ''' <summary>A station stopped sounding.</summary>
    Public Sub ClearSounding(key As Object)
        If key Is Nothing Then Return
        SyncLock _lock
            _levels.Remove(key)
            _held.Remove(key)
        End SyncLock
    End Sub

    ''' <summary>Back to idle: no station, the gain at Gmax.</summary>
    Public Sub Reset()
        SyncLock _lock
            _levels.Clear()
            _held.Clear()
        End SyncLock
    End Sub

    ''' <summary>The gain the loudest sounding station asks for (Gmax when none or when off).</summary>
    Public Function TargetGain() As Single
        If Not Enabled Then Return Gmax
        Dim loudest As Single = 0
        SyncLock _lock
            For Each level In _levels.Values
                loudest = Math.Max(loudest, level)
            Next
        End SyncLock
        If loudest <= TargetLevel Then Return Gmax
        Return Math.Min(Gmax, TargetLevel / loudest)
    End Function

    ''' <summary>The gain the bed noise is pulled to.</summary>
    Public ReadOnly Property NoiseTargetGain As Single
        Get
            Return TargetGain()
        End Get
    End Property

    ''' <summary>Moves the running noise gain one sample toward its target: down at once (within the
    ''' click limit), up with the recovery time.</summary>
    Public Sub AdvanceNoiseGain(ByRef gain As Single)
        Dim target = NoiseTargetGain
        Dim delta As Double
        If target < gain Then
            delta = Math.Max(-MaxStepPerSample, target - gain)
        Else
            delta = Math.Min(MaxStepPerSample, (target - gain) * RecoveryPerSample)
        End If
        gain = CSng(gain + delta)
    End Sub
End Class
End Namespace
