Imports System.Text

Namespace CW1

''' <summary>Builds and parses the MicroHam UDI packet protocol used by the
''' Stack Max.
'''
''' A frame is  EE  cmd  size  data…  sumLo  sumHi  (EE-stuffed).
''' size = byte count of data.  The checksum is the 16-bit wrapping sum of
''' cmd + size + every data byte, and is transmitted little-endian (low byte
''' first).  Any EE inside the size/data/checksum run is doubled (escaped).</summary>
Public NotInheritable Class ClassMicroHamDeviceProtocol

#Region "Client commands / stack answers"
    ''' <summary>
    ''' Frame start marker. Inside the size, data and checksum it is sent doubled, so a lone EE
    ''' always starts a new frame.
    ''' </summary>
    Public Const Prefix As Byte = &HEE

    Public Const CmdGetVersion As Byte = &HD3 'client command
    Public Const CmdReadConfig As Byte = &HD0 'client command
    Public Const AnsVersion As Byte = &HB3    'stack answer
    Public Const AnsReadConfig As Byte = &HB0 'stack answer
    Public Const CmdGetStackStatus As Byte = &HD6 'client command
    Public Const CmdStackEvent As Byte = &HD5 'client command
    Public Const AnsStackStatus As Byte = &HB6    'stack answer
    Public Const AnsStackEventOk As Byte = &HB5   'stack answer

    Public Const ErrChecksum As Byte = &HBF
    Public Const ErrUndefinedCommand As Byte = &HBE
    Public Const ErrWriteVerify As Byte = &HBD
    Public Const ErrBootloaderUndefinedCommand As Byte = &HAE
#End Region

#Region "Product / stack constants"
    Public Const ProductBandDecoder As Byte = &H1
    Public Const ProductStackMax As Byte = &H2

    Public Const EvRetrieveStatus As Byte = 2
    Public Const EvSetAntennas As Byte = 3
    Public Const EvCancelTrSplit As Byte = 5
    Public Const EvSetTrSplit As Byte = 6
    Public Const EvCancelBop As Byte = 8
    Public Const EvSetBop As Byte = 9
    Public Const EvCancelAux As Byte = 11
    Public Const EvSetAux As Byte = 12
    Public Const EvSetStatus As Byte = 14
    Public Const EvButtonEvent As Byte = 15
#End Region

    Private Sub New()
    End Sub

#Region "Packet builders"
    ''' <summary>The full UDI packet for command and content, byte-stuffed.</summary>
    Public Shared Function BuildPacket(command As Byte, content As Byte()) As Byte()
        ' Nothing is sent as an empty frame: size 0, with a checksum equal to the command byte.
        Dim data As Byte() = If(content, Array.Empty(Of Byte)())
        ' The size field is one byte, so 255 is the most one frame can describe.
        If data.Length > 255 Then
            Throw New ArgumentException("Content longer than 255 bytes.", NameOf(content))
        End If

        Dim frame As New List(Of Byte)(data.Length + 4) From {CByte(data.Length)}
        frame.AddRange(data)

        ' Example for BuildReadConfig(0, 148): D0 + 03 + 00 + 00 + 94 = &h0167, sent as 67 01,
        ' giving EE D0 03 00 00 94 67 01. The sum peaks at 255 + 255 + 255 × 255 = 65535, so it
        ' always fits the two checksum bytes.
        Dim cks As Integer = command + data.Length
        For Each b As Byte In data
            cks += b
        Next
        cks = cks And &HFFFF
        frame.Add(CByte(cks And &HFF))
        frame.Add(CByte((cks >> 8) And &HFF))

        ' The prefix and command byte go out unescaped. Only the size, data and checksum bytes are
        ' stuffed, which is the run the frame reader unescapes.
        Dim packet As New List(Of Byte)(frame.Count + 4) From {Prefix, command}
        For Each b As Byte In frame
            packet.Add(b)
            If b = Prefix Then packet.Add(Prefix) 'EE-stuffing
        Next
        Return packet.ToArray()
    End Function

    Public Shared Function BuildGetVersion() As Byte()
        Return BuildPacket(CmdGetVersion, Nothing)
    End Function

    Public Shared Function BuildGetStackStatus() As Byte()
        Return BuildPacket(CmdGetStackStatus, Nothing)
    End Function

    ''' <summary>Stack Max reads its EEPROM as byte addresses; one frame can
    ''' carry at most 255 data bytes.</summary>
    Public Shared Function BuildReadConfig(address As Integer, size As Integer) As Byte()
        ' The address goes low byte first. Size is masked to one byte, so only 0..255 reaches the
        ' stack.
        Return BuildPacket(CmdReadConfig, New Byte() {
            CByte(address And &HFF),
            CByte((address >> 8) And &HFF),
            CByte(size And &HFF)})
    End Function

    Public Shared Function BuildStackEvent(eventId As Byte, ParamArray parameters As Byte()) As Byte()
        Dim params As Byte() = If(parameters, Array.Empty(Of Byte)())
        If params.Length > 4 Then
            Throw New ArgumentException("A stack event has at most four parameters.", NameOf(parameters))
        End If
        ' An array bound of params.Length gives params.Length + 1 elements: the event ID followed
        ' by up to four parameters, 1 to 5 content bytes.
        Dim content(params.Length) As Byte
        content(0) = eventId
        Array.Copy(params, 0, content, 1, params.Length)
        Return BuildPacket(CmdStackEvent, content)
    End Function
#End Region

#Region "Answer helpers"
    ''' <summary>True if a packet's command byte is one of the stack's error
    ''' answers (&hA8-&hAF bootloader, &hBD-&hBF application).</summary>
    Public Shared Function IsErrorAnswer(command As Byte) As Boolean
        ' The range check covers &hA8 through &hAF inclusive, which includes
        ' ErrBootloaderUndefinedCommand.
        Return command = ErrChecksum OrElse command = ErrUndefinedCommand OrElse
               command = ErrWriteVerify OrElse (command >= &HA8 AndAlso Not command > &HAF)
    End Function

    Public Shared Function ErrorAnswerText(command As Byte) As String
        Select Case command
            Case ErrChecksum : Return "checksum fault"
            Case ErrUndefinedCommand : Return "undefined command"
            Case ErrWriteVerify : Return "write verification fault"
            Case ErrBootloaderUndefinedCommand : Return "bootloader running (firmware missing)"
            Case &HAF : Return "bootloader checksum error"
            Case Else : Return $"error 0x{command:X2}"
        End Select
    End Function

    ''' <summary>Human-readable name of an active stack (DeviceBase.Type).</summary>
    Public Shared Function StackTypeName(stackType As Integer) As String
        Select Case stackType
            Case 0 : Return "No device"                 'DT_NoDevice
            Case 1 : Return "micro STACK SWITCH"        'micro STACK SWITCH
            Case 2 : Return "WX0B STACK MASTER"         'WX0B STACK MASTER
            Case 3 : Return "WX0B STACK MATCH"          'WX0B STACK MATCH
            Case 5 : Return "WX0B FOUR SQUARE"          'WX0B FOUR SQUARE
            Case 6 : Return "WX0B TRIANGLE VERTICAL ARRAY"
            Case 7 : Return "WX0B DOUBLE VERTICAL ARRAY"
            Case 8 : Return "Comtek ACB-4"              'Comtek ACB-4
            Case 9 : Return "micro STACK SWITCH QRO 3 ANT"
            Case 10 : Return "micro STACK SWITCH QRO 2 ANT"
            Case 11 : Return "N4TZ STACK DESIGN"
            Case 12 : Return "OM2KW STACK"              'OM2KW STACK
            Case 13 : Return "Comtek SYS-3"             'Comtek SYS-3
            Case 14 : Return "4 ANTENNA SWITCH"
            Case 15 : Return "Comtek STACK-2"           'Comtek STACK-2
            Case 16 : Return "Comtek PVS-2"             'Comtek PVS-2
            Case 17 : Return "Comtek RCAS-8"            'Comtek RCAS-8
            Case Else : Return $"Type 0x{stackType:X2}"
        End Select
    End Function

    ''' <summary>Vertical-array stacks (Four Square, triangle, double, Comtek
    ''' ACB-4, Comtek PVS-2).</summary>
    Public Shared Function IsVerticalArray(stackType As Integer) As Boolean
        Return stackType = 5 OrElse stackType = 6 OrElse stackType = 7 OrElse
               stackType = 8 OrElse stackType = 16 '5..8 = Four Square..Comtek ACB-4; 16 = PVS-2
    End Function
#End Region

#Region "Answer decoders"
    ''' <summary>Decodes AnsVersion; false for any other packet.</summary>
    Public Shared Function TryDecodeVersion(packet As MicroHamPacket, ByRef version As MicroHamVersion) As Boolean
        version = Nothing
        ' Index 12 is the highest byte read, hence the 13-byte minimum. Content bytes 7, 9 and 10
        ' are not decoded.
        If packet Is Nothing OrElse packet.Command <> AnsVersion OrElse packet.Content.Length < 13 Then
            Return False
        End If
        Dim c As Byte() = packet.Content
        ' The serial number is little-endian: c(5) = &h34 and c(6) = &h12 give &h1234 = 4660.
        version = New MicroHamVersion With {
                .BootloaderMinor = c(0),
                .BootloaderMajor = c(1),
                .ProductType = c(2),
                .HardwareVersion = c(3),
                .MechanicalVersion = c(4),
                .SerialNumber = c(5) Or (CInt(c(6)) << 8),
                .AppProductType = c(8),
                .AppMinor = c(11),
                .AppMajor = c(12)
            }
        Return True
    End Function

    ''' <summary>Decodes AnsStackStatus: switch positions and shadow registers.
    ''' false for any other packet.</summary>
    Public Shared Function TryDecodeStackStatus(packet As MicroHamPacket, ByRef status As StackMaxStatus) As Boolean
        status = Nothing
        ' Eight bytes minimum, one per field. Longer content is accepted and the extra bytes are
        ' ignored.
        If packet Is Nothing OrElse packet.Command <> AnsStackStatus OrElse packet.Content.Length < 8 Then
            Return False
        End If
        Dim c As Byte() = packet.Content
        status = New StackMaxStatus With {
                .Aux = c(0),
                .BopIndex = c(1),
                .Rx = c(2),
                .Tx = c(3),
                .Flags = c(4),
                .LedShadow = c(5),
                .MixShadow = c(6),
                .OutShadow = c(7)
            }
        Return True
    End Function

    ''' <summary>Decodes AnsReadConfig into the returned address and byte
    ''' range.  false for any other packet.</summary>
    Public Shared Function TryDecodeReadConfig(packet As MicroHamPacket, ByRef address As Integer, ByRef data As Byte()) As Boolean
        address = 0
        data = Nothing
        If packet Is Nothing OrElse packet.Command <> AnsReadConfig OrElse packet.Content.Length < 2 Then
            Return False
        End If
        ' The first two content bytes echo the address, low byte first, and the rest is the data.
        ' Content of exactly two bytes yields an empty array, not Nothing.
        address = packet.Content(0) Or (CInt(packet.Content(1)) << 8)
        ' A bound of Length - 3 gives Length - 2 elements, which is everything after the address.
        data = New Byte(packet.Content.Length - 3) {}
        Array.Copy(packet.Content, 2, data, 0, data.Length)
        Return True
    End Function

    ''' <summary>Decodes the 148-byte Stack Max EEPROM read from address 0
    ''' (the configuration region).  Returns Nothing when fewer than 148 bytes
    ''' were supplied.</summary>
    Public Shared Function DecodeConfig(eeprom As Byte()) As StackMaxConfigRecord
        ' The layout ends with four 24-byte descriptions at 52..147 (52 + 4 × 24 = 148), so 148
        ' bytes is the smallest record that covers every field.
        If eeprom Is Nothing OrElse eeprom.Length < 148 Then
            Return Nothing
        End If
        ' Only the low nibble of byte 1 holds antenna bits. The inhibit time is little-endian in
        ' bytes 2 and 3.
        Dim config As New StackMaxConfigRecord With {
                .StackType = eeprom(0),
                .EnabledAntennas = eeprom(1) And &HF,
                .InhibitTimeMs = eeprom(2) Or (CInt(eeprom(3)) << 8),
                .Flags = eeprom(4),
                .Flags2 = eeprom(5),
                .EnabledAux = eeprom(6)
            }
        ' The count byte is capped at 4 because only bytes 8..11 hold the BOP list; the labels
        ' start at 12.
        Dim bopCount As Integer = Math.Min(4, CInt(eeprom(7)))
        For i As Integer = 0 To bopCount - 1
            config.BopList.Add(eeprom(8 + i))
        Next
        For i As Integer = 0 To 3
            ' Labels are 4 × 5 bytes, at 12..31 for base labels and at 32..51 for memory labels.
            config.BaseLabels(i) = AsciiField(eeprom, 12 + i * 5, 5)
            config.MemoryLabels(i) = AsciiField(eeprom, 32 + i * 5, 5)
            config.MemoryDescriptions(i) = AsciiField(eeprom, 52 + i * 24, 24)
        Next
        Return config
    End Function

    Private Shared Function AsciiField(data As Byte(), offset As Integer, length As Integer) As String
        Dim sb As New StringBuilder(length)
        ' The upper bound is clamped to the array, so a field running past the end is cut short
        ' instead of throwing.
        For i As Integer = offset To Math.Min(data.Length - 1, offset + length - 1)
            Dim b As Byte = data(i)
            ' A 0 or &hFF byte ends the field early. Bytes outside printable ASCII 32..126 are
            ' skipped rather than replaced, and the result is trimmed.
            If b = 0 OrElse b = &HFF Then Exit For
            If b >= 32 AndAlso b < 127 Then sb.Append(ChrW(b))
        Next
        Return sb.ToString().Trim()
    End Function

    ''' <summary>Hex dump for the communication log, e.g. "EE D6 00 D6 00".</summary>
    Public Shared Function Hex(data As Byte()) As String
        If data Is Nothing Then Return ""
        Dim sb As New StringBuilder(data.Length * 3)
        For i As Integer = 0 To data.Length - 1
            If i > 0 Then sb.Append(" "c)
            sb.Append(data(i).ToString("X2"))
        Next
        Return sb.ToString()
    End Function
#End Region

End Class
End Namespace
