Imports System.Threading

Namespace CW1
''' <summary>
''' Keys the text of a <see cref="ClassWinkeySendBuffer"/> in real time: each mark and space goes
''' to <see cref="OnSegment"/> at the moment it starts, with its length in ms (a dot is 1200 / WPM).
''' A speed change (<see cref="HostWpm"/> or a buffered one) applies from the next element on.
''' </summary>
Public NotInheritable Class ClassSoftwareCwKeyer

    Private ReadOnly _buffer As ClassWinkeySendBuffer
    Private ReadOnly _work As New AutoResetEvent(False)
    Private ReadOnly _clock As Stopwatch = Stopwatch.StartNew()
    Private _thread As Thread
    Private _running As Boolean
    Private _abort As Boolean
    Private _busy As Boolean
    Private _echo As Boolean = True
    Private _hostWpm As Integer = 20

    ''' <summary>(keyDown, durationMs) of each segment, called as it starts.</summary>
    Public Property OnSegment As Action(Of Boolean, Double)
    ''' <summary>Each character as its keying starts (the WinKeyer echo).</summary>
    Public Property OnCharKeyed As Action(Of Char)
    ''' <summary>Each character once its last mark is keyed.</summary>
    Public Property OnCharacterDone As Action(Of Char)
    Public Property OnBusyChanged As Action(Of Boolean)
    ''' <summary>The gap, in dots, between two characters joined into a prosign.</summary>
    Public Property StackedJoinUnits As Double = 1.0

    Public Sub New(buffer As ClassWinkeySendBuffer)
        _buffer = buffer
    End Sub

    Public Property HostWpm As Integer
        Get
            Return Volatile.Read(_hostWpm)
        End Get
        Set(value As Integer)
            Volatile.Write(_hostWpm, Math.Max(5, Math.Min(99, value)))
        End Set
    End Property

    Public ReadOnly Property IsBusy As Boolean
        Get
            Return Volatile.Read(_busy)
        End Get
    End Property

    ''' <summary>Switches the <see cref="OnCharKeyed"/> echo on or off.</summary>
    Public Sub SetSerialEcho(enabled As Boolean)
        _echo = enabled
    End Sub

    Public Sub Start()
        If _running Then Exit Sub
        _running = True
        _thread = New Thread(AddressOf Run) With {.IsBackground = True, .Name = "SoftwareCwKeyer"}
        _thread.Start()
    End Sub

    Public Sub [Stop]()
        _running = False
        _work.Set()
        If _thread IsNot Nothing AndAlso _thread IsNot Thread.CurrentThread Then _thread.Join(1000)
        _thread = Nothing
    End Sub

    ''' <summary>Ends the keying at the next segment edge; the buffer is left to its owner.</summary>
    Public Sub Abort()
        _abort = True
        _work.Set()
    End Sub

    ''' <summary>New text waits in the buffer.</summary>
    Public Sub SignalWork()
        _work.Set()
    End Sub

    Private Sub Run()
        Dim entry As New ClassWinkeySendBuffer.Entry()
        While _running
            _work.WaitOne(50)
            _abort = False
            Dim nextAt As Double = _clock.Elapsed.TotalMilliseconds
            Dim pendingGap As Double = 0
            While _running AndAlso Not _abort AndAlso _buffer.TryLockNext(entry)
                SetBusy(True)
                If entry.Kind = ClassWinkeySendBuffer.EntryKind.SpeedSet Then
                    HostWpm = entry.Wpm
                    Continue While
                End If
                Dim dotMs As Double = 1200.0 / HostWpm
                Dim c As Char = entry.Ch
                If c = ChrW(1) Then
                    If pendingGap > 0 Then pendingGap = StackedJoinUnits * dotMs
                    Continue While
                End If
                If Char.IsWhiteSpace(c) Then
                    pendingGap = Math.Max(pendingGap, 3 * dotMs) + 4 * dotMs
                    ' A space goes out as the word gap, and is echoed and reported like any character.
                    If _echo Then OnCharKeyed?.Invoke(" "c)
                    OnCharacterDone?.Invoke(" "c)
                    Continue While
                End If
                Dim pattern As String = ClassCwMorseCode.PatternForChar(c.ToString())
                If pattern = "" Then Continue While
                If pendingGap > 0 Then nextAt = Emit(False, pendingGap, nextAt)
                If _echo Then OnCharKeyed?.Invoke(c)
                For i As Integer = 0 To pattern.Length - 1
                    If _abort OrElse Not _running Then Exit For
                    dotMs = 1200.0 / HostWpm
                    If i > 0 Then nextAt = Emit(False, dotMs, nextAt)
                    nextAt = Emit(True, If(pattern(i) = "-"c, 3, 1) * dotMs, nextAt)
                Next
                If _abort OrElse Not _running Then Exit While
                OnCharacterDone?.Invoke(c)
                pendingGap = 3 * (1200.0 / HostWpm)
            End While
            ' The last gap closes the text before the keyer reports idle.
            If pendingGap > 0 AndAlso Not _abort AndAlso _running Then nextAt = Emit(False, pendingGap, nextAt)
            WaitUntil(nextAt)
            If Not _buffer.HasPending OrElse _abort Then SetBusy(False)
        End While
        SetBusy(False)
    End Sub

    ''' <summary>Waits for the segment's start, hands it on and returns its end.</summary>
    Private Function Emit(keyDown As Boolean, durationMs As Double, startAt As Double) As Double
        WaitUntil(startAt)
        If _abort OrElse Not _running Then Return startAt
        OnSegment?.Invoke(keyDown, durationMs)
        Return startAt + durationMs
    End Function

    Private Sub WaitUntil(atMs As Double)
        Do
            Dim remaining As Double = atMs - _clock.Elapsed.TotalMilliseconds
            If remaining <= 0 OrElse _abort OrElse Not _running Then Exit Sub
            Thread.Sleep(CInt(Math.Min(Math.Ceiling(remaining), 5)))
        Loop
    End Sub

    Private Sub SetBusy(busy As Boolean)
        If Volatile.Read(_busy) = busy Then Exit Sub
        Volatile.Write(_busy, busy)
        OnBusyChanged?.Invoke(busy)
    End Sub

End Class
End Namespace
