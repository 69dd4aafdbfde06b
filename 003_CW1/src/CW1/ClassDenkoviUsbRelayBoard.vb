Imports Microsoft.Win32

Namespace CW1
''' <summary>
''' Driver for one Denkovi USB 8 Relay Board, addressed purely by its FTDI serial
''' number. It talks to the relays directly through the FTDI D2XX driver, with the
''' board's FT245R in synchronous bit-bang mode, so no COM port is needed in the
''' configuration.
''' Each FT_Write is one complete relay command.
''' </summary>
Public NotInheritable Class ClassDenkoviUsbRelayBoard
    Implements IDisposable

    ''' <summary> Returned by ListDevices when the FTDI D2XX driver is not installed. </summary>
    Public Const DriverMissingText As String = "FTDI D2XX driver (ftd2xx.dll) not found. Install the FTDI CDM driver from ftdichip.com."

    Private Const FtdiDll As String = "ftd2xx.dll"
    Private Const FT_OK As UInteger = 0
    Private Const FT_DEVICE_NOT_FOUND As UInteger = 2
    Private Const FT_DEVICE_NOT_OPENED As UInteger = 3
    Private Const FT_OPEN_BY_SERIAL_NUMBER As UInteger = &H1
    Private Const FT_BITMODE_SYNC_BITBANG As Byte = &H4
    Private Const FT_PURGE_RX As UInteger = &H1
    Private Const FT_PURGE_TX As UInteger = &H2
    ''' <summary>
    ''' Bit 0 of the device flags is set while the device is open.
    ''' </summary>
    Private Const FT_FLAGS_OPENED As UInteger = &H1
    Private Const BitBangBaud As UInteger = 9600

    <Runtime.InteropServices.DllImport(FtdiDll, EntryPoint:="FT_CreateDeviceInfoList")>
    Private Shared Function FT_CreateDeviceInfoList(ByRef numDevs As UInteger) As UInteger
    End Function

    <Runtime.InteropServices.DllImport(FtdiDll, EntryPoint:="FT_GetDeviceInfoDetail")>
    Private Shared Function FT_GetDeviceInfoDetail(index As UInteger, ByRef flags As UInteger, ByRef type As UInteger,
                                                   ByRef id As UInteger, ByRef locId As UInteger,
                                                   serialNumber As Byte(), description As Byte(), ByRef handle As IntPtr) As UInteger
    End Function

    <Runtime.InteropServices.DllImport(FtdiDll, EntryPoint:="FT_OpenEx", CharSet:=Runtime.InteropServices.CharSet.Ansi)>
    Private Shared Function FT_OpenEx(<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> arg As String, flags As UInteger, ByRef handle As IntPtr) As UInteger
    End Function

    <Runtime.InteropServices.DllImport(FtdiDll, EntryPoint:="FT_Close")>
    Private Shared Function FT_Close(handle As IntPtr) As UInteger
    End Function

    <Runtime.InteropServices.DllImport(FtdiDll, EntryPoint:="FT_SetBitMode")>
    Private Shared Function FT_SetBitMode(handle As IntPtr, mask As Byte, mode As Byte) As UInteger
    End Function

    <Runtime.InteropServices.DllImport(FtdiDll, EntryPoint:="FT_GetBitMode")>
    Private Shared Function FT_GetBitMode(handle As IntPtr, ByRef pins As Byte) As UInteger
    End Function

    <Runtime.InteropServices.DllImport(FtdiDll, EntryPoint:="FT_SetBaudRate")>
    Private Shared Function FT_SetBaudRate(handle As IntPtr, baud As UInteger) As UInteger
    End Function

    <Runtime.InteropServices.DllImport(FtdiDll, EntryPoint:="FT_SetTimeouts")>
    Private Shared Function FT_SetTimeouts(handle As IntPtr, readTimeoutMs As UInteger, writeTimeoutMs As UInteger) As UInteger
    End Function

    <Runtime.InteropServices.DllImport(FtdiDll, EntryPoint:="FT_Purge")>
    Private Shared Function FT_Purge(handle As IntPtr, mask As UInteger) As UInteger
    End Function

    <Runtime.InteropServices.DllImport(FtdiDll, EntryPoint:="FT_Write")>
    Private Shared Function FT_Write(handle As IntPtr, buffer As Byte(), bytesToWrite As UInteger, ByRef bytesWritten As UInteger) As UInteger
    End Function

    ''' <summary>Description of one attached FTDI device.</summary>
    Public Class FtdiDeviceInfo
        ''' <summary>
        ''' Defaults to "" so that the Length checks in DiagnoseOpenFailure never see Nothing.
        ''' </summary>
        Public Property SerialNumber As String = ""
        Public Property Description As String = ""
        Public Property IsOpen As Boolean
    End Class

    ''' <summary>Enumerate the FTDI devices currently attached. errorText is set when the
    ''' driver is missing or listing fails.</summary>
    Public Shared Function ListDevices(ByRef errorText As String) As List(Of FtdiDeviceInfo)
        errorText = Nothing
        Dim result As New List(Of FtdiDeviceInfo)

        Try
            Dim count As UInteger
            Dim status As UInteger = FT_CreateDeviceInfoList(count)
            If status <> FT_OK Then
                errorText = $"FTDI device list failed ({StatusText(status)})."
                Return result
            End If

            ' A count of zero runs no iterations and returns an empty list.
            For index As Integer = 0 To CInt(count) - 1
                Dim flags, type, id, locId As UInteger
                ' The driver fills these buffers as zero-terminated strings. AnsiZ stops at the
                ' first zero.
                Dim serialBuf(15) As Byte
                Dim descriptionBuf(63) As Byte
                Dim handle As IntPtr = IntPtr.Zero

                status = FT_GetDeviceInfoDetail(CUInt(index), flags, type, id, locId, serialBuf, descriptionBuf, handle)
                If status <> FT_OK Then
                    ' Only the first failure is reported. The remaining devices are still listed.
                    If errorText Is Nothing Then
                        errorText = $"FTDI could not read device {index + 1} of {count} ({StatusText(status)}). Click Find to retry."
                    End If
                    Continue For
                End If

                result.Add(New FtdiDeviceInfo() With {
                    .SerialNumber = AnsiZ(serialBuf),
                    .Description = AnsiZ(descriptionBuf),
                    .IsOpen = (flags And FT_FLAGS_OPENED) <> 0
                })
            Next
        Catch ex As DllNotFoundException
            ' These three exceptions mean the DLL is absent, lacks the function, or has the wrong
            ' bitness for this process.
            errorText = DriverMissingText
        Catch ex As EntryPointNotFoundException
            errorText = DriverMissingText
        Catch ex As BadImageFormatException
            errorText = DriverMissingText
        Catch ex As Exception
            errorText = $"FTDI device list failed: {ex.Message}"
        End Try

        Return result
    End Function

    ''' <summary>Why a relay board could not be opened.</summary>
    Public Enum OpenFailureKind
        None
        InUse
        NotFound
        NotFoundOrInUse
        Other
    End Enum

    ''' <summary>
    ''' Decide why opening the relay board failed, given evidence gathered around
    ''' the failed open.
    ''' listedFree -- the board is enumerated and reports closed: the error is something else.
    ''' comPort -- the board's Windows COM name from the FTDIBUS registry block, or empty.
    ''' comPortPresent -- that COM port is listed by Windows:
    '''   present -> another program holds the board.
    '''   absent  -> the board was not found.
    ''' comPort empty -> if some FTDI device without a readable serial is open, the board
    ''' is either missing or held by another program; otherwise it was not found.
    ''' </summary>
    Public Shared Function ClassifyOpenFailure(listedFree As Boolean, comPort As String,
                                               comPortPresent As Boolean,
                                               anyOpenWithoutSerial As Boolean) As OpenFailureKind
        ' This check must come first. A board that enumerates and reports closed is neither
        ' missing nor held, so no registry evidence should override it.
        If listedFree Then
            Return OpenFailureKind.Other ' board is reachable; the error is something else
        ElseIf Not String.IsNullOrEmpty(comPort) Then
            ' A COM port that Windows still lists belongs to a board that is present, so a failed
            ' open means another program holds it.
            Return If(comPortPresent, OpenFailureKind.InUse, OpenFailureKind.NotFound)
        Else
            ' A device another program holds can be listed without its serial, so an open
            ' serial-less device might be this board.
            Return If(anyOpenWithoutSerial, OpenFailureKind.NotFoundOrInUse, OpenFailureKind.NotFound)
        End If
    End Function

    ''' <summary>The one user-facing message for an open failure. kind is the class.</summary>
    Public Shared Function DescribeOpenFailure(serialNumber As String, kind As OpenFailureKind,
                                               comPort As String, status As String) As String
        ' Stays empty when no COM name is known, so messages show no empty brackets.
        Dim where As String = If(String.IsNullOrEmpty(comPort), "", $" ({comPort})")
        Select Case kind
            Case OpenFailureKind.InUse
                ' Only InUse can reach this case, and ClassifyOpenFailure gives InUse only with a
                ' non-empty comPort.
                Return $"Relay board {serialNumber}{where} is in use by another program. Close {comPort} or the board in that program (for example a rotator or logger program)."
            Case OpenFailureKind.NotFound
                Return $"Relay board {serialNumber}{where} not found. Is it plugged in and powered?"
            Case OpenFailureKind.NotFoundOrInUse
                Return $"Relay board {serialNumber} not found or in use ({status}). Is it plugged in, and is its COM port closed in every other program?"
            Case Else
                Return $"Relay board {serialNumber} open failed ({status})."
        End Select
    End Function

    ''' <summary>Windows COM name of the relay board, from the FTDI block of the
    ''' registry (SYSTEM\CurrentControlSet\Enum\FTDIBUS). "" if it is not there.</summary>
    Public Shared Function FindComPort(serialNumber As String) As String
        If String.IsNullOrWhiteSpace(serialNumber) Then Return ""

        Try
            ' Any registry access error is swallowed by the Catch and yields "".
            Using ftdiKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\FTDIBUS")
                If ftdiKey Is Nothing Then Return ""

                For Each deviceKeyName As String In ftdiKey.GetSubKeyNames()
                    ' Example: for serial "DAE001", a key whose third part is "DAE001" or
                    ' "DAE001A" matches.
                    If Not FtdiBusKeyMatchesSerial(deviceKeyName, serialNumber) Then Continue For
                    Using deviceKey As RegistryKey = ftdiKey.OpenSubKey(deviceKeyName)
                        If deviceKey Is Nothing Then Continue For
                        For Each instanceKeyName As String In deviceKey.GetSubKeyNames()
                            Using paramsKey As RegistryKey = deviceKey.OpenSubKey(instanceKeyName & "\Device Parameters")
                                ' A missing parameters key gives Nothing here and is skipped. The
                                ' first instance that has a PortName wins.
                                Dim portName As String = TryCast(paramsKey?.GetValue("PortName"), String)
                                If Not String.IsNullOrWhiteSpace(portName) Then
                                    Return portName.Trim()
                                End If
                            End Using
                        Next
                    End Using
                Next
            End Using
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>Does an FTDIBUS device sub-key name carry our board's serial?
    ''' The serial is the third "+"-separated part of the key name, either bare or
    ''' with a trailing "A".</summary>
    Public Shared Function FtdiBusKeyMatchesSerial(deviceKeyName As String, serialNumber As String) As Boolean
        If String.IsNullOrEmpty(deviceKeyName) OrElse String.IsNullOrEmpty(serialNumber) Then Return False
        Dim parts As String() = deviceKeyName.Split("+"c)
        ' A key name with fewer than three parts never matches.
        If parts.Length < 3 Then Return False
        Dim deviceSerial = parts(2)
        ' Ordinal comparison, so case must match exactly.
        Return String.Equals(deviceSerial, serialNumber, StringComparison.Ordinal) OrElse
               String.Equals(deviceSerial, serialNumber & "A", StringComparison.Ordinal)
    End Function

    ''' <summary>Is this COM port present as far as Windows knows?
    ''' SerialPort.GetPortNames() also lists ports that another program has open.</summary>
    Public Shared Function IsComPortPresent(comPort As String) As Boolean
        If String.IsNullOrWhiteSpace(comPort) Then Return False
        Try
            ' Case-insensitive, so "com4" matches "COM4".
            Return System.IO.Ports.SerialPort.GetPortNames().Any(Function(p) String.Equals(p, comPort, StringComparison.OrdinalIgnoreCase))
        Catch
            Return False
        End Try
    End Function

    Private _handle As IntPtr = IntPtr.Zero
    Private _SerialNumber As String

    ''' <summary>Why the last Open failed. None until a failed open.</summary>
    Public ReadOnly Property LastOpenFailure As OpenFailureKind = OpenFailureKind.None

    ''' <summary>Windows COM name of the board when an open failed ("COM4"). "" when unknown.</summary>
    Public ReadOnly Property LastComPort As String = ""

    ''' <summary>The serial number selected for board open.</summary>
    Public ReadOnly Property SerialNumber As String
        Get
            Return _SerialNumber
        End Get
    End Property

    ''' <summary>One Denkovi USB Relay Board, addressed by its FTDI serial.</summary>
    Public Sub New(serialNumber As String)
        ' Nothing becomes "", and surrounding spaces are removed before the serial reaches
        ' FT_OpenEx.
        _SerialNumber = If(serialNumber, "").Trim()
    End Sub

    ''' <summary>Open the relay board and put its FT245R into bit-bang mode. Returns
    ''' Nothing when open, an explanation otherwise. The board is opened by its FTDI
    ''' serial number, never by a COM port.</summary>
    Public Function Open() As String
        ' An open board is not reopened, and LastOpenFailure is left unchanged.
        If IsOpen Then Return Nothing

        ' This defaults to Other so that every early return leaves a failure recorded. Only the
        ' success path resets it to None.
        _LastOpenFailure = OpenFailureKind.Other
        _LastComPort = ""

        If SerialNumber.Length = 0 Then
            Return "No relay board selected."
        End If

        Try
            Dim handle As IntPtr = IntPtr.Zero
            Dim status As UInteger = FT_OpenEx(SerialNumber, FT_OPEN_BY_SERIAL_NUMBER, handle)
            ' A zero handle counts as failure even when the status is FT_OK.
            If status <> FT_OK OrElse handle = IntPtr.Zero Then
                ' Only these two statuses run the diagnosis, which lists devices and reads the
                ' registry.
                If status = FT_DEVICE_NOT_FOUND OrElse status = FT_DEVICE_NOT_OPENED Then
                    Return DiagnoseOpenFailure(StatusText(status))
                End If
                Return DescribeOpenFailure(SerialNumber, OpenFailureKind.Other, "", StatusText(status))
            End If
            ' The handle is stored before setup so that Close() can release it when bit-bang mode
            ' is refused.
            _handle = handle

            ' Short timeouts so an occasional slow FTDI reply cannot freeze the UI.
            FT_SetTimeouts(_handle, 500, 500)
            ' The results of the timeout and baud calls are ignored. Only a bit-mode failure
            ' aborts the open.
            FT_SetBaudRate(_handle, BitBangBaud)
            ' Mask &HFF makes all eight pins outputs, one per relay.
            status = FT_SetBitMode(_handle, &HFF, FT_BITMODE_SYNC_BITBANG)
            If status <> FT_OK Then
                Close()
                Return $"Relay board {SerialNumber}: bit-bang mode refused ({StatusText(status)})."
            End If
            ' Drops stale bytes so the first relay command starts from empty buffers.
            FT_Purge(_handle, FT_PURGE_TX Or FT_PURGE_RX)
            _LastOpenFailure = OpenFailureKind.None
            Return Nothing
        Catch ex As DllNotFoundException
            ' IsOpen reads False after a driver-load failure. Other exceptions reach the caller.
            _handle = IntPtr.Zero
            Return DriverMissingText
        Catch ex As EntryPointNotFoundException
            _handle = IntPtr.Zero
            Return DriverMissingText
        Catch ex As BadImageFormatException
            _handle = IntPtr.Zero
            Return DriverMissingText
        End Try
    End Function

    Private Function DiagnoseOpenFailure(status As String) As String
        Dim deviceList As String = Nothing
        ' The listing error text is ignored. A partial list is still used as evidence.
        Dim devices = ListDevices(deviceList)
        ' The comparison is ordinal and exact against the trimmed serial. AnsiZ trims the listed
        ' serials too.
        Dim listedFree = devices.Any(Function(d) Not d.IsOpen AndAlso String.Equals(d.SerialNumber, SerialNumber, StringComparison.Ordinal))
        Dim anyOpenWithoutSerial = devices.Any(Function(d) d.IsOpen AndAlso d.SerialNumber.Length = 0)
        Dim comPort = FindComPort(SerialNumber)
        Dim comPortPresent = IsComPortPresent(comPort)
        Dim kind = ClassifyOpenFailure(listedFree, comPort, comPortPresent, anyOpenWithoutSerial)
        _LastOpenFailure = kind
        _LastComPort = comPort
        Return DescribeOpenFailure(SerialNumber, kind, comPort, status)
    End Function

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return _handle <> IntPtr.Zero
        End Get
    End Property

    ''' <summary>
    ''' Read the bit-bang pins, which are the relay bits. Nothing when the board is
    ''' not open or the read fails.
    ''' </summary>
    Public Function ReadRelays() As Byte?
        If Not IsOpen Then Return Nothing
        Dim pins As Byte = 0
        ' On a failed read, Nothing is returned, so a failure is not confused with all relays off
        ' (0).
        If FT_GetBitMode(_handle, pins) <> FT_OK Then Return Nothing
        Return pins
    End Function

    ''' <summary>Drive the relays to mask. One complete command: one byte written
    ''' to the bit-bang pins; the receive buffer is purged afterwards. True when the
    ''' byte was written.</summary>
    Public Function WriteRelays(mask As Byte) As Boolean
        If Not IsOpen Then Return False
        Dim written As UInteger = 0
        Dim status As UInteger = FT_Write(_handle, {mask}, 1, written)
        ' In synchronous bit-bang mode every written byte also puts a byte into the receive
        ' buffer. Purging after each write keeps that buffer from filling. The purge result does
        ' not affect the return value.
        FT_Purge(_handle, FT_PURGE_RX)
        Return (status = FT_OK AndAlso written = 1)
    End Function

    Public Sub Close()
        If _handle <> IntPtr.Zero Then
            Try
                ' Close errors are swallowed so that the handle is always cleared.
                FT_Close(_handle)
            Catch
            End Try
            _handle = IntPtr.Zero
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A second call does nothing because the handle is already zero.
        Close()
    End Sub

    ''' <summary>The bit-bang pin bit of relay 1..8.</summary>
    Public Shared Function RelayBit(relayNr As Integer) As Byte
        ' Relay 1 gives &H01 and relay 8 gives &H80. Relay 9 gives 256, which CByte rejects with
        ' an OverflowException.
        Return CByte(1 << (relayNr - 1))
    End Function

    ''' <summary>Eight relay positions as a string: "10101100" for relays 1, 3, 5, 6.</summary>
    Public Shared Function FormatRelays(mask As Byte) As String
        Dim sb As New Text.StringBuilder(8)
        For relayNr As Integer = 1 To 8
            ' Relay 1 is the leftmost character, so the string follows relay order rather than
            ' binary order. For example, mask &H35 gives "10101100".
            sb.Append(If((mask And RelayBit(relayNr)) <> 0, "1"c, "0"c))
        Next
        Return sb.ToString()
    End Function

    Private Shared Function AnsiZ(buffer As Byte()) As String
        ' With no zero byte, the whole buffer is taken.
        Dim length As Integer = Array.IndexOf(buffer, CByte(0))
        If length < 0 Then length = buffer.Length
        ' ASCII turns bytes above 127 into "?". Trim drops padding spaces.
        Return System.Text.Encoding.ASCII.GetString(buffer, 0, length).Trim()
    End Function

    Private Shared Function StatusText(st As UInteger) As String
        Select Case st
            Case 1 : Return "invalid handle"
            Case 2 : Return "device not found"
            Case 3 : Return "device not opened"
            Case 4 : Return "I/O error"
            Case 5 : Return "insufficient resources"
            Case 6 : Return "invalid parameter"
            ' Unlisted codes are shown by number.
            Case Else : Return $"FT_STATUS {st}"
        End Select
    End Function
End Class
End Namespace
