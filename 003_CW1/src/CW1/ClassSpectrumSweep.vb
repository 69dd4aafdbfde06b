' Holds one spectrum-scope sweep as plain settable values: the scope index, mode, frequency window
' in hertz, an out-of-range flag, waveform bytes and a timestamp, with no validation or
' cross-checks between them.
Namespace CW1
Public Class ClassSpectrumSweep

    '-----------------------------
    '----    Public Members:  ----
    '-----------------------------

    Public Property ScopeIndex() As Integer
        Get
            Return _ScopeIndex
        End Get
        Set(Value As Integer)
            _ScopeIndex = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting Mode leaves the centre and edge frequencies untouched, so callers keep them
    ''' consistent.
    ''' </summary>
    Public Property Mode As ScopeMode
        Get
            Return _Mode
        End Get
        Set(Value As ScopeMode)
            _Mode = Value
        End Set
    End Property

    Public Property CenterFrequencyHz As Long
        Get
            Return _CenterFrequencyHz
        End Get
        Set(ByVal value As Long)
            _CenterFrequencyHz = value
        End Set
    End Property

    Public Property LowerEdgeHz As Long
        Get
            Return _LowerEdgeHz
        End Get
        Set(ByVal value As Long)
            _LowerEdgeHz = value
        End Set
    End Property

    Public Property UpperEdgeHz As Long
        Get
            Return _UpperEdgeHz
        End Get
        Set(ByVal value As Long)
            _UpperEdgeHz = value
        End Set
    End Property

    Public Property OutOfRange As Boolean
        Get
            Return _OutOfRange
        End Get
        Set(ByVal value As Boolean)
            _OutOfRange = value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the array reference it is given, and the getter returns that same array,
    ''' so later changes to it show through here.
    ''' </summary>
    Public Property WaveformData() As Byte()
        Get
            Return _WaveformData
        End Get
        Set(value() As Byte)
            _WaveformData = value
        End Set
    End Property

    Public Property Timestamp As Date
        Get
            Return _Timestamp
        End Get
        Set(ByVal value As Date)
            _Timestamp = value
        End Set
    End Property

    '-----------------------------
    '----    Private Members  ----
    '-----------------------------

    Private _ScopeIndex As Integer
    Private _Mode As ScopeMode
    Private _CenterFrequencyHz As Long
    Private _LowerEdgeHz As Long
    Private _UpperEdgeHz As Long
    Private _OutOfRange As Boolean
    Private _WaveformData As Byte()
    ''' <summary>
    ''' Nothing assigns this on construction, so until set it holds the default Date value.
    ''' </summary>
    Private _Timestamp As Date

End Class
End Namespace
