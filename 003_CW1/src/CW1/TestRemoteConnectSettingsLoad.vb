Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json

Namespace CW1
''' <summary>
''' Tests for loading the remote connection settings file. A settings file can be damaged
''' or a future version can be read by this build. Damage inside one property may cost that
''' property its value, but the other properties remain usable. Only a file that cannot be
''' understood as a whole settings object is refused.
''' </summary>
Module TestRemoteConnectSettingsLoad

    ''' <summary>
    ''' Stops at the first failed check, because the local Assert throws with its label. A returned
    ''' summary therefore always shows 0 failed.
    ''' </summary>
    Public Function RunTests() As String
        Dim passed As Integer = 0
        Dim Assert As Action(Of Boolean, String) =
            Sub(ok As Boolean, label As String)
                If Not ok Then Throw New InvalidOperationException(label)
                passed += 1
            End Sub
        ' Shared sink for calls whose skip list and reason are not checked; each such call
        ' overwrites them.
        Dim ignoredSkips As New List(Of String)
        Dim ignoredProblem As String = ""

        ' A settings file that predates a setting keeps working. The default must mean the
        ' same as in a freshly made file: the setting is off.
        Assert(Not New ClassRemoteConnectSettings().HostAudioPttDataInput, _
               "Data audio input PTT is off by default")
        ' The file names only another setting, so HostAudioPttDataInput must take the class
        ' default.
        Dim oldSettings = ClassRemoteConnectSettingsStore.ParseSettings(
            "{""HostAudioPttTransport"":""RigctldCat""}", ignoredSkips, ignoredProblem)
        Assert(oldSettings IsNot Nothing AndAlso Not oldSettings.HostAudioPttDataInput, _
               "An older file without the option loads it off")

        Dim reloaded = ClassRemoteConnectSettingsStore.ParseSettings(
            JsonConvert.SerializeObject(New ClassRemoteConnectSettings() With {.HostAudioPttDataInput = True}), ignoredSkips, ignoredProblem)
        Assert(reloaded IsNot Nothing AndAlso reloaded.HostAudioPttDataInput, _
               "Data audio input PTT survives save and load")

        Dim legacySkipped As New List(Of String)
        Dim legacyProblem As String = ""
        ' RigctldVfoMode no longer exists on the class. An unknown key is dropped silently; the
        ' skip list is only for known settings whose value cannot be read.
        Dim legacySettings = ClassRemoteConnectSettingsStore.ParseSettings(
            "{""RigctldVfoMode"":false,""RigctldCommandLine"":""-m 3073 -r COM3 -s 19200 -t 4532 -T 127.0.0.1 --vfo""}", legacySkipped, legacyProblem)
        Assert(legacySettings IsNot Nothing AndAlso legacySkipped.Count = 0, _
               "A profile with the removed RigctldVfoMode loads without a skipped setting")
        Assert(legacySettings IsNot Nothing AndAlso
               legacySettings.RigctldCommandLine = "-m 3073 -r COM3 -s 19200 -t 4532 -T 127.0.0.1 --vfo", _
               "Its rigctld command line is kept as saved")
        Assert(Not JsonConvert.SerializeObject(New ClassRemoteConnectSettings()).Contains("RigctldVfoMode"), _
               "New profiles no longer write RigctldVfoMode")
        ' The PTT value sent: release is 0 whatever the input, keying is 1, or 3 when the data
        ' audio input is chosen.
        Assert(FormRemoteConnect.GetHostRigctldPttValue(True, False) = "1", _
               "Normal PTT keys with T 1")
        Assert(FormRemoteConnect.GetHostRigctldPttValue(True, True) = "3", _
               "Data audio input PTT keys with T 3")
        Assert(FormRemoteConnect.GetHostRigctldPttValue(False, True) = "0" AndAlso
               FormRemoteConnect.GetHostRigctldPttValue(False, False) = "0", _
               "Release is T 0 either way")

        ' A new profile has no additional CAT port.
        Assert(New ClassRemoteConnectSettings().HostCatTransport = "(none)", _
               "Additional CAT port: Transport is (none) by default")

        ' The value the form shows for Transport depends on whether a port is assigned.
        Assert(FormRemoteConnect.EffectiveHostCatTransport(New ClassRemoteConnectSettings() With {.HostCatTransport = "COM"}) = "(none)", _
               "Additional CAT port: stored COM without a port is shown as (none)")
        ' A transport counts only with its port or address filled in; a port of (none) counts as
        ' empty.
        Assert(FormRemoteConnect.EffectiveHostCatTransport(New ClassRemoteConnectSettings() With {.HostCatTransport = "COM", .HostRadioCOMPort = "(none)"}) = "(none)", _
               "Additional CAT port: stored COM with port (none) is shown as (none)")
        Assert(FormRemoteConnect.EffectiveHostCatTransport(New ClassRemoteConnectSettings() With {.HostCatTransport = "COM", .HostRadioCOMPort = "COM7"}) = "COM", _
               "Additional CAT port: stored COM with a port stays COM")
        Assert(FormRemoteConnect.EffectiveHostCatTransport(New ClassRemoteConnectSettings() With {.HostCatTransport = "TCP"}) = "(none)", _
               "Additional CAT port: stored TCP without an address is shown as (none)")
        Assert(FormRemoteConnect.EffectiveHostCatTransport(New ClassRemoteConnectSettings() With {.HostCatTransport = "TCP", .HostRadioTCPIP = "192.168.1.20"}) = "TCP", _
               "Additional CAT port: stored TCP with an address stays TCP")
        ' Loading must not remove an existing assignment.
        Dim assignedSettings = ClassRemoteConnectSettingsStore.ParseSettings(
            "{""HostRadioCOMPort"":""COM9"",""HostCatTransport"":""COM""}", ignoredSkips, ignoredProblem)
        Assert(assignedSettings IsNot Nothing AndAlso
               FormRemoteConnect.EffectiveHostCatTransport(assignedSettings) = "COM", _
               "Additional CAT port: an existing COM assignment survives the load")

        ' Values with no control on the form must survive a save. The form holds more
        ' preferences than it has controls for; one lost on save would go without any
        ' visible error.
        Dim waterfallKept As New ClassRemoteConnectSettings()
        waterfallKept.Waterfall.SpectrumPanelHeightPx = 140
        waterfallKept.Waterfall.OperatorPreferredBandwidthHz = 50000
        waterfallKept.Waterfall.ShowAllSpots = True
        waterfallKept.Waterfall.SpotOverlayMaxAgeMinutes = 5
        waterfallKept.Waterfall.Flex.DefaultBandwidthHz = 100000
        waterfallKept.Waterfall.Flex.HostIp = "old"
        Dim formSettings As New ClassRemoteConnectSettings()
        formSettings.Waterfall.Flex.HostIp = "new"
        ' Copies only the values without a control from the stored settings into the form's copy.
        ' HostIp has a control, so the form's "new" must win over the stored "old".
        ClassRemoteConnectSettingsStore.CopySettingsWithoutControls(waterfallKept, formSettings)
        Assert(formSettings.Waterfall.SpectrumPanelHeightPx = 140 AndAlso
               formSettings.Waterfall.OperatorPreferredBandwidthHz = 50000 AndAlso
               formSettings.Waterfall.ShowAllSpots AndAlso
               formSettings.Waterfall.SpotOverlayMaxAgeMinutes = 5, _
               "The waterfall window's preferences survive a save from the form")
        Assert(formSettings.Waterfall.Flex.DefaultBandwidthHz = 100000, _
               "The Flex start bandwidth survives a save from the form")
        Assert(formSettings.Waterfall.Flex.HostIp = "new", _
               "What the form has a control for is not overwritten")
        ' A missing stored copy leaves the form's copy as it was.
        ClassRemoteConnectSettingsStore.CopySettingsWithoutControls(Nothing, formSettings)
        Assert(formSettings.Waterfall.SpectrumPanelHeightPx = 140, _
               "Nothing known changes nothing")

        ' A file without damage must load in full.
        Dim known As New ClassRemoteConnectSettings()
        known.OperatorCallsign = "N0CALL"
        known.StartupDelaySeconds = 5
        Dim skipped As New List(Of String)
        Dim issue As String = ""
        Dim loaded = ClassRemoteConnectSettingsStore.ParseSettings(
            JsonConvert.SerializeObject(known), skipped, issue)
        Assert(loaded IsNot Nothing AndAlso loaded.OperatorCallsign = "N0CALL" AndAlso
               loaded.StartupDelaySeconds = 5, "A good file loads")
        Assert(skipped.Count = 0 AndAlso issue = "", "A good file reports nothing")

        ' A single property that cannot be read as its type does not take the others with it.
        skipped.Clear()
        ' A string where a number belongs costs only that property; loading goes on with the rest.
        loaded = ClassRemoteConnectSettingsStore.ParseSettings(
            "{""StartupDelaySeconds"":""soon"",""OperatorCallsign"":""N0CALL"",""SessionAlwaysOn"":true}",
            skipped, issue)
        Assert(loaded IsNot Nothing, "A type change does not lose the file")
        Assert(loaded.OperatorCallsign = "N0CALL" AndAlso loaded.SessionAlwaysOn, _
               "The other settings survive a type change")
        ' 0 is the class default for StartupDelaySeconds, not a value read from the file.
        Assert(loaded.StartupDelaySeconds = 0, "The changed setting keeps its default")
        Assert(skipped.Count = 1 AndAlso skipped(0) = "StartupDelaySeconds", _
               "The skipped setting is named by path")
        ' Entries are property paths only, never the rejected values.
        Assert(Not String.Join("", skipped).Contains("soon"), "The skipped list holds no values")

        ' A null for a value type costs that one setting.
        skipped.Clear()
        loaded = ClassRemoteConnectSettingsStore.ParseSettings(
            "{""StartupDelaySeconds"":null,""OperatorCallsign"":""N0CALL""}", skipped, issue)
        Assert(loaded IsNot Nothing AndAlso loaded.OperatorCallsign = "N0CALL" AndAlso
               skipped.Count = 1, "A null value type costs one setting")

        ' Content that cannot be a settings object is rejected as a whole.
        For Each broken In {"{""OperatorCallsign"":""N0CALL"",""StartupDel", "", "   ",
                             "not json", "[1,2]", "null", "{""a"":1} trailing"}
            ' The cases are a truncated object, empty and blank text, non-JSON, an array, a
            ' literal null, and an object followed by extra text. The last shows that text after a
            ' complete object is not ignored. Both outputs are reset for each case, so a reason
            ' left over from the previous one cannot pass the check.
            skipped.Clear()
            issue = ""
            loaded = ClassRemoteConnectSettingsStore.ParseSettings(broken, skipped, issue)
            Assert(loaded Is Nothing, String.Format("Damaged content is refused: [{0}]", broken))
            Assert(issue.Length > 0, String.Format("Damaged content gives a reason: [{0}]", broken))
        Next
        ' The reason is shown in the interface and written to a log, so it must not repeat
        ' any value from the file.
        ClassRemoteConnectSettingsStore.ParseSettings("{""Secret"":""hunter2", Nothing, issue)
        ' The skip list was passed as Nothing, so refusing a file must not need one.
        Assert(Not issue.Contains("hunter2"), "The reason holds no values")

        ' A file that another program still holds open is read once its lock is released.
        Dim tmp As String = Path.Combine(Path.GetTempPath(), "openshack-settings-load-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(tmp)
        Try
            Dim lockedName As String = Path.Combine(tmp, "locked.json")
            File.WriteAllText(lockedName, "{}")
            Dim readContent As String = Nothing
            ' FileShare.None holds the file exclusively, so every read attempt inside this block
            ' fails.
            Using held As New FileStream(lockedName, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                Assert(Not ClassRemoteConnectSettingsStore.TryReadAllText(lockedName, 3, 10, readContent), _
                       "A file that stays locked is reported as unreadable")
            End Using
            ' After the Using the lock is gone, so a single try with no pause must succeed.
            Assert(ClassRemoteConnectSettingsStore.TryReadAllText(lockedName, 1, 0, readContent) AndAlso readContent = "{}", _
                   "A free file reads at once")

            ' This stream is not in a Using because the task closes it after 100 ms, while the
            ' read below is already retrying. That read has to keep trying past the hold.
            Dim fs As FileStream = New FileStream(lockedName, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Dim lockHeld As Task = Task.Run(Sub()
                                                Thread.Sleep(100)
                                                fs.Dispose()
                                            End Sub)
            readContent = Nothing
            Assert(ClassRemoteConnectSettingsStore.TryReadAllText(lockedName, 20, 25, readContent) AndAlso readContent = "{}", _
                   "A short lock is retried away")
            ' Waits until the stream is closed before the folder is reused and later deleted.
            lockHeld.Wait()
            ' Backups grow with every save; of five timestamped copies only the three newest
            ' by name stay. Their write times run the other way, so only the name decides.
            Dim stamps() As String = {"20261101_100000", "20261102_100000", "20261103_100000",
                                      "20261104_100000", "20261105_100000"}
            For n As Integer = 0 To stamps.Length - 1
                Dim oldName As String = Path.Combine(tmp, String.Format("remote-connect.json.{0}.corrupt", stamps(n)))
                File.WriteAllText(oldName, "x")
                ' Each later name gets an earlier write time, n days before a fixed instant.
                ' Pruning by write time would therefore keep the wrong three.
                File.SetLastWriteTimeUtc(oldName, New DateTime(2026, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddDays(-n))
            Next
            ' The settings file and locked.json share the folder, so only files ending in .corrupt
            ' may be counted and removed.
            Dim settingsFile As String = Path.Combine(tmp, "remote-connect.json")
            File.WriteAllText(settingsFile, "{}")
            ClassRemoteConnectSettingsStore.PruneCorruptBackups(tmp, 3)
            ' Ordinal name order puts the first kept stamp at index 0 and the last at index 2.
            Dim left() As String = Directory.GetFiles(tmp, "*.corrupt").
                Select(Function(f) Path.GetFileName(f)).
                OrderBy(Function(f) f, StringComparer.Ordinal).
                ToArray()
            Assert(left.Length = 3, "Three copies stay")
            Assert(left(0).Contains("20261103") AndAlso left(2).Contains("20261105"), _
                   "The newest copies by name stay")
            Assert(File.Exists(settingsFile) AndAlso File.Exists(lockedName), _
                   "Other files are not touched")
        Finally
            Directory.Delete(tmp, True)
        End Try

        ' Reached only when no check threw, so the failed count is fixed at 0.
        Return String.Format("TestRemoteConnectSettingsLoad: {0} passed, 0 failed.", passed)
    End Function

End Module
End Namespace
