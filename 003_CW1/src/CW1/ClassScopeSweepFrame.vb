Imports System.IO
Imports System.Text

Namespace CW1
''' <summary>
''' The binary frames of the scope data channel between host and client: a sweep (tag 1 for the
''' main receiver, tag 2 with the receiver index), the demo contest menu (tag 9) and the spots of
''' the simulated band (tag 10).
''' </summary>
Public Module ClassScopeSweepFrame

    Public Const TagSweep As Byte = 1
    Public Const TagSweepWithReceiver As Byte = 2
    Public Const TagDemoMenu As Byte = 9
    Public Const TagSpots As Byte = 10

    Private Function Pack(tag As Byte, write As Action(Of BinaryWriter)) As Byte()
        Using stream As New MemoryStream(), writer As New BinaryWriter(stream, Encoding.UTF8)
            writer.Write(tag)
            write(writer)
            writer.Flush()
            Return stream.ToArray()
        End Using
    End Function

    ''' <summary>Reads a frame of the given tag; Nothing for another tag or a cut frame.</summary>
    Private Function Unpack(Of T)(data As Byte(), tags As Byte(), read As Func(Of Byte, BinaryReader, T)) As T
        If data Is Nothing OrElse data.Length = 0 OrElse Not tags.Contains(data(0)) Then Return Nothing
        Try
            Using reader As New BinaryReader(New MemoryStream(data, 1, data.Length - 1), Encoding.UTF8)
                Dim result = read(data(0), reader)
                Return If(reader.BaseStream.Position = reader.BaseStream.Length, result, Nothing)
            End Using
        Catch ex As EndOfStreamException
            Return Nothing
        End Try
    End Function

    Public Function PackSweep(sweep As ClassSpectrumSweep) As Byte()
        Return Pack(If(sweep.ScopeIndex = 0, TagSweep, TagSweepWithReceiver),
                    Sub(w)
                        If sweep.ScopeIndex <> 0 Then w.Write(CByte(sweep.ScopeIndex))
                        w.Write(CByte(sweep.Mode))
                        w.Write(sweep.LowerEdgeHz)
                        w.Write(sweep.UpperEdgeHz)
                        w.Write(sweep.CenterFrequencyHz)
                        w.Write(sweep.OutOfRange)
                        Dim points = If(sweep.WaveformData, New Byte() {})
                        w.Write(points.Length)
                        w.Write(points)
                    End Sub)
    End Function

    Public Function UnpackSweep(data As Byte()) As ClassSpectrumSweep
        Return Unpack(data, {TagSweep, TagSweepWithReceiver},
                      Function(tag, r)
                          Dim sweep As New ClassSpectrumSweep With {.ScopeIndex = If(tag = TagSweep, 0, CInt(r.ReadByte()))}
                          sweep.Mode = CType(r.ReadByte(), ScopeMode)
                          sweep.LowerEdgeHz = r.ReadInt64()
                          sweep.UpperEdgeHz = r.ReadInt64()
                          sweep.CenterFrequencyHz = r.ReadInt64()
                          sweep.OutOfRange = r.ReadBoolean()
                          Dim count = r.ReadInt32()
                          sweep.WaveformData = r.ReadBytes(count)
                          If sweep.WaveformData.Length <> count Then Throw New EndOfStreamException()
                          sweep.Timestamp = DateTime.UtcNow
                          Return sweep
                      End Function)
    End Function

    Public Function PackDemoMenu(contestId As String, entries As List(Of (Id As String, Name As String, Hint As String))) As Byte()
        Return Pack(TagDemoMenu,
                    Sub(w)
                        w.Write(If(contestId, ""))
                        w.Write(entries.Count)
                        For Each entry In entries
                            w.Write(entry.Id) : w.Write(entry.Name) : w.Write(entry.Hint)
                        Next
                    End Sub)
    End Function

    Public Function UnpackDemoMenu(data As Byte()) As (contestId As String, contests As List(Of (Id As String, Name As String, Hint As String)))?
        Return Unpack(Of (String, List(Of (Id As String, Name As String, Hint As String)))?)(data, {TagDemoMenu},
                      Function(tag, r)
                          Dim contestId = r.ReadString()
                          Dim count = r.ReadInt32()
                          Dim contests As New List(Of (Id As String, Name As String, Hint As String))
                          For i = 1 To count
                              contests.Add((r.ReadString(), r.ReadString(), r.ReadString()))
                          Next
                          Return (contestId, contests)
                      End Function)
    End Function

    Public Function PackSpots(stationId As String, spots As List(Of (String, Long, Integer, Integer))) As Byte()
        Return Pack(TagSpots,
                    Sub(w)
                        w.Write(If(stationId, ""))
                        w.Write(spots.Count)
                        For Each spot In spots
                            w.Write(spot.Item1) : w.Write(spot.Item2) : w.Write(spot.Item3) : w.Write(spot.Item4)
                        Next
                    End Sub)
    End Function

End Module
End Namespace
