Imports System.Text

Namespace CW1

''' <summary>
''' Deserialized ACOM 2000A message, either a frame or an <u>unsolicited byte</u>
''' of one of the LED ranges.
''' </summary>
Public NotInheritable Class Acom2000AMessage

    ''' <summary>
    ''' These non-null defaults mean LED messages show an empty Command and Parameters rather than
    ''' Nothing, so IsFrame can read Parameters.Length safely.
    ''' </summary>
    Public Sub New()
        Command = ""
        Parameters = Array.Empty(Of Byte)()
    End Sub

    ''' <summary>Frame or unsolicited byte.</summary>
    Public Property Kind As Acom2000AMessageKind

    ''' <summary>Destination address, meaningful for frames only.</summary>
    Public Property Destination As Integer

    ''' <summary>Source address, meaningful for frames only.</summary>
    Public Property Source As Integer

    ''' <summary>Command letters, one or two, meaningful for frames only.</summary>
    Public Property Command As String

    ''' <summary>Parameters of the command, meaningful for frames only.</summary>
    Public Property Parameters As Byte()

    ''' <summary>Level of the LED for a byte in the 0x80 .. 0xA8 range.</summary>
    Public Property LedLevel As Integer

    ''' <summary>True whether the message is addressed to the given equipment.</summary>
    Public Function IsAddressedTo(ByVal address As Integer) As Boolean
        ' LED bytes carry no address, so every listener accepts them.
        If Me.Kind <> Acom2000AMessageKind.Frame Then Return True
        Return Me.Destination = address OrElse Me.Destination = ClassAcom2000AProtocol.BroadcastAddress
    End Function

    ''' <summary>Composes a message from the raw bytes of a frame on the wire.</summary>
    Public Shared Function ParseFrame(ByVal data As Byte(), ByVal count As Integer) As Acom2000AMessage
        ' Fewer than three bytes leave no room for a command letter. Nothing makes the reader
        ' count the frame as malformed.
        If data Is Nothing OrElse count < 3 Then Return Nothing
        Dim First As Char = ChrW(data(2))
        Dim LetterCount As Integer = 1
        ' A second command letter is taken only for G, W, X and Y, and for "MM". Any other "M"
        ' frame keeps one letter, and what follows becomes parameters. With exactly three bytes,
        ' the lone letter is the whole command.
        If count >= 4 Then
            If "GWXY".IndexOf(First) >= 0 Then LetterCount = 2
            If First = "M"c AndAlso data(3) = AscW("M"c) Then LetterCount = 2
        End If
        Dim Command As String = If(LetterCount = 2,
                                   First & ChrW(data(3)),
                                   First)
        Dim ParameterCount As Integer = count - 2 - LetterCount
        ' With no parameters, the bounds 0 To -1 give an empty array, never Nothing.
        Dim Parameters(0 To ParameterCount - 1) As Byte
        If ParameterCount > 0 Then Array.Copy(data, 2 + LetterCount, Parameters, 0, ParameterCount)
        Return New Acom2000AMessage With {
            .Kind = Acom2000AMessageKind.Frame,
            .Destination = data(0),
            .Source = data(1),
            .Command = Command,
            .Parameters = Parameters}
    End Function

    Public Overrides Function ToString() As String
        Select Case Me.Kind
            Case Acom2000AMessageKind.ForwardLed
                Return String.Format("FWD LED {0}", Me.LedLevel)
            Case Acom2000AMessageKind.ReflectedLed
                Return String.Format("RFL LED {0}", Me.LedLevel)
            Case Else
                Dim Buffer As New StringBuilder()
                ' Prints source>destination, the reverse of their order on the wire.
                Buffer.Append(String.Format("{0:X2}>{1:X2} {2}", Me.Source, Me.Destination, Me.Command))
                If Me.Parameters.Length > 0 Then
                    Buffer.Append(" [")
                    For I As Integer = 0 To Me.Parameters.Length - 1
                        If I > 0 Then Buffer.Append(" "c)
                        Buffer.Append(Me.Parameters(I).ToString("X2"))
                    Next
                    Buffer.Append("]"c)
                End If
                Return Buffer.ToString()
        End Select
    End Function

