' Stand-in for NAudio's AudioFileReader: that class ships in the "NAudio" package, whose
' NAudio.WinForms dependency no registry here serves, while NAudio.Core, .Wasapi and .WinMM are.
' It reads a WAV file as 32-bit float samples and applies a volume, the part the Keyer's voice
' memories use (play a recorded slot, and a monitor copy at its own volume).
Imports NAudio.Wave.SampleProviders

Namespace NAudio.Wave
Public Class AudioFileReader
    Inherits WaveStream
    Implements ISampleProvider

    Private ReadOnly _reader As WaveFileReader
    Private ReadOnly _volume As VolumeSampleProvider
    Private ReadOnly _floatWave As IWaveProvider

    Public Sub New(fileName As String)
        _reader = New WaveFileReader(fileName)
        _volume = New VolumeSampleProvider(_reader.ToSampleProvider())
        _floatWave = New SampleToWaveProvider(_volume)
    End Sub

    ''' <summary>1.0 is the file's own level.</summary>
    Public Property Volume As Single
        Get
            Return _volume.Volume
        End Get
        Set(value As Single)
            _volume.Volume = value
        End Set
    End Property

    Public Overrides ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return _volume.WaveFormat
        End Get
    End Property

    ''' <summary>Lengths and positions count float bytes, as the samples come out.</summary>
    Public Overrides ReadOnly Property Length As Long
        Get
            Return _reader.SampleCount * _reader.WaveFormat.Channels * 4
        End Get
    End Property

    Public Overrides Property Position As Long
        Get
            Return _reader.Position \ _reader.WaveFormat.BlockAlign * _reader.WaveFormat.Channels * 4
        End Get
        Set(value As Long)
            _reader.Position = value \ (_reader.WaveFormat.Channels * 4) * _reader.WaveFormat.BlockAlign
        End Set
    End Property

    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        Return _floatWave.Read(buffer, offset, count)
    End Function

    Public Overloads Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        Return _volume.Read(buffer, offset, count)
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _reader.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
