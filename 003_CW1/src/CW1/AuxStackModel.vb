Namespace CW1

''' <summary>Live status model for one central-controller (AuxStack) remote device.
''' Masks are 4-bit antenna masks (bit0=ANT1..bit3=ANT4). A selection value packs
''' the forward antennas in the low nibble and the REVERSE antennas in the high nibble
''' (ANT1=0x01, ANT1 REV=0x10, etc.).</summary>
Public NotInheritable Class AuxStackModel

    Public Property ModelId As String = ""
    Public Property DeviceName As String = ""

    Public Property LinkUp As Boolean

    Public Property Fault As String = ""

    Public Property StackType As String = ""
    Public Property Firmware As String = ""

    Public Property AntCount As Integer

    Public Property SelectableMask As Integer
    Public Property AuxAllowedMask As Integer
    Public Property SplitEnabled As Boolean
    Public Property MemoryEnabled As Boolean

    Public ReadOnly Property BopList As New List(Of Integer)

    Public Property Rx As Integer
    Public Property Tx As Integer

    Public Property AuxMask As Integer

    Public Property Split As Boolean

    Public Property Ptt As Boolean
    Public Property Pending As Boolean

    Public ReadOnly Property Labels As String() = New String() {"", "", "", ""}

    Public ReadOnly Property MemoryLabels As String() = New String() {"", "", "", ""}

    Public ReadOnly Property ActiveSelection As Integer
        Get
            ' The TX selection is used only while keyed in split mode, otherwise RX.
            Return If(Split AndAlso Ptt, Tx, Rx)
        End Get
    End Property

    ''' <summary>Index into the shared BopList of the active selection (TX while keyed in split, else RX),
    ''' or -1 when the selection has no reverse antennas.</summary>
    Public Function ActiveBopIndex() As Integer
        Dim sel = ActiveSelection
        ' Forward-only selections (high nibble 0) never look up BopList. Example: 17 = &H11 = ANT1
        ' forward plus ANT1 reversed.
        If (sel And &HF0) = 0 Then Return -1
        ' Also -1 when the selection is not in BopList.
        Return BopList.IndexOf(sel)
    End Function

    Public Function HasChangedFrom(other As AuxStackModel) As Boolean
        If other Is Nothing Then Return True
        ' Compares the serialized text, so any serialized field counts, including a change in
        ' label case. A null label and an empty label compare equal.
        Return Not String.Equals(ClassAuxStackPayload.Serialize(Me),
                                 ClassAuxStackPayload.Serialize(other), StringComparison.Ordinal)
    End Function

    Public Function Clone() As AuxStackModel
        Dim c As New AuxStackModel() With {
            .ModelId = ModelId, .DeviceName = DeviceName,
            .LinkUp = LinkUp, .Fault = Fault,
            .StackType = StackType, .Firmware = Firmware,
            .AntCount = AntCount, .SelectableMask = SelectableMask, .AuxAllowedMask = AuxAllowedMask,
            .SplitEnabled = SplitEnabled, .MemoryEnabled = MemoryEnabled,
            .Rx = Rx, .Tx = Tx, .AuxMask = AuxMask, .Split = Split, .Ptt = Ptt, .Pending = Pending
        }
        ' BopList, Labels and MemoryLabels are read-only, so their contents are copied into the
        ' clone's own instances. The clone shares no list or array with this model.
        c.BopList.AddRange(BopList)
        For i As Integer = 0 To 3
            c.Labels(i) = Labels(i)
            c.MemoryLabels(i) = MemoryLabels(i)
        Next
        Return c
    End Function

    ''' <summary>Human-readable name of a bundled selection, e.g. "Vertical+Dipole (Dipole reversed)".</summary>
    Public Function DescribeSelection(selection As Integer) As String
        Dim fwd As New List(Of String)
        Dim rev As New List(Of String)

        Dim i As Integer = 0
        Do While i <= 3
            ' Bits 0-3 are the forward antennas and bits 4-7 are the same antennas reversed.
            ' Higher bits are ignored.
            If (selection And (1 << i)) <> 0 Then fwd.Add(AntennaName(i + 1))
            If (selection And (&H10 << i)) <> 0 Then rev.Add(AntennaName(i + 1))
            i += 1
        Loop

        ' Reverse bits alone still give "none". Example with L1=Vertical and L2=Dipole: &H13 gives
        ' "Vertical+Dipole (Vertical reversed)".
        If fwd.Count = 0 Then Return "none"
        Dim s As String = String.Join("+", fwd)
        If rev.Count > 0 Then s &= $" ({String.Join("+", rev)} reversed)"
        Return s
    End Function

    ''' <summary>1..4 — label shown for the given antenna (user label, else the antenna number).</summary>
    Public Function AntennaName(antenna As Integer) As String
        ' Out-of-range numbers are returned as text rather than indexing Labels.
        If antenna < 1 OrElse antenna > 4 Then Return antenna.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim label As String = Labels(antenna - 1)
        ' Blank labels fall back to the antenna number, and labels are shown trimmed.
        Return If(String.IsNullOrWhiteSpace(label), antenna.ToString(Globalization.CultureInfo.InvariantCulture), label.Trim())
    End Function

End Class

End Namespace
