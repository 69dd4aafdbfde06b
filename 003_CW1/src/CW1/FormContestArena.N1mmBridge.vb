Imports System.IO

Namespace CW1
''' <summary>
''' DX Arena's N1MM+ link: with N1MM+ LINK ticked, N1MM+ in MorseRunner Mode starts the bridge
''' installed as its morserunner4.exe, and the bridge relays N1MM+'s keys, fields and commands
''' over the pipe server here. DX Arena's own transmitter state goes back as TX 1 / TX 0.
''' </summary>
Partial Public Class FormContestArena

    Private _bridgeServer As ClassN1mmBridgeServer
    ' True while the N1MM+ link is on: sessions then start in bridge mode.
    Private _bridgeLinkActive As Boolean
    ' N1MM+'s run length in minutes (its DURATION); 0 keeps the DURATION box.
    Private _bridgeDurationMinutes As Integer
    ' N1MM+'s Contact Broadcast: with it set up at link-on, the QSOs logged in N1MM+ write the log.
    Private _contactListener As ClassN1mmContactListener
    Private ReadOnly _contactReconciler As New ClassArenaContactReconciler()
    Private _n1mmLogFromBroadcast As Boolean
    ' N1MM+'s last START, with the restart's stop and wait.
    Private _bridgeStart As Task(Of Boolean)

    Private Sub ChkN1MMBridge_CheckedChanged(sender As Object, e As EventArgs)
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        If Not ChkN1MMBridge.Checked Then
            StopBridgeLink()
            Return
        End If
        If ChkLogger.Checked Then
            AppendConversation(ClassTrainerConsoleTheme.ErrorText, "· ",
                "UNTICK LOGGER LINK FIRST — ONE LOGGER LINK AT A TIME")
            ChkN1MMBridge.Checked = False
            Return
        End If
        ' The bridge must be N1MM+'s Morse Runner before N1MM+ can reach DX Arena.
        Dim userDir = If(_settings.N1mmUserDir, "")
        If userDir.Length = 0 Then
            userDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "N1MM Logger+")
        End If
        If ClassN1mmBridgeInstaller.GetState(userDir) <> N1mmBridgeInstallState.Installed Then
            Using setup = New FormN1mmBridgeSetup(userDir)
                setup.ShowDialog(Me)
                userDir = setup.CurrentUserDir
            End Using
            If ClassN1mmBridgeInstaller.GetState(userDir) <> N1mmBridgeInstallState.Installed Then
                ChkN1MMBridge.Checked = False
                Return
            End If
        End If
        _settings.N1mmUserDir = userDir
        _bridgeServer = New ClassN1mmBridgeServer()
        AddHandler _bridgeServer.ClientConnected, AddressOf BridgeServer_ClientConnected
        AddHandler _bridgeServer.ClientDisconnected, AddressOf BridgeServer_ClientDisconnected
        AddHandler _bridgeServer.CommandReceived, AddressOf BridgeServer_CommandReceived
        AddHandler _engine.TransmissionStateChanged, AddressOf BridgeServer_TransmissionStateChanged
        _bridgeServer.StartServer()
        _bridgeLinkActive = True
        _n1mmLogFromBroadcast = ClassN1mmContactListener.IsBroadcastSetUp(userDir)
        If _n1mmLogFromBroadcast Then
            _contactListener = New ClassN1mmContactListener()
            AddHandler _contactListener.ContactReceived, AddressOf ContactListener_ContactReceived
            Dim problem = _contactListener.Start()
            If problem.Length > 0 Then AppendConversation(ClassTrainerConsoleTheme.ErrorText, "· ", problem)
        End If
        AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ",
            "N1MM+ LINK ON — START MORSERUNNER MODE IN N1MM+")
    End Sub

    Private Sub StopBridgeLink()
        _bridgeLinkActive = False
        _n1mmLogFromBroadcast = False
        If _contactListener IsNot Nothing Then
            RemoveHandler _contactListener.ContactReceived, AddressOf ContactListener_ContactReceived
            _contactListener.Dispose()
            _contactListener = Nothing
        End If
        If _bridgeServer Is Nothing Then Return
        RemoveHandler _bridgeServer.ClientConnected, AddressOf BridgeServer_ClientConnected
        RemoveHandler _bridgeServer.ClientDisconnected, AddressOf BridgeServer_ClientDisconnected
        RemoveHandler _bridgeServer.CommandReceived, AddressOf BridgeServer_CommandReceived
        RemoveHandler _engine.TransmissionStateChanged, AddressOf BridgeServer_TransmissionStateChanged
        _bridgeServer.StopServer()
        _bridgeServer = Nothing
    End Sub

    ' The server raises its events on the pipe's threads; each is handed to the UI thread.
    Private Sub BridgeServer_ClientConnected(radio As String)
        PostToUi(Sub() AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ",
                                          $"N1MM+ CONNECTED ({radio.ToUpperInvariant()})"))
    End Sub

    Private Sub BridgeServer_ClientDisconnected(radio As String)
        PostToUi(Sub() AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ",
                                          $"N1MM+ DISCONNECTED ({radio.ToUpperInvariant()})"))
    End Sub

    Private Sub BridgeServer_CommandReceived(radio As String, verb As String, arg As String)
        PostToUi(Sub() OnBridgeCommand(verb, arg))
    End Sub

    Private Sub ContactListener_ContactReceived(contact As N1mmContact)
        PostToUi(Sub() OnN1mmContact(contact))
    End Sub

    ''' <summary>A QSO logged, edited or deleted in N1MM+ does the same in DX Arena's log.</summary>
    Private Sub OnN1mmContact(contact As N1mmContact)
        If contact Is Nothing OrElse Not _n1mmLogFromBroadcast Then Return
        LoggerLink_ContactApplied(contact, _contactReconciler.Apply(contact, _engine, SelectedStyle().Id))
    End Sub

    ' A QSO edited or removed (by N1MM+ or a logger) changes or leaves its row in the log grid.
    Private Sub Engine_QsoLogEntryChanged(entry As QsoLogEntry, index As Integer)
        PostToUi(Sub()
                     If index < 0 OrElse index >= DgvLog.Rows.Count Then Return
                     If entry Is Nothing Then DgvLog.Rows.RemoveAt(index) Else FormatLogRow(DgvLog.Rows(index), entry)
                 End Sub)
    End Sub

    ' Only DX Arena's own transmitter reaches N1MM+; a station sending does not.
    Private Sub BridgeServer_TransmissionStateChanged(isOwn As Boolean, active As Boolean)
        If isOwn Then _bridgeServer?.SendTx(active)
    End Sub

    ''' <summary>Acts on one verb from the bridge, as the N1MM+ command it stands for.</summary>
    Private Sub OnBridgeCommand(verb As String, arg As String)
        _engine.LogDiagnostic($"N1MM+ {verb} {arg}")
        Dim value As Integer
        Dim number = Integer.TryParse(arg, value)
        Select Case verb
            Case "KEY"
                DispatchBridgeKey(arg)
            Case "CALL"
                TxtCall.Text = arg.Trim().ToUpperInvariant()
            Case "RST"
                TxtRstR.Text = arg.Trim()
            Case "NR"
                TxtName.Text = arg.Trim().ToUpperInvariant()
            Case "MYCALL"
                TxtMyCall.Text = arg.Trim().ToUpperInvariant()
            Case "MYZONE"
                TxtMyZone.Text = arg.Trim()
            Case "WPM"
                If number Then SetWpm(value)
            Case "DURATION"
                If number Then _bridgeDurationMinutes = value
            Case "ACTIVITY"
                If number Then NudActivity.Value = Math.Min(NudActivity.Maximum, Math.Max(NudActivity.Minimum, value))
            Case "START"
                _bridgeStart = StartBridgeRunAsync(arg)
            Case "STOP", "END"
                If ActiveEngine.IsRunning Then ActiveEngine.StopSession()
            Case "BC"
                Dim parts = arg.Split(" "c)
                Dim switchOn = parts.Length > 1 AndAlso parts(1) <> "0"
                Select Case parts(0)
                    Case "QRN" : ChkQrn.Checked = switchOn
                    Case "QRM" : ChkQrm.Checked = switchOn
                    Case "QSB" : ChkQsb.Checked = switchOn
                    Case "FLUTTER" : ChkFlutter.Checked = switchOn
                    Case "LIDS" : ChkLids.Checked = switchOn
                End Select
            Case "RIT"
                StepRit(If(arg = "UP", 10, -10), "N1MM+")
            Case "BW"
                StepBw(If(arg = "UP", BwStepHz, -BwStepHz), "N1MM+")
            Case "VOL"
                NudVolume.Value = Math.Min(NudVolume.Maximum, Math.Max(NudVolume.Minimum,
                    NudVolume.Value + If(arg = "UP", NudVolume.Increment, -NudVolume.Increment)))
        End Select
        ' PITCH and AUDIO are N1MM+'s tone: DX Arena keeps its own PITCH. Its CW messages
        ' (MSGCQ, MSGTU, MSGNR) stay N1MM+'s; DX Arena sends its own key set.
    End Sub

    ''' <summary>A key N1MM+ pressed in Morse Runner, as DX Arena's own key does it.</summary>
    Private Sub DispatchBridgeKey(key As String)
        Dim fn As Integer
        If key.StartsWith("F", StringComparison.Ordinal) AndAlso Integer.TryParse(key.Substring(1), fn) Then
            SendFunctionKey(fn - 1)
            Return
        End If
        Select Case key
            Case "INSERT", "SEMICOLON"
                QuickHisCallExch()
            Case "ADD"
                ' N1MM+ has logged and wiped the call already: TU goes to the last logged call.
                If String.IsNullOrWhiteSpace(TxtCall.Text) Then SendFunctionKey(2) Else QuickTuLog()
            Case "RETURN"
                RunEsmEnter()
        End Select
    End Sub
End Class
End Namespace
