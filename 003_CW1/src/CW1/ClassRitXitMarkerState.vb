Option Strict On
Option Explicit On

Namespace CW1
''' <summary>
''' Tracks RIT/XIT/Split readback state (from parsed CI-V frames) and builds marker lines for the
''' main dial: RX and TX on separate lines, or one RX/TX line when they coincide.
''' </summary>
Public Class ClassRitXitMarkerState

    Public Property RitOn As Boolean
    Public Property RitHz As Integer
    Public Property XitOn As Boolean
    Public Property XitHz As Integer
    Public Property SplitOn As Boolean
    Public Property VfoBHz As Long

    ''' <summary>
    ''' Build a list of (text, Hz) markers for the dial: a single RX/TX line when RX and TX share
    ''' a frequency, and separate RX / TX lines when they differ.
    ''' </summary>
    Public Function BuildMarkers(vfoAHz As Long) As List(Of (String, Long))
        Dim marks As New List(Of (String, Long))()
        ' A zero or negative main frequency yields no markers at all.
        If vfoAHz <= 0 Then Return marks

        Dim rxHz As Long = 0
        If RitOn AndAlso RitHz <> 0 Then
            rxHz = vfoAHz + RitHz
        End If

        Dim txHz As Long = 0
        Dim hasXit As Boolean = XitOn AndAlso XitHz <> 0

        ' With split on, XIT offsets VFO B rather than VFO A. An unset VFO B (0) gives no TX
        ' marker even with XIT on.
        If SplitOn Then
            If VfoBHz > 0 Then
                txHz = VfoBHz + If(hasXit, XitHz, 0)
            End If
        ElseIf hasXit Then
            txHz = vfoAHz + XitHz
        End If

        ' Example: VFO A at 14,070,000 with RIT +500 and XIT +500 puts both at 14,070,500, giving
        ' one RX/TX marker.
        Dim rxLine As Long = If(rxHz > 0, rxHz, vfoAHz)

        If txHz > 0 AndAlso txHz = rxLine Then
            marks.Add(("RX/TX", txHz))
        Else
            If rxHz > 0 Then marks.Add(("RX", rxHz))
            If txHz > 0 Then marks.Add(("TX", txHz))
        End If
        Return marks
    End Function

    ''' <summary>Text for the main VFO row: "RX" when a TX marker is shown but no RX marker, otherwise empty.</summary>
    Public Shared Function DialLineLabel(markers As List(Of (String, Long))) As String
        If markers Is Nothing Then Return ""
        ' These match the exact labels BuildMarkers emits, so renaming one there breaks this.
        Dim hasTx As Boolean = markers.Any(Function(m) m.Item1 = "TX")
        Dim hasRx As Boolean = markers.Any(Function(m) m.Item1 = "RX" OrElse m.Item1 = "RX/TX")
        Return If(hasTx AndAlso Not hasRx, "RX", "")
    End Function

End Class
End Namespace
