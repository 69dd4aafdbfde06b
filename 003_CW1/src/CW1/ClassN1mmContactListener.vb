' Listens on a loopback UDP port for the logger's XML contact broadcasts, turns each datagram into
' an N1mmContact and raises ContactReceived for it. It also reads or edits the logger's ini file
' so those broadcasts reach the port. Start opens the socket and runs ReceiveLoopAsync on the
' thread pool, which calls Parse for every datagram until StopListening cancels the token and
' disposes the socket. The ini helpers share ReadBroadcastIni and AddressesReachUs.
' IsBroadcastSetUp and DescribeBroadcastSetup only read the file, while EnableContactBroadcast
' backs it up, writes the address and enable keys, then re-reads it to confirm.
Option Explicit On
Option Strict On

Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml.Linq

Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Threading.Tasks

Namespace CW1

''' <summary>
''' Holds one contact message. Every field starts blank and Parse fills it trimmed, so members never
''' need null checks.
''' </summary>
Public Class N1mmContact
    Public Property Kind As String = ""
    Public Property CallSign As String = ""
    Public Property OldCall As String = ""
    Public Property Snt As String = ""
    Public Property Rcv As String = ""
    Public Property SntNr As String = ""
    Public Property RcvNr As String = ""
    Public Property Exchange1 As String = ""
    Public Property Zone As String = ""
    Public Property ContestName As String = ""
    Public Property Timestamp As String = ""
    Public Property OldTimestamp As String = ""

    ''' <summary>
    ''' Identifies a log entry by time and call; a Timestamp of 1200 and a CallSign of K1ABC give
    ''' "1200|K1ABC".
    ''' </summary>
    Public ReadOnly Property EntryKey As String
        Get
            Return $"{Timestamp}|{CallSign}"
        End Get
    End Property

    ''' <summary>
    ''' Built the same way from the Old fields, so a replace or delete message can be matched to the
    ''' key an earlier EntryKey produced.
    ''' </summary>
    Public ReadOnly Property OldEntryKey As String
        Get
            Return $"{OldTimestamp}|{OldCall}"
        End Get
    End Property

    ''' <summary>
    ''' Picks the received exchange by contest id, compared case-insensitively with null treated as
    ''' blank. normalize maps blank or "0" to "", so a cqww zone of "0" falls back to Exchange1,
    ''' while a zone of " 14 " returns "14".
    ''' </summary>
    Public Function ReceivedField1(ByVal contestId As String) As String
        Dim normalize = Function(v As String) If(String.IsNullOrWhiteSpace(v) OrElse v.Trim() = "0", "", v.Trim())

        Select Case If(contestId, "").ToLowerInvariant()
            Case "cqww"
                Dim zoneValue = normalize(Zone)
                Return If(zoneValue.Length > 0, zoneValue, Exchange1.Trim())
            ' For wpx the received number field is used first, again falling back to Exchange1
            ' when it is blank or "0".
            Case "wpx"
                Dim prefix = normalize(RcvNr)
                Return If(prefix.Length > 0, prefix, Exchange1.Trim())
            Case Else
                Return Exchange1.Trim()
        End Select
    End Function
End Class

''' <summary>
''' Owns one socket and one cancellation source at a time; Start and StopListening replace both
''' together.
''' </summary>
Public NotInheritable Class ClassN1mmContactListener
    Implements IDisposable

    Public Const DefaultPort As Integer = 12060

    ''' <summary>
    ''' Raised on the thread-pool thread running the receive loop, not on the caller's thread, so
    ''' handlers that touch UI must marshal themselves.
    ''' </summary>
    Public Event ContactReceived(ByVal contact As N1mmContact)

    Private _udp As UdpClient
    Private _cts As CancellationTokenSource

    ''' <summary>
    ''' SetLastError lets Marshal.GetLastWin32Error report why a write failed.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="WritePrivateProfileString", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function WritePrivateProfileString(ByVal section As String,
                                                     ByVal key As String,
                                                     ByVal value As String,
                                                     ByVal fileName As String) As Boolean
    End Function

    Private Const IniFileName As String = "N1MM Logger.ini"
    Private Const BroadcastSection As String = "ExternalBroadcast"
    Private Const EnableKey As String = "IsBroadcastContact"
    Private Const AddressKey As String = "BroadcastContactAddr"

    ''' <summary>
    ''' Returns "" once listening has begun, or a message when binding the port fails. Any earlier
    ''' listener is stopped first, so a second Start simply rebinds.
    ''' </summary>
    Public Function Start(Optional ByVal port As Integer = DefaultPort) As String
        StopListening()
        Try
            ' Binding to loopback means only datagrams sent from this machine arrive.
            _udp = New UdpClient(New IPEndPoint(IPAddress.Loopback, port))
        Catch ex As SocketException
            Return $"UDP PORT {port} IS IN USE BY ANOTHER PROGRAM"
        End Try
        _cts = New CancellationTokenSource()
        Dim token = _cts.Token
        ' The loop gets its own copies of the client and token, so StopListening clearing the
        ' fields does not pull them out from under it.
        Dim client = _udp
        Task.Run(Function() ReceiveLoopAsync(client, token))
        Return ""
    End Function

    ''' <summary>
    ''' Cancelling first and then disposing makes a pending receive end with one of the exceptions
    ''' the loop treats as exit. Both calls are wrapped, so this can run twice or before Start.
    ''' </summary>
    Public Sub StopListening()
        Try : _cts?.Cancel() : Catch : End Try
        Try : _udp?.Dispose() : Catch : End Try
        _cts = Nothing
        _udp = Nothing
    End Sub

    ''' <summary>
    ''' Returns Nothing for anything that is not well-formed XML with one of the three contact
    ''' roots. The cheap substring test skips the XML parser for unrelated broadcasts.
    ''' </summary>
    Public Shared Function Parse(ByVal xml As String) As N1mmContact
        If String.IsNullOrWhiteSpace(xml) OrElse xml.IndexOf("contact", StringComparison.OrdinalIgnoreCase) < 0 Then
            Return Nothing
        End If

        Dim root As XElement
        Try
            root = XDocument.Parse(xml).Root
        Catch
            Return Nothing
        End Try

        If root Is Nothing Then
            Return Nothing
        End If

        ' Kind holds the lowercased root name, so consumers compare it against "contactinfo",
        ' "contactreplace" or "contactdelete".
        Dim kind = root.Name.LocalName.ToLowerInvariant()
        If kind <> "contactinfo" AndAlso kind <> "contactreplace" AndAlso kind <> "contactdelete" Then
            Return Nothing
        End If

        ' Looks only at direct children of the root, matching names case-insensitively and taking
        ' the first match; a missing element yields "".
        Dim value = Function(ByVal name As String) As String
                        Dim element = root.Elements().FirstOrDefault(Function(e) String.Equals(e.Name.LocalName, name, StringComparison.OrdinalIgnoreCase))
                        Return If(element?.Value, "").Trim()
                    End Function

        Return New N1mmContact With {
            .Kind = kind,
            .CallSign = value("call").ToUpperInvariant(),
            .OldCall = value("oldcall").ToUpperInvariant(),
            .Snt = value("snt"),
            .Rcv = value("rcv"),
            .SntNr = value("sntnr"),
            .RcvNr = value("rcvnr"),
            .Exchange1 = value("exchange1").ToUpperInvariant(),
            .Zone = value("zone"),
            .ContestName = value("contestname"),
            .Timestamp = value("timestamp"),
            .OldTimestamp = value("oldtimestamp")
            }
    End Function

    ''' <summary>
    ''' Result of one ini scan, recording the section where each key was last seen so that writes go
    ''' back to that same section.
    ''' </summary>
    Private Structure BroadcastIni
        Public Found As Boolean
        Public Enabled As Boolean
        Public Addresses As String
        Public EnableSection As String
        Public AddressSection As String
    End Structure

    ''' <summary>
    ''' Both sections default to ExternalBroadcast, so a file lacking a key gets it written there.
    ''' Each matching key line replaces the earlier value, so the last occurrence anywhere in the
    ''' file wins, and its section is the nearest header above it.
    ''' </summary>
    Private Shared Function ReadBroadcastIni(ByVal ini As String) As BroadcastIni
        Dim result As BroadcastIni
        result.Addresses = ""
        result.EnableSection = BroadcastSection
        result.AddressSection = BroadcastSection
        If Not IO.File.Exists(ini) Then
            Return result
        End If
        result.Found = True
        Dim current = BroadcastSection
        For Each raw In IO.File.ReadLines(ini)
            Dim line = raw.Trim()
            ' The length test skips "[]", so an empty header does not become the current section.
            If line.StartsWith("["c) AndAlso line.EndsWith("]"c) AndAlso line.Length > 2 Then
                current = line.Substring(1, line.Length - 2)
            ElseIf line.StartsWith(EnableKey & "=", StringComparison.OrdinalIgnoreCase) Then
                result.Enabled = String.Equals(line.Substring(line.IndexOf("="c) + 1).Trim(), "True", StringComparison.OrdinalIgnoreCase)
                result.EnableSection = current
            ElseIf line.StartsWith(AddressKey & "=", StringComparison.OrdinalIgnoreCase) Then
                result.Addresses = line.Substring(line.IndexOf("="c) + 1).Trim()
                result.AddressSection = current
            End If
        Next
        Return result
    End Function

    Private Shared Function AddressesReachUs(ByVal addresses As String, ByVal port As Integer) As Boolean
        If addresses.Length = 0 OrElse String.Equals(addresses, "Use_Default", StringComparison.OrdinalIgnoreCase) Then
            Return port = DefaultPort
        End If
        Dim portSuffix = $":{port}"
        Return addresses.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries) _
            .Any(Function(a) a.EndsWith(portSuffix, StringComparison.Ordinal) AndAlso
                (a.StartsWith("127.0.0.1:") OrElse a.StartsWith("localhost:", StringComparison.OrdinalIgnoreCase)))
    End Function

    ''' <summary>
    ''' Returns True if N1MM Logger is already set up to broadcast contacts to port
    ''' (or no ini file was found in the folder given, meaning we cannot say either way).
    ''' </summary>
    Public Shared Function IsBroadcastSetUp(ByVal userDir As String, Optional ByVal port As Integer = DefaultPort) As Boolean
        Try
            Dim ini = IO.Path.Combine(If(userDir, ""), IniFileName)
            Dim broadcast = ReadBroadcastIni(ini)
            ' A missing file, or any exception during reading, counts as set up, so a warning
            ' appears only when the file was read and shows a problem.
            Return Not broadcast.Found OrElse (broadcast.Enabled AndAlso AddressesReachUs(broadcast.Addresses, port))
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' A blank string means N1MM Logger is broadcasting to port (or its ini is not there to read);
    ''' otherwise a sentence telling the operator what to change before any contacts will come in.
    ''' </summary>
    Public Shared Function DescribeBroadcastSetup(ByVal userDir As String, Optional ByVal port As Integer = DefaultPort) As String
        If IsBroadcastSetUp(userDir, port) Then Return ""
        Return $"N1MM+ DOES NOT BROADCAST CONTACTS TO 127.0.0.1:{port} — IN N1MM+: CONFIG > CONFIGURE PORTS > " &
               $"BROADCAST DATA, TICK CONTACTS AND ADD 127.0.0.1:{port}, OR DX ARENA CANNOT SEE YOUR N1MM+ LOG"
    End Function

    ''' <summary>
    ''' How we tell whether N1MM Logger is running, isolated so the write path can be
    ''' exercised without it open: N1MM+ keeps its ini in memory and writes it back when it closes.
    ''' </summary>
    Friend Shared Property N1mmRunningCheck As Func(Of Boolean) = AddressOf IsN1mmProcessRunning

    ''' <summary>
    ''' Goes through N1mmRunningCheck, so a replacement delegate decides the answer.
    ''' </summary>
    Public Shared Function IsN1mmRunning() As Boolean
        Return N1mmRunningCheck.Invoke()
    End Function

    ''' <summary>
    ''' Every returned Process object is disposed, even though only the count is needed.
    ''' </summary>
    Private Shared Function IsN1mmProcessRunning() As Boolean
        Dim processes = Process.GetProcessesByName("N1MMLogger.net")
        Try
            Return processes.Length > 0
        Finally
            For Each p In processes
                p.Dispose()
            Next
        End Try
    End Function

    ''' <summary>
    ''' Switches on N1MM Logger's broadcast to port in its ini file. Returns a blank
    ''' string on success, otherwise a short reason. The ini is not changed when
    ''' N1MM+ is open, since it keeps its ini in memory and writes it back out when
    ''' it closes — which would quietly undo the switch.
    ''' </summary>
    Public Shared Function EnableContactBroadcast(ByVal userDir As String, Optional ByVal port As Integer = DefaultPort) As String
        Dim ini = IO.Path.Combine(If(userDir, ""), IniFileName)
        If Not IO.File.Exists(ini) Then
            Return "N1MM Logger.ini was not found in the N1MM+ user folder."
        End If
        If IsN1mmRunning() Then
            Return "Close N1MM+ first. It saves its settings when it closes and would undo the change."
        End If
        Try
            ' Reading before the backup supplies the sections and the current address list that
            ' the writes build on.
            Dim before = ReadBroadcastIni(ini)
            Dim backup = ini & ".before-openshack"
            ' The backup is made only once, so later runs keep the first untouched copy.
            If Not IO.File.Exists(backup) Then
                IO.File.Copy(ini, backup)
            End If
            Dim target = $"127.0.0.1:{port}"
            Dim addresses = before.Addresses
            If addresses.Length = 0 OrElse String.Equals(addresses, "Use_Default", StringComparison.OrdinalIgnoreCase) Then
                addresses = target
            ElseIf Not AddressesReachUs(addresses, port) Then
                addresses += " " & target
            End If
            ' The address is written before the enable flag. If either call fails, the Win32 error
            ' code is reported and the verify step is skipped.
            If Not WritePrivateProfileString(before.AddressSection, AddressKey, addresses, ini) OrElse
               Not WritePrivateProfileString(before.EnableSection, EnableKey, "True", ini) Then
                Return "Windows did not let OpenShack write N1MM Logger.ini (error " & Marshal.GetLastWin32Error() & ")."
            End If
        Catch ex As Exception
            Return "Changing N1MM Logger.ini failed: " & ex.Message
        End Try
        ' Re-reading through IsBroadcastSetUp confirms the keys landed where ReadBroadcastIni will
        ' find them.
        Return If(IsBroadcastSetUp(userDir, port), "", "The change did not verify. Please switch on Contacts in N1MM+ yourself.")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        StopListening()
    End Sub

    ''' <summary>
    ''' Each pass awaits one datagram, decodes it as UTF-8 and raises the event only when Parse
    ''' returns a contact. Cancellation or a disposed socket ends the loop, while a socket error
    ''' skips that receive and keeps listening. The token is checked again after each datagram.
    ''' </summary>
    Private Async Function ReceiveLoopAsync(ByVal client As UdpClient, ByVal token As CancellationToken) As Task
        Do
            Dim xml As String
            Try
                Dim result = Await client.ReceiveAsync(token).ConfigureAwait(False)
                xml = Encoding.UTF8.GetString(result.Buffer)
            Catch ex As OperationCanceledException
                Exit Do
            Catch ex As ObjectDisposedException
                Exit Do
            Catch ex As SocketException
                Continue Do
            End Try
            Dim contact = Parse(xml)
            If contact IsNot Nothing Then
                RaiseEvent ContactReceived(contact)
            End If
        Loop While Not token.IsCancellationRequested
    End Function

End Class

End Namespace
