Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Namespace CW1
' Test-only sound sources and outputs that the DX Arena regression modules name.

''' <summary>An endless sine of amplitude 0.5, mono at 44.1 kHz.</summary>
Friend Class SineSource
    Implements ISampleProvider
    Protected ReadOnly Frequency As Double
    Protected Position As Long

    Friend Sub New(frequencyHz As Double)
        Frequency = frequencyHz
    End Sub

    Public ReadOnly Property WaveFormat As WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(44100, 1) Implements ISampleProvider.WaveFormat

    Protected Overridable Function Level(frame As Long) As Single
        Return 0.5F
    End Function

    Public Overridable Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        For i = 0 To count - 1
            buffer(offset + i) = CSng(Level(Position) * Math.Sin(2 * Math.PI * Frequency * Position / 44100))
            Position += 1
        Next
        Return count
    End Function
End Class

''' <summary>The sine keyed on and off in turns of periodFrames (2205: 50 ms on, 50 ms off).</summary>
Friend Class KeyedSineSource
    Inherits SineSource
    Private ReadOnly _periodFrames As Integer

    Friend Sub New(frequencyHz As Double, periodFrames As Integer)
        MyBase.New(frequencyHz)
        _periodFrames = periodFrames
    End Sub

    Protected Overrides Function Level(frame As Long) As Single
        Return If((frame \ _periodFrames) Mod 2 = 0, 0.5F, 0F)
    End Function
End Class

''' <summary>A sine of the given amplitude that ends after frames samples.</summary>
Friend Class FiniteSineSource
    Inherits SineSource
    Private ReadOnly _frames As Long
    Private ReadOnly _amplitude As Single

    Friend Sub New(frequencyHz As Double, frames As Long, amplitude As Single)
        MyBase.New(frequencyHz)
        _frames = frames
        _amplitude = amplitude
    End Sub

    Protected Overrides Function Level(frame As Long) As Single
        Return _amplitude
    End Function

    Public Overrides Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer
        Return MyBase.Read(buffer, offset, CInt(Math.Min(count, Math.Max(0, _frames - Position))))
    End Function
End Class

''' <summary>
''' An output whose device the test controls: it plays its provider in real time, can be made
''' to fail, and counts Play and tells whether it was disposed.
''' </summary>
Friend Class ControlledWavePlayer
    Implements IWavePlayer
    Private _provider As IWaveProvider
    Private _state As PlaybackState
    Private _run As Integer
    Friend PlayCount As Integer
    Friend Disposed As Boolean

    Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs) Implements IWavePlayer.PlaybackStopped
    Public Property Volume As Single = 1 Implements IWavePlayer.Volume

    Public ReadOnly Property PlaybackState As PlaybackState Implements IWavePlayer.PlaybackState
        Get
            Return _state
        End Get
    End Property

    Public ReadOnly Property OutputWaveFormat As WaveFormat Implements IWavePlayer.OutputWaveFormat
        Get
            Return _provider.WaveFormat
        End Get
    End Property

    Public Sub Init(provider As IWaveProvider) Implements IWavePlayer.Init
        _provider = provider
    End Sub

    ''' <summary>Reads the provider 10 ms at a time, in real time, until it ends.</summary>
    Public Sub Play() Implements IWavePlayer.Play
        PlayCount += 1
        _state = PlaybackState.Playing
        Dim run = Threading.Interlocked.Increment(_run)
        Task.Run(Async Function()
                     Dim block(Math.Max(1, _provider.WaveFormat.AverageBytesPerSecond \ 100) - 1) As Byte
                     While _state = PlaybackState.Playing AndAlso _run = run
                         If _provider.Read(block, 0, block.Length) = 0 Then
                             Finish(Nothing)
                             Exit While
                         End If
                         Await Task.Delay(10)
                     End While
                 End Function)
    End Sub

    Public Sub Pause() Implements IWavePlayer.Pause
        _state = PlaybackState.Paused
    End Sub

    Public Sub [Stop]() Implements IWavePlayer.Stop
        Finish(Nothing)
    End Sub

    ''' <summary>Fails as a lost device does: playback stops with an error.</summary>
    Friend Sub FailPlayback()
        Finish(New IOException("The audio device was lost."))
    End Sub

    Private Sub Finish(ex As Exception)
        If _state = PlaybackState.Stopped Then Return
        _state = PlaybackState.Stopped
        RaiseEvent PlaybackStopped(Me, New StoppedEventArgs(ex))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _state = PlaybackState.Stopped
        Disposed = True
    End Sub
End Class

''' <summary>An output that takes its whole provider as 16-bit samples at once and then stops.</summary>
Friend Class CapturingPlayer
    Implements IWavePlayer
    Private _provider As IWaveProvider
    Friend Pcm As Short() = Array.Empty(Of Short)()
    Friend InitCalls As Integer
    Friend FirstRead As Integer = -1
    Friend FormatText As String = ""
    Friend [Error] As String = ""

    Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs) Implements IWavePlayer.PlaybackStopped
    Public Property Volume As Single = 1 Implements IWavePlayer.Volume
    Public ReadOnly Property PlaybackState As PlaybackState Implements IWavePlayer.PlaybackState

    Public ReadOnly Property OutputWaveFormat As WaveFormat Implements IWavePlayer.OutputWaveFormat
        Get
            Return _provider.WaveFormat
        End Get
    End Property

    Public Sub Init(provider As IWaveProvider) Implements IWavePlayer.Init
        InitCalls += 1
        _provider = provider
        FormatText = provider.WaveFormat.ToString()
    End Sub

    Public Sub Play() Implements IWavePlayer.Play
        Dim samples As New List(Of Short)
        Try
            Dim source As IWaveProvider = If(_provider.WaveFormat.Encoding = WaveFormatEncoding.Pcm AndAlso _provider.WaveFormat.BitsPerSample = 16,
                                             _provider, New SampleToWaveProvider16(_provider.ToSampleProvider()))
            Dim block(8191) As Byte
            Dim read = source.Read(block, 0, block.Length)
            FirstRead = read
            While read > 0
                For i = 0 To read \ 2 - 1
                    samples.Add(BitConverter.ToInt16(block, i * 2))
                Next
                read = source.Read(block, 0, block.Length)
            End While
        Catch ex As Exception
            [Error] = ex.Message
        End Try
        Pcm = samples.ToArray()
        Task.Run(Sub() RaiseEvent PlaybackStopped(Me, New StoppedEventArgs()))
    End Sub

    Public Sub Pause() Implements IWavePlayer.Pause
    End Sub

    Public Sub [Stop]() Implements IWavePlayer.Stop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
End Namespace
