Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Namespace CW1
    ''' <summary>
    ''' com0com pair discovery. Each end of a pair has a kernel device name
    ''' \Device\com0com&lt;end&gt;&lt;pair&gt;, where the end digit is 1 or 2. The
    ''' SERIALCOMM registry value maps each device name to the port it
    ''' currently uses.
    ''' </summary>
    Public NotInheritable Class ClassCom0comPairs
        Private Const SerialCommKey As String = "HARDWARE\DEVICEMAP\SERIALCOMM"

        Private ReadOnly _ends As Dictionary(Of String, (Pair As Integer, Digit As Integer))
        Private ReadOnly _ports As Dictionary(Of (Pair As Integer, Digit As Integer), String)
        Private ReadOnly _complete As List(Of String)

        Private Shared ReadOnly DeviceName As New Regex("^\\Device\\com0com([12])(\d+)$", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)

        Friend Sub New(serialPortMap As IEnumerable(Of KeyValuePair(Of String, String)))
            _ends = New Dictionary(Of String, (Pair As Integer, Digit As Integer))(StringComparer.OrdinalIgnoreCase)
            _ports = New Dictionary(Of (Pair As Integer, Digit As Integer), String)

            ' A null map is treated as empty.
            For Each entry In If(serialPortMap, Enumerable.Empty(Of KeyValuePair(Of String, String)))
                Dim m As Match = DeviceName.Match(If(entry.Key, "").Trim())
                ' Upper-casing makes Ends and PartnerOf always return upper-case names, however
                ' the map spelled them.
                Dim port As String = If(entry.Value, "").Trim().ToUpperInvariant()
                Dim pair As Integer
                ' Pair numbers too large for Integer fail TryParse, and those entries are skipped
                ' rather than throwing.
                If m.Success AndAlso port.Length <> 0 AndAlso
                   Integer.TryParse(m.Groups(2).Value, pair) Then
                    Dim end_ As (Pair As Integer, Digit As Integer) = (pair, CInt(m.Groups(1).Value))
                    ' A later entry with the same port replaces an earlier one, and the lookup
                    ' ignores case.
                    Dim previous As (Pair As Integer, Digit As Integer)
                    Dim previousPort As String = Nothing
                    If _ends.TryGetValue(port, previous) AndAlso
                       _ports.TryGetValue(previous, previousPort) AndAlso previousPort = port Then
                        _ports.Remove(previous)
                    End If
                    _ends(port) = end_
                    _ports(end_) = port
                End If
            Next

            ' Complete pairs only: the other end of the same pair must be
            ' present too.
            _complete = _ends.Keys.
                Where(Function(p) PartnerOf(p).Length > 0).
                OrderBy(Function(p) p.Length).
                ThenBy(Function(p) p, StringComparer.OrdinalIgnoreCase).
                ToList()
        End Sub

        ''' <summary>Snapshot of the serial port map under HKLM.</summary>
        Public Shared Function Load() As ClassCom0comPairs
            Dim map As New List(Of KeyValuePair(Of String, String))
            Try
                Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(SerialCommKey)
                    If key IsNot Nothing Then
                        For Each name In key.GetValueNames()
                            ' Values that are not strings are skipped.
                            Dim port As String = TryCast(key.GetValue(name), String)
                            If port IsNot Nothing Then
                                map.Add(New KeyValuePair(Of String, String)(name, port))
                            End If
                        Next
                    End If
                End Using
            Catch
            End Try

            Return New ClassCom0comPairs(map)
        End Function

        ''' <summary>Both ends of every discovered pair, as port names (shorter
        ''' and alphabetically lower first).</summary>
        Public ReadOnly Property Ends As IReadOnlyList(Of String)
            Get
                Return _complete
            End Get
        End Property

        ''' <summary>The port wired to the given port; an empty string when it is
        ''' not a discovered pair's end.</summary>
        Public Function PartnerOf(port As String) As String
            Dim end_ As (Pair As Integer, Digit As Integer)
            If Not _ends.TryGetValue(If(port, "").Trim(), end_) Then
                Return ""
            End If

            Dim other As String = Nothing
            ' 3 - Digit flips end 1 to 2 and back, so port (5, 1) looks up its partner at (5, 2).
            Return If(_ports.TryGetValue((end_.Pair, 3 - end_.Digit), other), other, "")
        End Function

        ''' <summary>Which pair a port end belongs to; -1 when it is not part
        ''' of a pair.</summary>
        Public Function PairOf(port As String) As Integer
            Dim end_ As (Pair As Integer, Digit As Integer)
            ' Parsed pair numbers are never negative, so -1 cannot clash with a real pair.
            Return If(_ends.TryGetValue(If(port, "").Trim(), end_), end_.Pair, -1)
        End Function
    End Class
End Namespace
