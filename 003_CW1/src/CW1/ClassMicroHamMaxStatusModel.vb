Namespace CW1

''' <summary>Version data from the Version Retrieval (command &hD3, answer
''' &hB3).</summary>
Public NotInheritable Class MicroHamVersion
    Public Property BootloaderMinor As Integer        'BootloaderVersionMinor
    Public Property BootloaderMajor As Integer        'BootloaderVersionMajor
    Public Property ProductType As Integer            'ProductType
    Public Property HardwareVersion As Integer        'HardwareVersion
    Public Property MechanicalVersion As Integer      'MechanicalVersion
    Public Property SerialNumber As Integer           'data[5] LSB data[6] MSB
    Public Property AppProductType As Integer         'ApplicationProductType
    Public Property AppMinor As Integer               'ApplicationVersionMinor; bit 7 = beta
    Public Property AppMajor As Integer               'ApplicationVersionMajor

    Public ReadOnly Property FirmwareText As String
        Get
            ' Bit 7 of the minor byte flags a beta and is masked off before printing. AppMajor 2
            ' with AppMinor &h85 gives "2.5 beta". The minor is not zero-padded, so minor 5 prints
            ' as "2.5" and minor 50 as "2.50".
            Dim beta As Boolean = (AppMinor And &H80) <> 0
            Return $"{AppMajor}.{AppMinor And &H7F}{If(beta, " beta", "")}"
        End Get
    End Property
End Class

''' <summary>Stack Max status from the Stack Status Request (command &hD6,
''' answer &hB6).</summary>
Public NotInheritable Class StackMaxStatus
    Public Property Aux As Integer       'AuxSwitch / content[0]
    Public Property BopIndex As Integer  'BopIndex / content[1]
    Public Property Rx As Integer        'StackIndexRx / content[2]
    Public Property Tx As Integer        'StackIndexTx / content[3]
    Public Property Flags As Integer     'flags / content[4]
    Public Property LedShadow As Integer 'ledShadow / content[5]
    Public Property MixShadow As Integer 'mixShadow / content[6]
    Public Property OutShadow As Integer 'outShadow / content[7]

    Public ReadOnly Property SplitActive As Boolean
        Get
            ' Bit 7 of the aux byte reports Tx/Rx split, while the low nibble (AuxMask) holds the
            ' aux switch bits, so the two must be masked apart.
            Return (Aux And &H80) <> 0
        End Get
    End Property
    Public ReadOnly Property AuxMask As Integer
        Get
            Return Aux And &HF
        End Get
    End Property
    Public ReadOnly Property PttActive As Boolean
        Get
            Return (Flags And &H4) <> 0
        End Get
    End Property
    Public ReadOnly Property ChangePending As Boolean
        Get
            ' This covers bits 0 and 1 of the flags byte; either one set counts as pending.
            Return (Flags And &H3) <> 0
        End Get
    End Property
    ''' <summary>The active antenna selection: with Tx/Rx split and PTT
    ''' active, the state is taken from stackIndexTx, else stackIndexRx.</summary>
    Public ReadOnly Property ActiveSelection As Integer
        Get
            ' Tx is reported only while split and PTT are both active. In every other case Rx is
            ' the selection.
            Return If(SplitActive AndAlso PttActive, Tx, Rx)
        End Get
    End Property
End Class

''' <summary>The configuration fields of the 148-byte Stack Max EEPROM
''' (config region 0..147).</summary>
Public NotInheritable Class StackMaxConfigRecord
    Public Property StackType As Integer          'EEPROM_CONFIG_STACK_TYPE; enum StackTypes
    Public Property EnabledAntennas As Integer    'EEPROM_CONFIG_ENABLED_ANTENNAS
    Public Property InhibitTimeMs As Integer      '2 bytes, ms
    Public Property Flags As Integer              'EEPROM_CONFIG_FLAGS
    Public Property Flags2 As Integer             'EEPROM_CONFIG_FLAGS2
    Public Property EnabledAux As Integer         'EEPROM_CONFIG_ENABLED_AUX
    Public ReadOnly Property BopList As New List(Of Integer)

    Public ReadOnly Property BaseLabels As String() = {"", "", "", ""}
    Public ReadOnly Property MemoryLabels As String() = {"", "", "", ""}
    Public ReadOnly Property MemoryDescriptions As String() = {"", "", "", ""}

    Public ReadOnly Property SplitEnabled As Boolean
        Get
            ' These are the EEPROM config flags (bit 2 split, bit 1 memory mode), not the status
            ' Flags byte decoded by StackMaxStatus.
            Return (Flags And &H4) <> 0
        End Get
    End Property
    Public ReadOnly Property MemoryModeEnabled As Boolean
        Get
            Return (Flags And &H2) <> 0
        End Get
    End Property
    ''' <summary>Antenna bits selectable by command events.  Vertical-array
    ''' stacks select from the whole array even when EnabledAntennas leaves
    ''' some bits clear.</summary>
    Public ReadOnly Property SelectableMask As Integer
        Get
            ' A Four Square (type 5) with EnabledAntennas = 3 still returns 15. A non-array stack
            ' with EnabledAntennas = &h13 returns 3.
            Return If(ClassMicroHamDeviceProtocol.IsVerticalArray(StackType), 15, EnabledAntennas And 15)
        End Get
    End Property
    ''' <summary>Antennas that may use AUX: micro STACK SWITCH and its QRO
    ''' variants use EnabledAux gated by EnabledAntennas; WX0B STACK MATCH
    ''' allows all enabled antennas when AUX bit 0 is enabled; other stacks
    ''' allow none.</summary>
    Public ReadOnly Property AuxAllowedMask As Integer
        Get
            Select Case StackType
                Case 1 '    micro STACK SWITCH
                    ' Example: EnabledAux 0110 and EnabledAntennas 0011 give 0010.
                    Return EnabledAux And EnabledAntennas And 15
                Case 3 '    WX0B STACK MATCH
                    ' Only bit 0 of EnabledAux matters here; it switches all enabled antennas on
                    ' or off together.
                    Return If((EnabledAux And 1) <> 0, EnabledAntennas And 15, 0)
                Case 9, 10 'micro STACK SWITCH QRO 3/2 antenna
                    Return EnabledAux And EnabledAntennas And 15
                Case Else
                    Return 0
            End Select
        End Get
    End Property
End Class
End Namespace