End Class

''' <summary>
''' Deserialization state machine of the ACOM 2000A frames. It is fed with
''' the raw RX bytes and answers with complete messages. LED bytes are
''' reported as they come, without touching the frame in progress. The null
''' byte and the carriage return separate one command from the next.
''' </summary>
Public NotInheritable Class ClassAcom2000AFrameReader

    ''' <summary>
    ''' The terminator is not stored, so at most MaxFrameLength - 1 = 254 bytes of a frame are held
    ''' here.
    ''' </summary>
    Private ReadOnly _frame(0 To ClassAcom2000AProtocol.MaxFrameLength - 1) As Byte
    Private _count As Integer = 0

    ''' <summary>Number of truncated or corrupted frames silently discarded.</summary>
    Public Property MalformedFrames As Integer

    ''' <summary>Number of bytes dropped because a frame grew too long.</summary>
    Public Property DiscardedBytes As Integer

    ''' <summary>Feeds the reader with the raw RX bytes and returns the completed messages.</summary>
    Public Function Push(ByVal data As Byte(), ByVal count As Integer) As List(Of Acom2000AMessage)
        Dim Messages As New List(Of Acom2000AMessage)()
        ' Reads data(0) .. data(count - 1), so count must not exceed data.Length.
        For I As Integer = 0 To count - 1
            Dim Value As Integer = data(I)
            ' LED ranges are tested first, so an LED byte arriving mid-frame is reported at once
            ' and the frame in progress is left intact. For the same reason, address and parameter
            ' bytes in 0x80 .. 0x90 or 0xA0 .. 0xA8 never reach a frame.
            If Value >= ClassAcom2000AProtocol.ForwardLedFirst AndAlso Value <= ClassAcom2000AProtocol.ForwardLedLast Then
                Messages.Add(New Acom2000AMessage With {
                    .Kind = Acom2000AMessageKind.ForwardLed,
                    .LedLevel = Value - ClassAcom2000AProtocol.ForwardLedFirst})
            ElseIf Value >= ClassAcom2000AProtocol.ReflectedLedFirst AndAlso Value <= ClassAcom2000AProtocol.ReflectedLedLast Then
                Messages.Add(New Acom2000AMessage With {
                    .Kind = Acom2000AMessageKind.ReflectedLed,
                    .LedLevel = Value - ClassAcom2000AProtocol.ReflectedLedFirst})
            ElseIf Value = 0 OrElse Value = &HD Then
                ' Back-to-back terminators, such as a null followed by a carriage return, produce
                ' no empty frame.
                If Me._count > 0 Then
                    Dim Frame As Acom2000AMessage = Acom2000AMessage.ParseFrame(Me._frame, Me._count)
                    If Frame Is Nothing Then
                        Me.MalformedFrames += 1
                    Else
                        Messages.Add(Frame)
                    End If
                End If
                Me._count = 0
            Else
                ' A frame that reaches 254 bytes without a terminator is dropped and counted. The
                ' current byte and those after it are gathered as a new frame.
                If Me._count = Me._frame.Length - 1 Then
                    Me.DiscardedBytes += Me._count
                    Me._count = 0
                End If
                Me._frame(Me._count) = CByte(Value)
                Me._count += 1
            End If
        Next
        Return Messages
    End Function

    ''' <summary>Discards whatever has been gathered so far.</summary>
    Public Sub Reset()
        ' The MalformedFrames and DiscardedBytes counters keep their values.
        Me._count = 0
    End Sub

End Class

''' <summary>
''' State of the leds of the front panel, from the answer of a U command.
''' </summary>
Public NotInheritable Class Acom2000ALedStatus

    Public Property Operate As Boolean
    Public Property Drive As Boolean
    Public Property Plate As Boolean
    Public Property Protection As Acom2000ALedState
    Public Property Heater As Acom2000ALedState

End Class

End Namespace
