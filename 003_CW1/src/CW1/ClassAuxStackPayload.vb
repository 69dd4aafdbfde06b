' Converts an AuxStackModel to and from a one-line status text made of the model id, the literal
' STATUS, and comma-separated KEY=value pairs. Serialize writes every field in a fixed order, with
' booleans passed through B and free text through Enc. Parse splits the text at the first two
' colons and builds a case-insensitive key map. It then reads numbers through Int and text through
' Txt, which undoes Enc. AuxStackModel.HasChangedFrom compares two serialized strings, so a field
' left out of Serialize would never count as a change.
Namespace CW1

''' <summary>Pure serialization/parsing helpers for the AuxStack LAN status payload.
''' Wire format (the model id starts with "STACK_"):
''' ModelId:STATUS:LINK=1,FAULT=,TYPE=Icom CI-V,VER=1.40,ANTS=2,SEL=240,AUXOK=240,SPLITOK=1,MEMOK=1,BOPS=1;17;33,RX=16,TX=0,AUX=240,SPLIT=0,PTT=0,PEND=0,L1=Vertical,L2=Dipole,L3=,L4=,M1=BOP1,M2=BOP17,M3=BOP33,M4=BOP49,NAME=My Device
''' All free-text values percent-encode the three delimiters ("%", ",", "=").</summary>
Public NotInheritable Class ClassAuxStackPayload

    ''' <summary>
    ''' The private constructor blocks instances, because every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function IsStackPayload(payload As String) As Boolean
        Return payload IsNot Nothing AndAlso payload.StartsWith("STACK_", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Shared Function Serialize(m As AuxStackModel) As String
        If m Is Nothing Then Return ""
        ' For example, BopList {1,17,33} becomes "1;17;33". An empty list writes "BOPS=", which
        ' Parse reads back as no entries because Integer.TryParse rejects an empty item.
        Dim bops As String = String.Join(";", m.BopList)
        ' ModelId goes out unencoded, and Parse treats everything before the first colon as the
        ' id.
        Return $"{m.ModelId}:STATUS:" &
            $"LINK={B(m.LinkUp)},FAULT={Enc(m.Fault)},TYPE={Enc(m.StackType)},VER={Enc(m.Firmware)}" &
            $",ANTS={m.AntCount},SEL={m.SelectableMask},AUXOK={m.AuxAllowedMask},SPLITOK={B(m.SplitEnabled)},MEMOK={B(m.MemoryEnabled)},BOPS={bops}" &
            $",RX={m.Rx},TX={m.Tx},AUX={m.AuxMask},SPLIT={B(m.Split)},PTT={B(m.Ptt)},PEND={B(m.Pending)}" &
            $",L1={Enc(m.Labels(0))},L2={Enc(m.Labels(1))},L3={Enc(m.Labels(2))},L4={Enc(m.Labels(3))}" &
            $",M1={Enc(m.MemoryLabels(0))},M2={Enc(m.MemoryLabels(1))},M3={Enc(m.MemoryLabels(2))},M4={Enc(m.MemoryLabels(3))}" &
            $",NAME={Enc(m.DeviceName)}"
    End Function

    ''' <summary>Parses a STACK_ payload into the model. Returns Nothing for malformed input.
    ''' Lenient: unknown / missing keys leave the corresponding model defaults.</summary>
    Public Shared Function Parse(payload As String) As AuxStackModel
        If Not IsStackPayload(payload) Then Return Nothing
        Try
            ' The limit of 3 leaves any later colon, such as one in a label "A:B", inside
            ' parts(2).
            Dim parts = payload.Split(New Char() {":"c}, 3)
            If parts.Length < 3 OrElse Not String.Equals(parts(1), "STATUS", StringComparison.OrdinalIgnoreCase) Then Return Nothing

            Dim kv As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each pair In parts(2).Split(","c)
                Dim eq = pair.IndexOf("="c)
                ' The eq > 0 test skips pairs with no '=' or an empty key, and a repeated key
                ' keeps its last value. Only the key is trimmed, so values keep their surrounding
                ' spaces.
                If eq > 0 Then kv(pair.Substring(0, eq).Trim()) = pair.Substring(eq + 1)
            Next

            Dim m As New AuxStackModel() With {
                .ModelId = parts(0),
                .LinkUp = (Int(kv, "LINK") = 1),
                .Fault = Txt(kv, "FAULT"),
                .StackType = Txt(kv, "TYPE"),
                .Firmware = Txt(kv, "VER"),
                .AntCount = Int(kv, "ANTS"),
                .SelectableMask = Int(kv, "SEL"),
                .AuxAllowedMask = Int(kv, "AUXOK"),
                .SplitEnabled = (Int(kv, "SPLITOK") = 1),
                .MemoryEnabled = (Int(kv, "MEMOK") = 1),
                .Rx = Int(kv, "RX"),
                .Tx = Int(kv, "TX"),
                .AuxMask = Int(kv, "AUX"),
                .Split = (Int(kv, "SPLIT") = 1),
                .Ptt = (Int(kv, "PTT") = 1),
                .Pending = (Int(kv, "PEND") = 1),
                .DeviceName = Txt(kv, "NAME")
            }

            Dim bops As String = Nothing
            If kv.TryGetValue("BOPS", bops) Then
                For Each item In bops.Split(";"c)
                    Dim v As Integer
                    ' Non-numeric items are dropped without error, so "1;x;33" yields {1,33}.
                    If Integer.TryParse(item, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, v) Then m.BopList.Add(v)
                Next
            End If
            For i As Integer = 0 To 3
                m.Labels(i) = Txt(kv, $"L{i + 1}")
                m.MemoryLabels(i) = Txt(kv, $"M{i + 1}")
            Next
            Return m
        Catch
            ' Any exception ends the parse with Nothing, the same result as input that fails the
            ' checks above.
            Return Nothing
        End Try
    End Function

    Private Shared Function B(value As Boolean) As String
        Return If(value, "1", "0")
    End Function

    Private Shared Function Enc(value As String) As String
        If value Is Nothing Then Return ""
        ' "%" must be replaced first; otherwise the "%" added for "," would be encoded again,
        ' giving "%252C" instead of "%2C" for "a,b".
        Return value.Replace("%", "%25").Replace(",", "%2C").Replace("=", "%3D")
    End Function

    Private Shared Function Txt(kv As Dictionary(Of String, String), key As String) As String
        Dim s As String = Nothing
        If Not kv.TryGetValue(key, s) OrElse s Is Nothing Then Return ""
        ' "%25" is decoded last, so an encoded literal "%2C" (sent as "%252C") comes back as "%2C"
        ' and not as ",".
        Return s.Replace("%3D", "=").Replace("%2C", ",").Replace("%25", "%")
    End Function

    Private Shared Function Int(kv As Dictionary(Of String, String), key As String) As Integer
        Dim s As String = Nothing, v As Integer
        ' A missing or non-integer value gives 0, so an absent LINK reads as link down and an
        ' absent RX as no antennas selected.
        If kv.TryGetValue(key, s) AndAlso Integer.TryParse(s, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, v) Then Return v
        Return 0
    End Function

End Class

End Namespace
