Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text

Namespace CW1
''' <summary>
''' Shared framing for support-bundle transport, kept free of any UI / Form logic.
''' <para>
''' Frame format:
''' <list type="bullet">
''' <item><description>type 1 (header): [0x01][int32 nameLen][nameLen UTF-8 name][int64 totalSize]</description></item>
''' <item><description>type 2 (chunk):  [0x02][up to ChunkSize raw log bytes]</description></item>
''' <item><description>type 3 (end):    [0x03]</description></item>
''' </list>
''' </para>
''' </summary>
Public NotInheritable Class ClassLogBundleTransfer
    ' === Constants
    Public Const ChunkSize As Integer = 16 * 1024

    Public Const FrameHeader As Byte = &H1
    Public Const FrameChunk As Byte = &H2
    Public Const FrameEnd As Byte = &H3

    ''' <summary>
    ''' The private constructor means the class exposes shared members only.
    ''' </summary>
    Private Sub New()
    End Sub

    ' === Helper Functions
    ' Build header frame: [0x01][int32 nameLen][nameLen bytes UTF-8 name][int64 totalSize]
    Public Shared Function BuildHeaderFrame(fileName As String, totalSize As Long) As Byte()
        Dim nameBytes As Byte() = Encoding.UTF8.GetBytes(If(fileName, ""))
        ' BitConverter uses the machine's byte order, and ParseHeader reads with BitConverter too,
        ' so sender and receiver must share endianness.
        Dim lenBytes As Byte() = BitConverter.GetBytes(nameBytes.Length)
        Dim sizeBytes As Byte() = BitConverter.GetBytes(totalSize)
        ' The size is one type byte plus 4 length bytes, the name bytes and 8 size bytes. For
        ' example, a 5-byte name gives 1 + 4 + 5 + 8 = 18 bytes.
        Dim frame(0 To 1 + lenBytes.Length + nameBytes.Length + sizeBytes.Length - 1) As Byte
        Dim off As Integer = 0
        frame(off) = FrameHeader : off += 1
        Buffer.BlockCopy(lenBytes, 0, frame, off, lenBytes.Length) : off += lenBytes.Length
        Buffer.BlockCopy(nameBytes, 0, frame, off, nameBytes.Length) : off += nameBytes.Length
        Buffer.BlockCopy(sizeBytes, 0, frame, off, sizeBytes.Length)
        Return frame
    End Function

    ' Build chunk frame from [offset, count) of source.
    Public Shared Function BuildChunkFrame(source As Byte(), offset As Integer, count As Integer) As Byte()
        ' The upper bound count gives count + 1 bytes: the type byte plus the data. A count of 0
        ' yields a one-byte frame that the reassembler ignores.
        Dim frame(0 To count) As Byte
        frame(0) = FrameChunk
        Buffer.BlockCopy(source, offset, frame, 1, count)
        Return frame
    End Function

    ' One-byte end frame.
    Public Shared Function BuildEndFrame() As Byte()
        Return New Byte() {FrameEnd}
    End Function

    ' True for the log-like text files that get scrubbed. Case-insensitive .log / .txt.
    Public Shared Function IsScrubbableLogFile(filePath As String) As Boolean
        ' A null path gives an empty extension and returns False.
        Dim ext As String = Path.GetExtension(If(filePath, ""))
        Return String.Equals(ext, ".log", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(ext, ".txt", StringComparison.OrdinalIgnoreCase)
    End Function

    ' Copies a log-like text stream source -> destination running the line-level scrub
    ' (ClassRemoteAudioChannelHelper.RedactChannelNames) on each line. Streams one line at a
    ' time, never holding the whole file in memory.
    ' Returns how many lines were rewritten.
    Public Shared Function CopyLogScrubbed(source As Stream, destination As Stream) As Integer
        Dim redacted As Integer = 0
        ' leaveOpen is True, so the caller keeps ownership of both streams. A byte order mark in
        ' the source selects its encoding.
        Dim reader As New StreamReader(source, Encoding.UTF8, True, 65536, True)
        ' No byte order mark is written to the output.
        Dim writer As New StreamWriter(destination, New UTF8Encoding(False), 65536, True)
        Dim ln As String = reader.ReadLine()
        While ln IsNot Nothing
            Dim scrubbed As String = ClassRemoteAudioChannelHelper.RedactChannelNames(ln)
            If Not ReferenceEquals(scrubbed, ln) AndAlso Not String.Equals(scrubbed, ln, StringComparison.Ordinal) Then
                redacted += 1
            End If
            ' WriteLine appends Environment.NewLine, so line endings are normalised and the output
            ' byte count can differ from the source.
            writer.WriteLine(scrubbed)
            ln = reader.ReadLine()
        End While
        ' The writer is never disposed, so without this flush the buffered tail of the text would
        ' be lost.
        writer.Flush()
        Return redacted
    End Function

End Class

''' <summary>
''' Client-side state machine that collects header / chunk / end frames of an incoming
''' log-bundle transfer for one in-flight download, enforces a size cap, and exposes
''' the assembled bytes plus the advertised filename.
''' </summary>
Public NotInheritable Class ClassLogBundleReassembler
    Private _buffer As MemoryStream = Nothing
    Private _fileName As String = ""
    Private _expectedSize As Long = 0
    Private _active As Boolean = False

    ' Hard upper bound on the bytes buffered in memory — a 64 MB ceiling.
    Public Const MaxBundleBytes As Long = 64L * 1024 * 1024

    Private _rejected As Boolean = False

    Public ReadOnly Property WasRejected() As Boolean
        Get
            Return _rejected
        End Get
    End Property

    Public ReadOnly Property FileName() As String
        Get
            Return _fileName
        End Get
    End Property

    Public ReadOnly Property ExpectedSize() As Long
        Get
            Return _expectedSize
        End Get
    End Property

    Public ReadOnly Property ReceivedSize() As Long
        Get
            Return If(_buffer IsNot Nothing, _buffer.Length, 0L)
        End Get
    End Property

    Public ReadOnly Property IsActive() As Boolean
        Get
            Return _active
        End Get
    End Property

    ' Consume one incoming binary frame. Returns True when the transfer is complete and
    ' bytes are ready via GetBytes() (only meaningful on a FrameEnd).
    Public Function Accept(frame As Byte()) As Boolean
        If frame Is Nothing OrElse frame.Length = 0 Then Return False
        Select Case frame(0)
            Case ClassLogBundleTransfer.FrameHeader
                ParseHeader(frame)
                Return False
            Case ClassLogBundleTransfer.FrameChunk
                ' Chunks arriving before a header, or after a rejection, are dropped silently.
                If _active AndAlso _buffer IsNot Nothing AndAlso frame.Length > 1 Then
                    ' Reject the moment the ceiling would be passed rather than
                    ' letting the buffer grow first. A cap breach wipes the in-flight
                    ' state and leaves _active False, so the next FrameEnd does not
                    ' report a complete transfer; the cause is exposed via WasRejected.
                    If _buffer.Length + (frame.Length - 1) > MaxBundleBytes Then
                        Reset()
                        _rejected = True
                        Return False
                    End If
                    _buffer.Write(frame, 1, frame.Length - 1)
                End If
                Return False
            Case ClassLogBundleTransfer.FrameEnd
                ' This returns True only once per header, so a repeated end frame returns False.
                ' The buffer is kept, so GetBytes still works until Reset or the next header.
                Dim wasActive As Boolean = _active
                _active = False
                Return wasActive
        End Select
        Return False
    End Function

    Public Function GetBytes() As Byte()
        Return If(_buffer IsNot Nothing, _buffer.ToArray(), Array.Empty(Of Byte)())
    End Function

    Public Sub Reset()
        _buffer = Nothing
        _fileName = ""
        _expectedSize = 0
        _active = False
    End Sub

    Private Sub ParseHeader(frame As Byte())
        Try
            Dim off As Integer = 1
            ' A frame shorter than 5 bytes throws here and lands in the Catch, which resets
            ' without setting WasRejected.
            Dim nameLen As Integer = BitConverter.ToInt32(frame, off)
            off += 4
            Dim name As String = ""
            If nameLen > 0 AndAlso off + nameLen <= frame.Length Then
                name = Encoding.UTF8.GetString(frame, off, nameLen)
                off += nameLen
            End If
            Dim size As Long = 0
            ' If the size bytes are missing, the advertised size stays 0.
            If off + 8 <= frame.Length Then size = BitConverter.ToInt64(frame, off)
            ' Reject a header advertising a size above the ceiling up front.
            If size > MaxBundleBytes Then
                Reset()
                _rejected = True
                Return
            End If
            _fileName = name
            _expectedSize = size
            ' A new header discards any in-flight buffer. Neither this path nor Reset clears
            ' _rejected.
            _buffer = New MemoryStream()
            _active = True
        Catch
            Reset()
        End Try
    End Sub
End Class
End Namespace
