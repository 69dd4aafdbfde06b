Option Strict On
Option Explicit On

Namespace CW1

    ''' <summary>A competing caller in a pile-up.</summary>
    Public Structure ArenaPileCaller
        Public Amplitude As Double
        Public OffsetHz As Integer
        ''' <summary>Start/end times (ms) of this pile caller.</summary>
        Public StartMs As Double
        Public EndMs As Double
        ''' <summary>Number of repeats. Defaults to 1 (no repeat).</summary>
        Public Repeats As Integer
        ''' <summary>
        ''' Default-initialized values, such as array elements, get Repeats 0; only this constructor
        ''' defaults it to 1.
        ''' </summary>
        Public Sub New(amplitude As Double, offsetHz As Integer, startMs As Double, endMs As Double, Optional repeats As Integer = 1)
            Me.Amplitude = amplitude
            Me.OffsetHz = offsetHz
            Me.StartMs = startMs
            Me.EndMs = endMs
            Me.Repeats = repeats
        End Sub
    End Structure

    ''' <summary>A single caller heard on the band.</summary>
    Public Class ArenaBandUserCall
        Public Property Callsign As String = ""
        Public Property Amplitude As Double
        Public Property OffsetHz As Integer
        Public Property StartedUtc As Date
        Public Property EndedUtc As Date
        Public Property PartialCall As String ' Partial call of this caller (may be empty).
        ''' <summary>
        ''' Continuations run asynchronously, so completing this decision never runs awaiting code
        ''' inline. It completes only once; a second SetResult throws.
        ''' </summary>
        Public ReadOnly Decision As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
    End Class

End Namespace
