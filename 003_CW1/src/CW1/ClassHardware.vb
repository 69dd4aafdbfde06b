Imports System.IO.Ports
Imports System.Net.Sockets

Namespace CW1
''' <summary>
''' The app's link to its OpenShack Box: finds the Box on the configured target (USB serial or
''' TCP), reads its identity (MAC) and firmware build date, and probes its battery on the way.
''' One instance serves every program; the target itself lives in the general settings.
''' </summary>
Public NotInheritable Class ClassHardware

    Public Enum BoxSearchResult
        Found
        NotFound
        SeveralPorts
    End Enum

    Private Const BOOT_BAUD_RATE As Integer = 1200
    Private Const RENREDEX_BAUD_RATE As Integer = 115200
    Private Const BOOT_WAKE_COMMAND As String = "+++RENREDEX+++"
    Friend Const NETWORK_PORT As Integer = 7373
    Private Const READ_TIMEOUT_MS As Integer = 2000
    Private Const WAKE_SETTLE_MS As Integer = 500
    Private Const BATTERY_WAIT_MS As Integer = 500

    Private Shared ReadOnly _instance As New ClassHardware()
    ''' <summary>
    ''' The boot wake goes out once per link; a failed or closed link re-arms it.
    ''' </summary>
    Private Shared _bootWakeSent As Boolean
    Private ReadOnly _sync As New Object()
    Private _firmwareBuildDate As Date?

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Instance As ClassHardware
        Get
            Return _instance
        End Get
    End Property

    ''' <summary>The MAC the connected Box reported, "" while none answered.</summary>
    Public Property ConnectedDeviceMAC As String = ""

    ''' <summary>The build date from the Box's &lt;FW ...&gt; line, Nothing while unknown.</summary>
    Public ReadOnly Property FirmwareBuildDate As Date?
        Get
            SyncLock _sync
                Return _firmwareBuildDate
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' True when the saved settings name a target: not opted out, an IP in network mode, a port
    ''' otherwise.
    ''' </summary>
    Public ReadOnly Property HasConfiguredTarget As Boolean
        Get
            Try
                If ClassGeneralSettingsStore.DoNotUseRENREDEXBox Then Return False
                If ClassGeneralSettingsStore.HardwareConnectThroughNetwork Then
                    Return Not String.IsNullOrWhiteSpace(ClassGeneralSettingsStore.HardwareIPAddress)
                End If
                Return Not String.IsNullOrWhiteSpace(CStr(ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort))
            Catch
                Return False
            End Try
        End Get
    End Property

    Public Sub ResetBootWakeState()
        _bootWakeSent = False
    End Sub

    ''' <summary>
    ''' Looks for the Box: first on the configured target, then, for a serial set-up, on every
    ''' port present. Exactly one answering port counts as found.
    ''' </summary>
    Public Function FindBoxOnUserRequest() As BoxSearchResult
        If ClassGeneralSettingsStore.DoNotUseRENREDEXBox Then Return BoxSearchResult.NotFound
        If ClassGeneralSettingsStore.HardwareConnectThroughNetwork Then
            Return If(PerformAuthenticationNetwork(ClassGeneralSettingsStore.HardwareIPAddress),
                      BoxSearchResult.Found, BoxSearchResult.NotFound)
        End If
        Dim configured As String = ConfiguredPortName()
        If configured <> "" AndAlso PerformAuthenticationSerial(configured) Then Return BoxSearchResult.Found

        Dim answering As New List(Of String)()
        For Each name As String In SerialPort.GetPortNames()
            If String.Equals(name, configured, StringComparison.OrdinalIgnoreCase) Then Continue For
            ResetBootWakeState()
            If PerformAuthenticationSerial(name) Then answering.Add(name)
        Next
        If answering.Count > 1 Then
            ConnectedDeviceMAC = ""
            Return BoxSearchResult.SeveralPorts
        End If
        If answering.Count = 0 Then Return BoxSearchResult.NotFound
        ' The one answering port becomes the configured target.
        ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort = PortSetting(answering(0))
        ClassGeneralSettingsStore.Save()
        Return BoxSearchResult.Found
    End Function

    ''' <summary>The saved port setting holds the number only: "3" is COM3.</summary>
    Friend Shared Function ConfiguredPortName() As String
        Dim setting As String = If(CStr(ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort), "").Trim()
        If setting = "" Then Return ""
        Return If(IsNumeric(setting), "COM" & setting, setting)
    End Function

    Private Shared Function PortSetting(portName As String) As String
        If portName.StartsWith("COM", StringComparison.OrdinalIgnoreCase) AndAlso IsNumeric(portName.Substring(3)) Then
            Return portName.Substring(3)
        End If
        Return portName
    End Function

    ''' <summary>
    ''' Wakes the Box on <paramref name="portName"/> (once per link) and reads its identity. A
    ''' failure clears the identity and re-arms the wake for the next attempt.
    ''' </summary>
    Private Function PerformAuthenticationSerial(portName As String) As Boolean
        Try
            If Not _bootWakeSent Then
                Using wakePort As New SerialPort(portName, BOOT_BAUD_RATE)
                    wakePort.DtrEnable = False
                    wakePort.RtsEnable = False
                    wakePort.WriteTimeout = READ_TIMEOUT_MS
                    wakePort.Open()
                    wakePort.Write(BOOT_WAKE_COMMAND)
                    Threading.Thread.Sleep(WAKE_SETTLE_MS)
                End Using
                _bootWakeSent = True
            End If
            Dim mac As String = TrySerialExchange(portName, New String() {"FW:SHOW", "MAC:SHOW"}, "<MAC ", 1, "<ERR")
            If mac Is Nothing OrElse Not mac.StartsWith("<MAC ") Then Throw New InvalidOperationException("no Box answer on " & portName)
            ConnectedDeviceMAC = ParseMac(mac)
            Using port As SerialPort = OpenBoxPort(portName)
                ReadBatteryStatus(port)
            End Using
            Return ConnectedDeviceMAC <> ""
        Catch
            _bootWakeSent = False
            ConnectedDeviceMAC = ""
            Return False
        End Try
    End Function

    Private Function PerformAuthenticationNetwork(host As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(host) Then Throw New ArgumentException("no Box address set")
            Using client As New TcpClient()
                If Not client.ConnectAsync(host.Trim(), NETWORK_PORT).Wait(READ_TIMEOUT_MS) Then Throw New TimeoutException()
                Dim stream = client.GetStream()
                stream.ReadTimeout = READ_TIMEOUT_MS
                Dim query = Text.Encoding.ASCII.GetBytes("FW:SHOW" & vbCrLf & "MAC:SHOW" & vbCrLf)
                stream.Write(query, 0, query.Length)
                Using reader As New IO.StreamReader(stream, Text.Encoding.ASCII)
                    Do
                        Dim line As String = reader.ReadLine()
                        If line Is Nothing Then Exit Do
                        line = line.Trim()
                        NoteLine(line)
                        If line.StartsWith("<MAC ") Then
                            ConnectedDeviceMAC = ParseMac(line)
                            Return ConnectedDeviceMAC <> ""
                        End If
                    Loop
                End Using
            End Using
        Catch
        End Try
        ConnectedDeviceMAC = ""
        Return False
    End Function

    ''' <summary>
    ''' Opens <paramref name="portName"/>, sends <paramref name="commands"/> and returns the first
    ''' line that starts with <paramref name="expectPrefix"/>, or at once a line that starts with
    ''' <paramref name="refusalPrefix"/> (a Box that does not know the command). Nothing when no
    ''' such line came within the read timeout, after <paramref name="retries"/> more tries.
    ''' </summary>
    Private Function TrySerialExchange(portName As String, commands As String(), expectPrefix As String,
                                       retries As Integer, refusalPrefix As String) As String
        Using port As SerialPort = OpenBoxPort(portName)
            For attempt As Integer = 0 To Math.Max(0, retries)
                For Each command As String In commands
                    port.Write(command & vbCrLf)
                Next
                Dim deadline = Stopwatch.StartNew()
                Try
                    While deadline.ElapsedMilliseconds < READ_TIMEOUT_MS
                        Dim line As String = port.ReadLine().Trim()
                        If line = "" Then Continue While
                        NoteLine(line)
                        If line.StartsWith(expectPrefix) Then Return line
                        If refusalPrefix IsNot Nothing AndAlso line.StartsWith(refusalPrefix) Then Return line
                    End While
                Catch ex As TimeoutException
                End Try
            Next
        End Using
        Return Nothing
    End Function

    Private Shared Function OpenBoxPort(portName As String) As SerialPort
        Dim port As New SerialPort(portName, RENREDEX_BAUD_RATE) With {
            .DtrEnable = False, .RtsEnable = False, .NewLine = vbLf,
            .ReadTimeout = READ_TIMEOUT_MS, .WriteTimeout = READ_TIMEOUT_MS}
        Try
            port.Open()
            port.DiscardInBuffer()
        Catch
            port.Dispose()
            Throw
        End Try
        Return port
    End Function

    ''' <summary>
    ''' Start-up probe: asks the Box for its battery. An answer settles the app-wide summary at
    ''' once; "&lt;ERR" means a Box without battery; silence keeps the last known state.
    ''' </summary>
    Private Sub ReadBatteryStatus(port As SerialPort)
        Dim oldTimeout As Integer = port.ReadTimeout
        Try
            port.NewLine = vbLf
            port.Write("BATTERY:SHOW" & vbCrLf)
            Dim watch = Stopwatch.StartNew()
            While watch.ElapsedMilliseconds < BATTERY_WAIT_MS
                port.ReadTimeout = Math.Max(1, BATTERY_WAIT_MS - CInt(watch.ElapsedMilliseconds))
                Dim line As String = port.ReadLine().Trim()
                If line.StartsWith("<BATTERY ") Then
                    NoteLine(line)
                    Return
                End If
                If line.StartsWith("<ERR") Then
                    ClassBoxBatteryStatus.Report(Nothing, "start-up probe")
                    Return
                End If
            End While
        Catch
        Finally
            port.ReadTimeout = oldTimeout
        End Try
    End Sub

    ''' <summary>Takes the firmware date and battery state from any Box line that passes.</summary>
    Private Sub NoteLine(line As String)
        If line.StartsWith("<FW ") Then
            Dim build As Date
            Dim value As String = LineValue(line, "build")
            If Date.TryParse(value, Globalization.CultureInfo.InvariantCulture,
                             Globalization.DateTimeStyles.None, build) Then
                SyncLock _sync
                    _firmwareBuildDate = build.Date
                End SyncLock
            End If
        ElseIf line.StartsWith("<BATTERY ") Then
            ClassBoxBatteryStatus.Report(ClassBoxBatteryStatus.Parse(line), "Box link")
        End If
    End Sub

    ''' <summary>"&lt;MAC 24:6F:28:AA:BB:CC&gt;" or "&lt;MAC mac=...&gt;" gives the address.</summary>
    Private Shared Function ParseMac(line As String) As String
        Dim value As String = LineValue(line, "mac")
        If value = "" Then value = line.Substring(5).TrimEnd(">"c).Trim()
        Return value.ToUpperInvariant()
    End Function

    ''' <summary>The value of key=value or key="value" in a Box line, "" when absent.</summary>
    Private Shared Function LineValue(line As String, key As String) As String
        Dim m = Text.RegularExpressions.Regex.Match(line, "\b" & key & "=(?:""([^""]*)""|([^\s>]*))",
                                                    Text.RegularExpressions.RegexOptions.IgnoreCase)
        If Not m.Success Then Return ""
        Return If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value)
    End Function

End Class
End Namespace
