' Holds the values decoded from one telemetry frame and derives mode views from the raw mode byte.
' ClassAcomSProtocol.TryDecodeTelemetry fills every property in one initializer. Mode takes the
' high nibble of ModeByte. The Is* properties and ModeName then compare that nibble with the
' protocol's mode constants, or with 7 for transmit.
Imports System

Namespace CW1
''' <summary>
''' Decoded contents of an ACOM Serial Protocol telemetry frame (message 0x2F,
''' always 72 bytes).
''' </summary>
Public NotInheritable Class AcomSTelemetry
    Public Property ModeByte As Integer
    Public Property Flags1 As Integer
    Public Property Flags2 As Integer

    ' Power / measurements
    Public Property DcPowerW As Double
    ''' <summary>
    ''' Unscaled value from bytes 16-17. ClassAcomSProtocol.TemperatureOffset gives a separate
    ''' model-dependent Kelvin offset.
    ''' </summary>
    Public Property TemperatureRaw As Integer
    Public Property DrivePowerW As Double
    ''' <summary>
    ''' Forward and reflected power are whole watts with no scaling, unlike drive and DC power,
    ''' which are divided by 10.
    ''' </summary>
    Public Property ForwardPowerW As Integer
    Public Property ReflectedPowerW As Integer
    Public Property Swr As Double
    Public Property HvVolts As Double
    Public Property DrainCurrentA As Double
    Public Property FrequencyKhz As Integer

    ' Soft-fault error indicator (byte 66 / bytes 67-68)
    Public Property ErrorCode As Integer
    ''' <summary>
    ''' Read from bytes 67-68 whatever the error byte holds, so it is only meaningful when ErrorCode
    ''' is not -1.
    ''' </summary>
    Public Property ErrorParameter As Integer

    ' Byte 69
    Public Property FanSpeed As Integer
    Public Property LpfChannel As Integer

    ' Byte 70
    Public Property ErrorIsLastHardFault As Boolean

    ' ---- Derived views ----

    Public ReadOnly Property Mode As Integer
        Get
            ' The shift binds tighter than And, so this is (ModeByte >> 4) And 15. For example,
            ' 0x65 gives mode 6 and 162 (0xA2) gives mode 10.
            Return ModeByte >> 4 And &HF
        End Get
    End Property

    Public ReadOnly Property IsStandby As Boolean
        Get
            Return Mode = ClassAcomSProtocol.ModeStandby
        End Get
    End Property

    Public ReadOnly Property IsOperate As Boolean
        Get
            ' Transmit counts as operating, so this stays True while the amplifier is keyed.
            Return Mode = ClassAcomSProtocol.ModeOperate OrElse Mode = 7 ' 7 = TRANSMIT
        End Get
    End Property

    Public ReadOnly Property IsTransmitting As Boolean
        Get
            Return Mode = 7
        End Get
    End Property

    Public ReadOnly Property IsAtac As Boolean
        Get
            Return Mode = ClassAcomSProtocol.ModeAtac
        End Get
    End Property

    Public ReadOnly Property IsTurningOff As Boolean
        Get
            Return Mode = ClassAcomSProtocol.ModeTurnOff
        End Get
    End Property

    ''' <summary>True when Flags1 bit 4 reports a power-on request from RS-232.</summary>
    Public ReadOnly Property PoweredOnByRs232 As Boolean
        Get
            ' Flags1 is a little-endian value from bytes 4-5, so mask 0x10 tests bit 4 of byte 4.
            Return (Flags1 And &H10) <> 0
        End Get
    End Property

    Public ReadOnly Property ModeName As String
        Get
            Select Case Mode
                Case 1 : Return "RESET"
                Case 2 : Return "INIT"
                Case 3 : Return "DEBUG"
                Case 4 : Return "SERVICE"
                Case 5 : Return "STANDBY"
                Case 6 : Return "OPERATE"
                Case 7 : Return "TRANSMIT"
                Case 8 : Return "TUNE"
                Case 9 : Return "MENU"
                ' Mode 10 is split by the whole byte: exactly 162 reads COOLING, and any other low
                ' nibble with mode 10 reads OFF.
                Case 10 : Return If(ModeByte = 162, "COOLING", "OFF")
                Case Else : Return "UNKNOWN"
            End Select
        End Get
    End Property
End Class
End Namespace
