Namespace CW1
''' <summary>
''' Pure translator from Elecraft K4 pan packets / CAT lines into the app's
''' spectrum model. No radio I/O, no UI, no timers — the connection service
''' feeds it raw bytes and text and subscribes to the events it raises. That
''' keeps the protocol ground truth in one testable place.
''' </summary>
Public Class ClassK4SpectrumProcessor

    ' ----- Protocol constants -----

    ' Nominal number of sweep points; bins are streamed whole as received.
    Public Const K4SweepPointsHint As Integer = 512

    ' Incoming pan packets: the first 27 bytes of payload are a header, then the bins.
    Public Const PanHeaderSize As Integer = 27
    ' K4 pan amplitudes are bytes with max 255.
    Public Const K4DbmOffset As Integer = 146
    ' Display scaling constants.
    Public Const K4MaxAmplitude As Integer = 255
    Public Const K4DisplayMaxAmplitude As Integer = 200
    Public Const K4DisplayRangeDb As Integer = 40
    Public Const K4DisplayFloorMarginDb As Integer = 10

    ''' <summary>
    ''' A value of 0 means nothing has been emitted yet; it lies below the 10000 Hz minimum, so the
    ''' first valid report always raises VfoChanged.
    ''' </summary>
    Private _lastEmittedVfoHz As Long = 0
    Private _subRxDropLogged As Boolean = False
    Private _firstSweepLogged As Boolean = False

    ' ----- Events (raised on the service's caller thread; subscribers must
    '        marshal to the UI thread themselves) -----

    Public Event SweepCompleted(ByVal sweep As ClassSpectrumSweep)
    Public Event VfoChanged(ByVal frequencyHz As Long)
    Public Event Diagnostic(ByVal text As String)

    ''' <summary>
    ''' After Reset the one-time diagnostics fire again, and the next VFO report is raised even if
    ''' its frequency is unchanged.
    ''' </summary>
    Public Sub Reset()
        _lastEmittedVfoHz = 0
        _subRxDropLogged = False
        _firstSweepLogged = False
    End Sub

    ''' <summary>
    ''' Decode one pan packet payload. Returns when the packet is dropped
    ''' (wrong type, sub-RX, or implausible header).
    ''' </summary>
    Public Sub ProcessPanPacket(ByVal payload As Byte())
        ' Requiring at least one byte past the 27-byte header keeps every header read in range and
        ' leaves at least one bin, so the bins array is never empty.
        If payload Is Nothing OrElse payload.Length < PanHeaderSize + 1 Then Return
        If payload(0) <> 2 Then Return   ' only PAN (type 2) is handled

        ' Sub-RX PAN stream drops here in v1.
        If payload(4) <> 0 Then
            ' The sub-RX notice is raised only once until Reset.
            If Not _subRxDropLogged Then
                _subRxDropLogged = True
                RaiseEvent Diagnostic("K4 sub-RX PAN stream present — ignored (main RX only in v1).")
            End If
            Return
        End If

        ' Offset 11 = center freq (Int64), offset 19 = rate_khz (Int32).
        Dim centerHz As Long = BitConverter.ToInt64(payload, 11)
        Dim rateKhz As Integer = BitConverter.ToInt32(payload, 19)

        ' Offset 23 = level as Int32 × 10, converted here to dB for the log line.
        Dim noiseFloorDb As Double = BitConverter.ToInt32(payload, 23) / 10.0

        ' Implausible header = layout misunderstanding — drop it.
        If centerHz < 10000L OrElse centerHz > 1000000000L _
           OrElse rateKhz <= 0 OrElse rateKhz > 100000 Then
            RaiseEvent Diagnostic( _
                String.Format("K4 PAN header implausible (center={0} Hz, rate={1}) — packet dropped; layout needs grounding (plan §10).", centerHz, rateKhz))
            Return
        End If

        ' For example, a 539-byte payload yields 512 bins.
        Dim binCount As Integer = payload.Length - PanHeaderSize
        Dim bins(binCount - 1) As Byte
        Buffer.BlockCopy(payload, PanHeaderSize, bins, 0, binCount)

        ' Edges span the full rate, centered on the center frequency.
        Dim halfTotalHz As Long = CType(rateKhz * 1000L, Long) \ 2
        If Not _firstSweepLogged Then
            _firstSweepLogged = True
            RaiseEvent Diagnostic( _
                String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                    "K4 PAN stream up: center {0:0.000} MHz, tier span {1} kHz, {2} bins, noise floor {3:0.0} dB.", _
                    centerHz / 1000000.0, rateKhz, binCount, noiseFloorDb))
        End If
        ' For example, a 50 kHz rate gives edges 25000 Hz either side of the center.
        Dim sweep As New ClassSpectrumSweep With {
            .ScopeIndex = 0,
            .Mode = ScopeMode.Fixed,
            .OutOfRange = False,
            .CenterFrequencyHz = centerHz,
            .LowerEdgeHz = centerHz - halfTotalHz,
            .UpperEdgeHz = centerHz + halfTotalHz,
            .WaveformData = bins,
            .Timestamp = DateTime.UtcNow
            }
        RaiseEvent SweepCompleted(sweep)
    End Sub

    ''' <summary>
    ''' Median bin amplitude as a pseudo-floor: most of the band is noise, so
    ''' the median sits just above the noise floor. NOT a dB value.
    ''' </summary>
    Public Shared Function MedianBinByte(ByVal bins As Byte()) As Integer
        If bins Is Nothing OrElse bins.Length = 0 Then Return 0
        ' The array has indices 0 to 255, one slot for every possible byte value.
        Dim hist(K4MaxAmplitude) As Integer
        For Each v As Byte In bins
            hist(CInt(v)) += 1
        Next
        ' The "noise floor" here is the per-sweep median — the level most bins sit at.
        Dim midpoint As Integer = bins.Length \ 2
        Dim runningTotal As Integer = 0
        For i As Integer = 0 To K4MaxAmplitude
            runningTotal += hist(i)
            ' The strict comparison picks the element at sorted index Length \ 2. With 5 bins that
            ' is the middle one. With 4 bins it is the upper of the two middle values.
            If runningTotal > midpoint Then
                Return i
            End If
        Next
        Return K4MaxAmplitude
    End Function

    ''' <summary>
    ''' Stretch K4 bin amplitudes onto the display's byte range so the display
    ''' shows roughly K4DisplayRangeDb of dynamic range above the display floor,
    ''' which sits K4DisplayFloorMarginDb below the given floor byte.
    ''' </summary>
    Public Shared Function ScaleBinsForDisplay(ByVal bins As Byte(), ByVal floorByte As Double) As Byte()
        If bins Is Nothing Then Return Array.Empty(Of Byte)()
        Dim suppressFloor As Double = floorByte - K4DisplayFloorMarginDb
        ' The multiplier is K4DisplayMaxAmplitude / K4DisplayRangeDb = 5.0.
        Dim stretch As Double = K4DisplayMaxAmplitude / K4DisplayRangeDb
        Dim scaled(bins.Length - 1) As Byte
        For i As Integer = 0 To bins.Length - 1
            ' For example, with floorByte 100 the suppress floor is 90. A bin of 110 maps to 100,
            ' a bin of 130 or more clamps to 200, and a bin of 90 or less maps to 0.
            Dim v As Double = (CInt(bins(i)) - suppressFloor) * stretch
            If v <= 0 Then
                scaled(i) = 0
            ElseIf v >= K4DisplayMaxAmplitude Then
                scaled(i) = K4DisplayMaxAmplitude
            Else
                ' CByte rounds to the nearest integer rather than truncating. v is strictly
                ' between 0 and 200 here, so it always fits in a byte.
                scaled(i) = CByte(v)
            End If
        Next
        Return scaled
    End Function

    ''' <summary>
    ''' Act on one CAT line received from the K4. Only VFO reports (FA/IF)
    ''' are consumed in v1; everything else is ignored outright.
    ''' </summary>
    Public Sub ProcessCatLine(ByVal line As String)
        If String.IsNullOrEmpty(line) Then Return
        ' FA: 'FA' + 11 digits. IF (status report): 'IF' followed by freq,
        ' again 11 digits at a fixed offset.
        Dim freqField As String = Nothing
        ' A length of at least 13 guarantees that Substring(2, 11) stays in range.
        If line.StartsWith("FA", StringComparison.Ordinal) AndAlso line.Length >= 13 Then
            freqField = line.Substring(2, 11)
        ElseIf line.StartsWith("IF", StringComparison.Ordinal) AndAlso line.Length >= 13 Then
            freqField = line.Substring(2, 11)
        End If
        If freqField IsNot Nothing Then
            Dim hz As Long
            If Long.TryParse(freqField, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, hz) Then
                ' Repeated reports of the same frequency are suppressed, and values outside the
                ' pan header's plausible range are dropped.
                If hz >= 10000L AndAlso hz <= 1000000000L AndAlso hz <> _lastEmittedVfoHz Then
                    _lastEmittedVfoHz = hz
                    RaiseEvent VfoChanged(hz)
                End If
            End If
        End If
    End Sub
End Class
End Namespace
