' Builds and runs an 8th-order low-pass from four cascaded biquads, with one immutable coefficient
' Design per (bandwidth, sample rate) pair shared by all filters through a concurrent cache. Each
' RxLowPass instance holds only its own section history and a reference to its current Design, so
' switching bandwidth swaps coefficients without touching that history. The static Gain evaluates
' the same Design analytically, so a display reading Gain matches what Process applies.
Imports System.Numerics
Imports System.Collections.Concurrent

Namespace CW1
Friend NotInheritable Class RxLowPass
    ' 8th-order low-pass as four biquad sections, designed by bilinear
    ' transform with a prewarped edge.
    Public Const Order As Integer = 8
    Public Const StopbandDb As Double = 60
    Private Const Sections As Integer = 4

    ' Designs are pure functions of (bandwidth, rate) and immutable - one
    ' shared set of coefficient arrays per key.
    Private NotInheritable Class Design
        Public ReadOnly Numerator0(Sections - 1), Numerator1(Sections - 1), Numerator2(Sections - 1),
            Denominator1(Sections - 1), Denominator2(Sections - 1) As Double
        Public ReadOnly BandwidthHz, SampleRate As Integer

        Public Sub New(bandwidth As Integer, rate As Integer)
            Me.BandwidthHz = bandwidth
            Me.SampleRate = rate

            ' analog prototype poles, scaled to the prewarped stopband edge
            Dim eps = 1.0 / Math.Sqrt((10.0 ^ (StopbandDb / 10.0)) - 1.0)
            Dim v = Asinh(1.0 / eps) / 8.0
            Dim k = 2.0 * rate
            ' Clamping the edge below 0.45 of the rate keeps the tangent argument under pi/2; at
            ' 8000 Hz any wider edge becomes 3600 Hz.
            Dim edgeHz = Math.Min(StopbandEdgeHz(bandwidth), 0.45 * rate)
            Dim wCorner = k * Math.Tan(Math.PI * edgeHz / rate)
            Dim dc As Double = 1

            ' Each pass handles one conjugate pole pair; phi steps through the first four of the
            ' eight prototype angles.
            For i = 0 To Sections - 1
                Dim phi = Math.PI * (2 * (i + 1) - 1) / (2.0 * Order)
                ' The pole is the reciprocal of a Chebyshev-style prototype pole, scaled by the
                ' prewarped corner.
                Dim pole As Complex = Complex.Reciprocal(New Complex(-Math.Sinh(v) * Math.Sin(phi), Math.Cosh(v) * Math.Cos(phi))) * wCorner
                ' The numerator s² + wn² puts a transmission zero on the frequency axis at wn,
                ' which lies at or above wCorner because cos(phi) is at most one.
                Dim wn = wCorner / Math.Cos(phi)   ' zero frequency of this section
                Dim denLin = -2 * pole.Real, denConst = pole.Real * pole.Real + pole.Imaginary * pole.Imaginary, numConst = wn * wn

                ' bilinear transform of (s² + numConst) / (s² + denLin·s + denConst)
                Dim denom = k * k + denLin * k + denConst
                Numerator0(i) = (k * k + numConst) / denom : Numerator1(i) = 2.0 * (numConst - k * k) / denom : Numerator2(i) = Numerator0(i)
                Denominator1(i) = 2.0 * (denConst - k * k) / denom : Denominator2(i) = (k * k - denLin * k + denConst) / denom

                ' the overall unity-dc gain goes in the first stage
                dc *= numConst / denConst
            Next
            ' Each analog section has DC gain numConst/denConst, and the bilinear map sends s=0 to
            ' z=1, so dividing only the first section by the product gives the whole chain unity
            ' gain at DC.
            Numerator0(0) /= dc : Numerator1(0) /= dc : Numerator2(0) /= dc
        End Sub

        Public Function Gain(freqHz As Double) As Double
            Dim w = 2.0 * Math.PI * freqHz / SampleRate
            ' z here stands for z^-1 on the unit circle, matching the Numerator1/Denominator1
            ' terms that multiply the one-sample-delayed values in Process.
            Dim z As Complex = New Complex(Math.Cos(w), -Math.Sin(w))
            Dim z2 As Complex = z * z
            Dim h As Complex = Complex.One
            For i = 0 To Sections - 1
                h *= (Numerator0(i) + Numerator1(i) * z + Numerator2(i) * z2) / (1.0 + Denominator1(i) * z + Denominator2(i) * z2)
            Next
            Return h.Magnitude
        End Function
    End Class

    Private Shared ReadOnly _designs As New ConcurrentDictionary(Of Long, Design)
    Private Shared Function DesignFor(bandwidthHz As Integer, sampleRate As Integer) As Design
        ' Key example: 48000 Hz and 500 Hz give 4800000500; GetOrAdd lets concurrent callers end
        ' up sharing one Design.
        Return _designs.GetOrAdd(CLng(sampleRate) * 100000 + bandwidthHz,
                       Function(key) New Design(bandwidthHz, sampleRate))
    End Function

    ''' <summary>
    ''' Computed once from StopbandDb and Order; StopbandEdgeHz scales half the bandwidth by it.
    ''' </summary>
    Public Shared ReadOnly EdgeRatio As Double = Math.Cosh(Acosh(Math.Sqrt((10 ^ (StopbandDb / 10.0) - 1.0) / (10 ^ 0.6 - 1.0))) / Order)

    ' Math.Asinh and Math.Acosh (net48 has neither).
    Private Shared Function Asinh(x As Double) As Double
        Return Math.Log(x + Math.Sqrt(x * x + 1.0))
    End Function

    Private Shared Function Acosh(x As Double) As Double
        Return Math.Log(x + Math.Sqrt(x * x - 1.0))
    End Function

    ' stopband edge = half the bandwidth * EdgeRatio
    Public Shared Function StopbandEdgeHz(bandwidthHz As Integer) As Double
        ' For a 500 Hz bandwidth this returns 250 times EdgeRatio.
        Return (bandwidthHz / 2.0) * EdgeRatio
    End Function

    ' Analytic magnitude |H(freqHz)| for the spectrum displays
    Public Shared Function Gain(freqHz As Double, bandwidthHz As Integer,
                                Optional sampleRate As Integer = 44100) As Double
        Return DesignFor(bandwidthHz, sampleRate).Gain(freqHz)
    End Function

    Private _d As Design
    Private ReadOnly _x1(Sections - 1), _x2(Sections - 1), _y1(Sections - 1), _y2(Sections - 1) As Double

    Public Sub New(bandwidthHz As Integer, sampleRate As Integer)
        _d = DesignFor(bandwidthHz, sampleRate)
    End Sub

    Public ReadOnly Property BandwidthHz As Integer
        Get
            Return _d.BandwidthHz
        End Get
    End Property

    Public Sub SetBandwidth(bandwidthHz As Integer)
        ' Same bandwidth keeps the current Design; a change keeps the section history, so the
        ' output continues without a reset.
        If bandwidthHz <> _d.BandwidthHz Then _d = DesignFor(bandwidthHz, _d.SampleRate)
    End Sub

    Public Sub Reset()
        Array.Clear(_x1, 0, Sections) : Array.Clear(_x2, 0, Sections)
        Array.Clear(_y1, 0, Sections) : Array.Clear(_y2, 0, Sections)
    End Sub

    Public Function Process(x As Double) As Double
        ' straight-line biquad chain
        Dim d = _d

        Dim w = 0
        Dim y As Double
        Do
            y = d.Numerator0(w) * x + d.Numerator1(w) * _x1(w) + d.Numerator2(w) * _x2(w) - d.Denominator1(w) * _y1(w) - d.Denominator2(w) * _y2(w)
            _x2(w) = _x1(w) : _x1(w) = x
            _y2(w) = _y1(w) : _y1(w) = y
            ' Each section's output is the next section's input; after the fourth, x holds the
            ' filtered sample.
            x = y
            w += 1
        Loop Until w > 3

        Return x
    End Function
End Class
End Namespace
