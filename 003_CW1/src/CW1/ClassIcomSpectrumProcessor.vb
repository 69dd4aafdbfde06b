Namespace CW1
''' <summary>
''' Turns an Icom's scope data frames (27 00) into sweeps. Division 1 carries the header (mode,
''' two BCD frequencies, out-of-range flag) and, over LAN, the points too; over USB the points
''' follow in divisions 2 to the last. A sweep is raised when its last division has arrived.
''' </summary>
Public Class ClassIcomSpectrumProcessor

    Public Event SweepCompleted(sweep As ClassSpectrumSweep)

    Private _sweep As ClassSpectrumSweep
    Private ReadOnly _points As New List(Of Byte)
    Private _lastDivision As Integer

    ''' <summary>Five BCD bytes, lowest digits first; an F in the top digit marks a negative value.</summary>
    Public Shared Function DecodeBcdFrequency(data As Byte(), offset As Integer) As Long
        Dim value As Long = 0
        Dim negative = (data(offset + 4) >> 4) = &HF
        For i = 4 To 0 Step -1
            Dim b = data(offset + i)
            Dim high = If(i = 4 AndAlso negative, 0, b >> 4)
            value = value * 100 + high * 10 + (b And &HF)
        Next
        Return If(negative, -value, value)
    End Function

    Public Shared Function EncodeBcdFrequency(hz As Long) As Byte()
        Dim result(4) As Byte
        Dim rest = Math.Abs(hz)
        For i = 0 To 4
            Dim pair = CInt(rest Mod 100)
            result(i) = CByte(((pair \ 10) << 4) Or (pair Mod 10))
            rest \= 100
        Next
        Return result
    End Function

    Private Shared Function FromBcd(b As Byte) As Integer
        Return (b >> 4) * 10 + (b And &HF)
    End Function

    ''' <summary>One 27 00 frame: Data holds the receiver, the division, the division count and the payload.</summary>
    Public Sub ProcessFrame(frame As ClassIcomCivParser.CivFrame)
        Dim data = frame?.Data
        If data Is Nothing OrElse data.Length < 3 Then Return
        Dim division = FromBcd(data(1))
        Dim total = FromBcd(data(2))
        If division = 1 Then
            _sweep = Nothing
            _points.Clear()
            If data.Length < 15 OrElse data(3) > 3 OrElse data(14) <> 0 Then Return
            Dim mode = CType(data(3), ScopeMode)
            Dim first = DecodeBcdFrequency(data, 4)
            Dim second = DecodeBcdFrequency(data, 9)
            Dim lower = If(mode = ScopeMode.Center, first - second, first)
            Dim upper = If(mode = ScopeMode.Center, first + second, second)
            _sweep = New ClassSpectrumSweep With {
                .ScopeIndex = data(0), .Mode = mode, .OutOfRange = False,
                .LowerEdgeHz = lower, .UpperEdgeHz = upper,
                .CenterFrequencyHz = If(mode = ScopeMode.Center, first, (lower + upper) \ 2)}
            _points.AddRange(data.Skip(15))
        ElseIf _sweep Is Nothing OrElse division <> _lastDivision + 1 Then
            _sweep = Nothing
            Return
        Else
            _points.AddRange(data.Skip(3))
        End If
        _lastDivision = division
        If division = total Then
            Dim sweep = _sweep
            _sweep = Nothing
            sweep.WaveformData = _points.ToArray()
            sweep.Timestamp = DateTime.UtcNow
            RaiseEvent SweepCompleted(sweep)
        End If
    End Sub
End Class
End Namespace
