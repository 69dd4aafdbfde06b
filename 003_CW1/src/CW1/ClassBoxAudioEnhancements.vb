Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices
Imports NAudio.CoreAudioApi
Imports NAudio.CoreAudioApi.Interfaces

Namespace CW1

    ''' <summary>
    ''' Keeps the Windows audio enhancements switched off on every active box
    ''' sound card endpoint (friendly name containing "OpenShack") and on the
    ''' configured audio devices.
    ''' The switch is the property PKEY_AudioEndpoint_Disable_SysFx, read and
    ''' written through the policy config COM interface and read back after
    ''' every write.
    ''' When Windows reports an endpoint change, a run is scheduled shortly
    ''' afterwards, so a sound card plugged in later is handled as well.
    ''' </summary>
    Public NotInheritable Class ClassBoxAudioEnhancements

        ''' <summary>
        ''' The switch of the Windows audio enhancements: A property value of the
        ''' PROPERTYSTOREKEY PKEY_AudioEndpoint_Disable_SysFx set to 1 switches
        ''' the enhancements off, deleted or 0 lets Windows run them.
        ''' </summary>
        Private Shared ReadOnly DisableSysFxFormatId As New Guid("1da5d803-d492-4edd-8c23-e0c0ffee7f0e")
        Private Const DisableSysFxPropertyId As Integer = 5
        Private Const ENDPOINT_SYSFX_DISABLED As UInteger = 1
        ''' <summary>
        ''' PROPERTYSTOREKEY holding the device instance path of the
        ''' audio device driver the endpoint belongs to.
        ''' </summary>
        Private Shared ReadOnly ParentInstanceIdKey As New PropertyKey(New Guid("b3f8fa53-0004-438e-9003-51a46e139bfc"), 2)
        Private Shared ReadOnly PolicyConfigClientClsid As New Guid("870af99c-171d-4f9e-af0d-e63df40c2bc9")
        Private Const VT_EMPTY As UShort = 0
        Private Const VT_UI4 As UShort = 19
        ''' <summary>
        ''' Used as the failing HRESULT for local failures: empty id, refused write, or an exception
        ''' without a failing HRESULT.
        ''' </summary>
        Private Const E_INVALIDARG As Integer = &H80070057
        ''' <summary>
        ''' Milliseconds waited after a device notification before applying, so
        ''' Windows finished creating the audio endpoints of a freshly plugged
        ''' device.
        ''' </summary>
        Private Const DebounceMs As Integer = 1000
        ''' <summary>
        ''' Serialises every endpoint inspection and write - Windows property
        ''' writes must not interleave.
        ''' </summary>
        Private Shared ReadOnly RunLock As New Object()
        ''' <summary>
        ''' The configured audio devices by slot; their enhancements are
        ''' switched off as well.
        ''' </summary>
        Private Shared ReadOnly RemoteSelections As New Dictionary(Of String, ClassRemoteAudioDevice)
        Private Shared ReadOnly StateLock As New Object()
        ''' <summary>
        ''' Stays Nothing until a run completes; DescribeStatus shows "checking" for it.
        ''' </summary>
        Private Shared _lastStatus As IReadOnlyList(Of EndpointStatus) = Nothing
        ''' <summary>Serialises Start, Shutdown and the scheduling of runs.</summary>
        Private Shared ReadOnly LifecycleLock As New Object()
        Private Shared _started As Boolean = False
        Private Shared _shutDown As Boolean = False
        Private Shared _notificationEnumerator As MMDeviceEnumerator = Nothing
        Private Shared _notificationClient As EndpointNotificationClient = Nothing
        Private Shared _debounceTimer As Threading.Timer = Nothing
        Private Shared _pendingReason As String = ""
        Private Shared _pendingSuspended As Boolean = False
        ''' <summary>Incremented when a run is scheduled, decremented once it completed.</summary>
        Private Shared _pendingRuns As Integer = 0
        ''' <summary>Incremented when a run completed, inspected by the tests.</summary>
        Private Shared _completedRuns As Integer = 0

        Private Const UnknownWithErrorText As String = "Unknown (error, see Log tab)"

        <DllImport("ole32.dll", EntryPoint:="PropVariantClear")>
        Private Shared Function PropVariantClear(ByRef value As PolicyPropVariant) As Integer
        End Function

        ''' <summary>
        ''' All members are Shared; no instance is ever created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Raised after every run, on a thread-pool thread.
        ''' </summary>
        Public Shared Event StatusChanged As EventHandler

        ''' <summary>
        ''' Set by the tests: runs then touch no endpoint, so the tests do not
        ''' change the operating-system switch.
        ''' </summary>
        Friend Shared Property SuspendForTests As Boolean = False
        ''' <summary>Runs completed since start - polled by the tests.</summary>
        Friend Shared ReadOnly Property CompletedRunCount As Integer
            Get
                ' Volatile.Read pairs with the Interlocked increments on worker threads.
                Return Threading.Volatile.Read(_completedRuns)
            End Get
        End Property

        ''' <summary>Waits until every scheduled run completed, true on success.</summary>
        Friend Shared Function WaitForPendingRuns(timeoutMs As Integer) As Boolean
            Dim sw = Stopwatch.StartNew()

            ' Polls every 10 ms. The timeout is compared with the elapsed time, so it may be
            ' exceeded by up to one sleep.
            While Threading.Volatile.Read(_pendingRuns) > 0
                If sw.ElapsedMilliseconds > timeoutMs Then Return False
                Threading.Thread.Sleep(10)
            End While

            Return True
        End Function

        ''' <summary>
        ''' The endpoint line-up of the latest run, Nothing before the first
        ''' run completed.
        ''' </summary>
        Public Shared ReadOnly Property LastStatus As IReadOnlyList(Of EndpointStatus)
            Get
                SyncLock StateLock
                    Return _lastStatus
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Registers the endpoint notifications and starts the first run.
        ''' </summary>
        Public Shared Sub Start()
            SyncLock LifecycleLock
                ' After Shutdown, _started stays True, so a later Start returns here and registers
                ' nothing again.
                If _started Then Return
                _started = True
                _shutDown = False
            End SyncLock

            Dim enumerator As MMDeviceEnumerator = Nothing
            Try
                enumerator = New MMDeviceEnumerator()
                Dim client As New EndpointNotificationClient(AddressOf ScheduleRun)
                enumerator.RegisterEndpointNotificationCallback(client)
                SyncLock LifecycleLock
                    _notificationEnumerator = enumerator
                    _notificationClient = client
                End SyncLock
                ' The enumerator is now owned by the static fields. Clearing the local keeps the
                ' Finally below from disposing it.
                enumerator = Nothing
                Log(String.Format("Endpoint notifications registered; a box sound card plugged in later is handled {0} ms after Windows reports it.", DebounceMs))
            Catch ex As Exception
                Log(String.Format("Endpoint notification registration failed ({0}, HRESULT 0x{1:X8}): {2}; only start-up and Hardware Settings runs will apply.", ex.GetType().Name, ex.HResult, ex.Message))
            Finally
                If enumerator IsNot Nothing Then
                    Try
                        enumerator.Dispose()
                    Catch
                    End Try
                End If
            End Try

            ApplyAsync("DTM start")
        End Sub

        ''' <summary>
        ''' Stops the scheduled runs and unregisters the endpoint notifications.
        ''' </summary>
        Public Shared Sub Shutdown()
            Dim enumerator As MMDeviceEnumerator
            Dim client As EndpointNotificationClient
            SyncLock LifecycleLock
                _shutDown = True
                If _debounceTimer IsNot Nothing Then
                    _debounceTimer.Dispose()
                    _debounceTimer = Nothing
                End If
                enumerator = _notificationEnumerator
                client = _notificationClient
                _notificationEnumerator = Nothing
                _notificationClient = Nothing
            End SyncLock

            ' Unregistering happens outside LifecycleLock, because a notification callback
            ' arriving meanwhile takes that lock in ScheduleRun.
            If enumerator IsNot Nothing Then
                Try
                    enumerator.UnregisterEndpointNotificationCallback(client)
                    Log("Endpoint notifications unregistered.")
                Catch ex As Exception
                    Log(String.Format("Endpoint notification unregister failed ({0}, HRESULT 0x{1:X8}): {2}", ex.GetType().Name, ex.HResult, ex.Message))
                Finally
                    Try
                        enumerator.Dispose()
                    Catch
                    End Try
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Checks the box endpoints and switches their enhancements off on a
        ''' thread-pool thread.
        ''' </summary>
        Public Shared Function ApplyAsync(reason As String) As Task(Of IReadOnlyList(Of EndpointStatus))
            ' SuspendForTests is captured at call time, so changing it afterwards does not affect
            ' this run.
            Dim suspended = SuspendForTests
            ' The counter is incremented before the task is queued, so WaitForPendingRuns sees the
            ' run at once. RunAndPublish decrements it in its Finally.
            Threading.Interlocked.Increment(_pendingRuns)
            Return Task.Run(Of IReadOnlyList(Of EndpointStatus))(Function() RunAndPublish(reason, suspended))
        End Function

        ''' <summary>
        ''' Reads the box endpoints without writing anything.
        ''' </summary>
        Friend Shared Function ReadBoxEndpoints(reason As String) As IReadOnlyList(Of EndpointStatus)
            ' Taking RunLock makes this read wait for a run in progress. It writes nothing, and
            ' configured devices are not looked at.
            SyncLock RunLock
                Return InspectBoxEndpoints(reason, False)
            End SyncLock
        End Function

        Private Shared Function RunAndPublish(reason As String, suspended As Boolean) As IReadOnlyList(Of EndpointStatus)
            ' A suspended run publishes this empty list rather than Nothing, so LastStatus leaves
            ' its "checking" state after the first run either way.
            Dim result As IReadOnlyList(Of EndpointStatus) = New ReadOnlyCollection(Of EndpointStatus)(New List(Of EndpointStatus)())
            Try
                If suspended Then
                    Log(String.Format("Run ({0}) skipped: suspended for tests (no endpoint touched).", reason))
                Else
                    SyncLock RunLock
                        result = InspectBoxEndpoints(reason, True)
                    End SyncLock
                End If

                ' If InspectBoxEndpoints throws, this publish and the event are skipped, and the
                ' previous status stays visible.
                SyncLock StateLock
                    _lastStatus = result
                End SyncLock

                Try
                    RaiseEvent StatusChanged(Nothing, EventArgs.Empty)
                Catch ex As Exception
                    Log("StatusChanged handler failed: " & ex.Message)
                End Try
            Catch ex As Exception
                Log(String.Format("Run ({0}) failed: {1}: {2}", reason, ex.GetType().Name, ex.Message))
            Finally
                ' Both counters move on every path, failures included, so waiters never hang on a
                ' run that threw.
                Threading.Interlocked.Increment(_completedRuns)
                Threading.Interlocked.Decrement(_pendingRuns)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Stores or removes the configured device of one slot and schedules a run.
        ''' </summary>
        Friend Shared Sub SetRemoteSelection(slot As String, device As ClassRemoteAudioDevice)
            SyncLock StateLock
                If device Is Nothing Then
                    RemoteSelections.Remove(slot)
                Else
                    RemoteSelections(slot) = device
                End If
            End SyncLock
            SelectionChanged()
        End Sub

        Friend Shared Sub SelectionChanged()
            SyncLock LifecycleLock
                ' Before Start or after Shutdown the selection is only stored; the first run after
                ' Start uses it.
                If Not _started OrElse _shutDown Then Return
                ScheduleRun("configured audio selection")
            End SyncLock
        End Sub

        Private Shared Sub ScheduleRun(reason As String)
            SyncLock LifecycleLock
                If _shutDown Then Return
                _pendingReason = reason
                ' This flag is OR-ed rather than assigned, so if any scheduling in a burst
                ' happened under test suspension, the merged run stays suspended.
                ' OnDebounceElapsed clears the flag once it has taken the value.
                _pendingSuspended = _pendingSuspended OrElse SuspendForTests
                If _debounceTimer Is Nothing Then
                    ' The timer is created disarmed (Infinite, Infinite) and armed only by Change
                    ' below, so it never fires periodically.
                    _debounceTimer = New Threading.Timer(AddressOf OnDebounceElapsed, Nothing, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                End If
                ' Each notification restarts the single one-shot timer, so a burst collapses into
                ' one run that carries the last reason. For example, notifications at 0, 300 and
                ' 700 ms give one run at 1700 ms.
                _debounceTimer.Change(DebounceMs, Threading.Timeout.Infinite)
            End SyncLock
            Log(String.Format("Notification: {0} - run scheduled in {1} ms.", reason, DebounceMs))
        End Sub

        Private Shared Sub OnDebounceElapsed(state As Object)
            Dim reason As String
            Dim suspended As Boolean
            SyncLock LifecycleLock
                ' A callback that was already queued when Shutdown disposed the timer ends here
                ' without running.
                If _shutDown Then Return
                reason = _pendingReason
                suspended = _pendingSuspended
                _pendingSuspended = False
            End SyncLock
            ' _pendingRuns rises only when the timer fires. A run still waiting in the debounce
            ' timer is not counted, so WaitForPendingRuns does not wait for it.
            Threading.Interlocked.Increment(_pendingRuns)
            RunAndPublish(reason, suspended)
        End Sub

        Private Shared Function InspectBoxEndpoints(reason As String, applyOff As Boolean) As IReadOnlyList(Of EndpointStatus)
            Dim results As New List(Of EndpointStatus)()
            Dim boxEndpoints As New List(Of BoxEndpoint)()
            Dim liveDevices As New List(Of ClassRemoteAudioDevice)()
            Dim listErrors As New List(Of String)()
            Log(String.Format("Run ({0}): {1}.", reason, If(applyOff, "check box endpoints and switch enhancements off", "read box endpoints only (no write)")))

            Try
                Using enumerator As New MMDeviceEnumerator()
                    For Each device In enumerator.EnumerateAudioEndPoints(DataFlow.All, DeviceState.Active)
                        Try
                            Try
                                Dim name = device.FriendlyName
                                If applyOff Then
                                    liveDevices.Add(New ClassRemoteAudioDevice(device.ID, name, device.DataFlow))
                                End If
                                If IsBoxAudioDevice(name) Then
                                    boxEndpoints.Add(New BoxEndpoint With {.Id = device.ID, .Name = name, .Flow = device.DataFlow, .InstanceId = ReadEndpointString(device, ParentInstanceIdKey)})
                                End If
                            Catch ex As Exception
                                Log(String.Format("Endpoint lookup failed: {0}", ex.Message))
                                listErrors.Add(String.Format("an audio endpoint could not be read ({0}, HRESULT 0x{1:X8})", ex.GetType().Name, ex.HResult))
                            End Try
                        Finally
                            ' Each endpoint is disposed even when reading it failed, and one
                            ' unreadable endpoint does not stop the enumeration.
                            device.Dispose()
                        End Try
                    Next
                End Using
            Catch ex As Exception
                Log(String.Format("Endpoint enumeration failed: {0} (HRESULT 0x{1:X8}): {2}", ex.GetType().Name, ex.HResult, ex.Message))
                listErrors.Add(String.Format("listing the Windows audio endpoints failed ({0}, HRESULT 0x{1:X8})", ex.GetType().Name, ex.HResult))
            End Try

            If boxEndpoints.Count = 0 Then
                Log(If(listErrors.Count = 0, "No active OpenShack box sound card endpoint on this PC.", "No OpenShack box sound card endpoint found, but the endpoint list is incomplete."))
            End If

            ' Speaker endpoints first, then microphones.
            For Each endpoint In boxEndpoints.OrderBy(Function(ep) If(ep.Flow <> DataFlow.Render, 1, 0))
                Dim status = InspectEndpoint(endpoint, applyOff, Nothing)
                Log("Result: " & status.ToString())
                results.Add(status)
            Next

            ' liveDevices is filled only when applying, and configured devices are written only
            ' then. Their results go to the log, not into the returned list.
            If applyOff Then
                ApplyConfiguredSelections(liveDevices)
            End If

            If listErrors.Count > 0 Then
                ' Distinct merges identical texts, so one cause repeated across many endpoints
                ' appears once. The list-failure row always comes last.
                Dim failure = EndpointStatus.ForListFailure(String.Join("; ", listErrors.Distinct()))
                Log("Result: endpoint list " & failure.ToString())
                results.Add(failure)
            End If

            Return New ReadOnlyCollection(Of EndpointStatus)(results)
        End Function

        Private Shared Sub ApplyConfiguredSelections(liveDevices As List(Of ClassRemoteAudioDevice))
            Dim configured As List(Of ClassRemoteAudioDevice)
            ' The selections are copied under StateLock, so SetRemoteSelection can change them
            ' while this run writes.
            SyncLock StateLock
                configured = RemoteSelections.Values.ToList()
            End SyncLock

            Try
                Dim outputId = ClassGeneralSettingsStore.PCAudioOutputDeviceId
                Dim outputName = ClassGeneralSettingsStore.PCAudioOutputDeviceName
                ' With no stored id or name and the explicit-default flag set, the current console
                ' default playback device is used.
                If String.IsNullOrEmpty(outputId) AndAlso String.IsNullOrEmpty(outputName) AndAlso ClassGeneralSettingsStore.PCAudioExplicitDefault Then
                    outputId = ClassAudioEnhancementsMenu.DefaultOutputId(Role.Console)
                End If
                configured.Add(New ClassRemoteAudioDevice(outputId, outputName, DataFlow.Render))
            Catch ex As Exception
                Log("PC output selection unavailable: " & ex.Message)
            End Try

            For Each device In ResolveConfiguredDevices(configured, liveDevices)
                Dim status = InspectEndpoint(New BoxEndpoint With {.Id = device.Id, .Name = device.Name, .Flow = device.Flow}, True, device.Id)
                Log("Configured device: " & status.ToString())
            Next
        End Sub

        ''' <summary>
        ''' Maps the configured devices onto the present endpoints of the same
        ''' direction, leaving out box sound cards and duplicates.
        ''' </summary>
        Friend Shared Function ResolveConfiguredDevices(configured As IEnumerable(Of ClassRemoteAudioDevice), liveDevices As IEnumerable(Of ClassRemoteAudioDevice)) As List(Of ClassRemoteAudioDevice)
            Dim resolved As New List(Of ClassRemoteAudioDevice)()
            Dim seenIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each selection In configured
                ' Matching is limited to endpoints of the same direction, so a speaker selection
                ' never resolves to a microphone that has a similar name.
                Dim live = ClassRemoteAudioDeviceService.FindDevice(liveDevices.Where(Function(d) d.Flow = selection.Flow), selection.Id, selection.Name)
                ' Box sound cards are left out here because the box pass already handled them.
                ' seenIds writes an endpoint only once when two slots, or a slot and the PC
                ' output, resolve to it.
                If live IsNot Nothing AndAlso Not IsBoxAudioDevice(live.Name) AndAlso seenIds.Add(live.Id) Then
                    resolved.Add(live)
                End If
            Next
            Return resolved
        End Function

        Private Shared Function InspectEndpoint(endpoint As BoxEndpoint, applyOff As Boolean, Optional selectedId As String = Nothing) As EndpointStatus
            Dim before = ReadDisableSysFx(endpoint.Id)
            Log(String.Format("'{0}' [{1}]: read Disable_SysFx hr=0x{2:X8} -> {3}.", endpoint.Name, FlowName(endpoint.Flow), before.HResult, before.Text))

            ' An unreadable switch is never written; the row reports Unknown with "?" as the old
            ' value.
            If Not before.Succeeded Then
                Return New EndpointStatus(endpoint.Name, endpoint.Flow, endpoint.Id, endpoint.InstanceId,
                    EnhancementState.Unknown, False, "?", "", String.Format("reading the setting failed (HRESULT 0x{0:X8})", before.HResult))
            End If

            ' Nothing is written when the switch is already off or when the call is only a read.
            If before.State = EnhancementState.Off OrElse Not applyOff Then
                Return New EndpointStatus(endpoint.Name, endpoint.Flow, endpoint.Id, endpoint.InstanceId,
                    before.State, False, before.Text, "", "")
            End If

            Dim refusal As String = Nothing
            Dim hr = WriteDisableSysFxOff(endpoint.Id, refusal, selectedId)
            Log(String.Format("'{0}' [{1}]: write Disable_SysFx = 1 hr=0x{2:X8}{3}.", endpoint.Name, FlowName(endpoint.Flow), hr, If(String.IsNullOrEmpty(refusal), "", " (refused: " & refusal & ")")))

            Dim after = ReadDisableSysFx(endpoint.Id)
            Log(String.Format("'{0}' [{1}]: read back hr=0x{2:X8} -> {3}.", endpoint.Name, FlowName(endpoint.Flow), after.HResult, after.Text))

            Dim state = If(after.Succeeded, after.State, EnhancementState.Unknown)
            Dim errorText = ""
            ' The refusal branch comes first because a refused write also returns E_INVALIDARG.
            ' Checking hr first would replace the specific reason with a generic HRESULT text.
            If Not String.IsNullOrEmpty(refusal) Then
                errorText = "not written: " & refusal
            ElseIf hr < 0 Then
                errorText = String.Format("Windows refused the change (HRESULT 0x{0:X8})", hr)
            ElseIf Not after.Succeeded Then
                errorText = String.Format("reading the setting back failed (HRESULT 0x{0:X8})", after.HResult)
            ElseIf state <> EnhancementState.Off Then
                errorText = String.Format("Windows kept the old value ({0})", after.Text)
            End If

            ' Changed is True only when the write succeeded and the read-back shows Off. A write
            ' that returns success while Windows keeps the old value counts as not changed.
            Return New EndpointStatus(endpoint.Name, endpoint.Flow, endpoint.Id, endpoint.InstanceId,
                state, hr >= 0 AndAlso state = EnhancementState.Off, before.Text, If(after.Succeeded, after.Text, "?"), errorText)
        End Function

        ''' <summary>
        ''' Reads the switch PKEY_AudioEndpoint_Disable_SysFx of one endpoint.
        ''' </summary>
        Friend Shared Function ReadDisableSysFx(endpointId As String) As SysFxReading
            Dim reading As New SysFxReading()
            ' Starting from a failing HRESULT makes an empty id read as "failed", with Unknown
            ' state and "?" as text.
            reading.HResult = E_INVALIDARG
            If String.IsNullOrEmpty(endpointId) Then Return reading

            Dim policyConfig As Object = Nothing
            Try
                policyConfig = CreatePolicyConfig()
                Dim config = CType(policyConfig, IPolicyConfig)
                Dim key = DisableSysFxKey()
                Dim value As New PolicyPropVariant()
                ' value starts as VT_EMPTY, so clearing it below is harmless when the call put
                ' nothing into it.
                reading.HResult = config.GetPropertyValue(endpointId, 1, key, value)
                If reading.HResult >= 0 Then
                    reading.VarType = value.VarType
                    ' For a type other than VT_UI4 the value stays 0 but VarType is kept, so
                    ' InterpretDisableSysFx gives Unknown instead of On.
                    reading.Value = If(value.VarType = VT_UI4, value.UInt32Value, 0UI)
                End If
                ' This frees whatever the callee allocated inside the PROPVARIANT, for example
                ' when Windows returns an unexpected type.
                PropVariantClear(value)
            Catch ex As Exception
                ' An exception without a failing HRESULT still maps to a negative code, so
                ' Succeeded is always False after a catch.
                reading.HResult = If(ex.HResult < 0, ex.HResult, E_INVALIDARG)
                Log(String.Format("Read Disable_SysFx of {0} failed: {1}: {2}", endpointId, ex.GetType().Name, ex.Message))
            Finally
                ReleaseComObject(policyConfig)
            End Try
            Return reading
        End Function

        ''' <summary>
        ''' Sets the switch PKEY_AudioEndpoint_Disable_SysFx of one endpoint to 1,
        ''' unless the endpoint is refused. Returns the HRESULT of the write.
        ''' </summary>
        Friend Shared Function WriteDisableSysFxOff(endpointId As String, Optional ByRef refusal As String = Nothing, Optional selectedId As String = Nothing) As Integer
            ' The endpoint is checked again right before writing, because it may have been
            ' unplugged or renamed since enumeration.
            refusal = BoxEndpointRefusal(endpointId, selectedId)
            If refusal <> "" Then
                Log(String.Format("Write refused for '{0}': {1}.", endpointId, refusal))
                ' A refusal is reported as a failing HRESULT, so callers treat it like any refused
                ' write.
                Return E_INVALIDARG
            End If

            Dim policyConfig As Object = Nothing
            Try
                policyConfig = CreatePolicyConfig()
                Dim config = CType(policyConfig, IPolicyConfig)
                Dim key = DisableSysFxKey()
                Dim value As New PolicyPropVariant()
                value.VarType = VT_UI4
                value.UInt32Value = ENDPOINT_SYSFX_DISABLED
                Return config.SetPropertyValue(endpointId, 1, key, value)
            Catch ex As Exception
                Log(String.Format("Write Disable_SysFx of {0} failed: {1}: {2}", endpointId, ex.GetType().Name, ex.Message))
                Return If(ex.HResult < 0, ex.HResult, E_INVALIDARG)
            Finally
                ReleaseComObject(policyConfig)
            End Try
        End Function

        ''' <summary>
        ''' Reason why the endpoint must not be written, "" when it may.
        ''' </summary>
        Friend Shared Function BoxEndpointRefusal(endpointId As String, Optional selectedId As String = Nothing) As String
            If String.IsNullOrEmpty(endpointId) Then Return "no endpoint id"

            Try
                Using enumerator As New MMDeviceEnumerator()
                    Using device = enumerator.GetDevice(endpointId)
                        Dim state = device.State
                        If state <> DeviceState.Active Then
                            Return String.Format("endpoint is not active (state {0})", state)
                        End If
                        If Not CanDisableForEndpoint(device.ID, device.FriendlyName, selectedId) Then
                            Return "endpoint does not match this request"
                        End If
                        Return ""
                    End Using
                End Using
            Catch ex As Exception
                Return String.Format("endpoint lookup failed ({0}, HRESULT 0x{1:X8})", ex.GetType().Name, ex.HResult)
            End Try
        End Function

        Private Shared Function CreatePolicyConfig() As Object
            ' The True argument makes a missing CLSID throw; the read and write callers turn that
            ' into an HRESULT.
            Return Activator.CreateInstance(Type.GetTypeFromCLSID(PolicyConfigClientClsid, True))
        End Function

        Private Shared Sub ReleaseComObject(comObject As Object)
            If comObject IsNot Nothing AndAlso Marshal.IsComObject(comObject) Then
                Try
                    ' Each read and write creates its own policy config object, so releasing every
                    ' reference to it here affects no other caller.
                    Marshal.FinalReleaseComObject(comObject)
                Catch
                End Try
            End If
        End Sub

        Private Shared Function DisableSysFxKey() As PolicyPropertyKey
            Return New PolicyPropertyKey With {.FormatId = DisableSysFxFormatId, .PropertyId = DisableSysFxPropertyId}
        End Function

        ''' <summary>
        ''' True when the endpoint name belongs to a box sound card.
        ''' </summary>
        Public Shared Function IsBoxAudioDevice(name As String) As Boolean
            ' A name of Nothing counts as no match, and the comparison ignores case.
            Return If(name, "").IndexOf("OpenShack", StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        ''' <summary>
        ''' Without a selected id only box sound cards may be written, with one
        ''' only the selected endpoint.
        ''' </summary>
        Friend Shared Function CanDisableForEndpoint(id As String, name As String, selectedId As String) As Boolean
            ' Nothing and an empty string differ here. Nothing means "box sound cards only", while
            ' an empty or blank selectedId never allows a write. For example, ("{x}", "Speakers",
            ' "") returns False.
            If selectedId Is Nothing Then Return IsBoxAudioDevice(name)
            ' The id comparison ignores case, matching the HashSet in ResolveConfiguredDevices.
            Return Not String.IsNullOrWhiteSpace(selectedId) AndAlso String.Equals(id, selectedId, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Switches the enhancements of one selected endpoint off on a
        ''' thread-pool thread.
        ''' </summary>
        Friend Shared Function DisableSelectedAsync(selectedId As String) As Task(Of EndpointStatus)
            Return Task.Run(Of EndpointStatus)(
                Function()
                    ' Holding RunLock keeps this write from interleaving with a scheduled run. An
                    ' inactive or unknown device faults the returned task instead of producing a
                    ' status.
                    SyncLock RunLock
                        Using enumerator As New MMDeviceEnumerator()
                            Using device = enumerator.GetDevice(selectedId)
                                If device.State <> DeviceState.Active Then
                                    Throw New InvalidOperationException("Device is not connected.")
                                End If
                                ' Passing selectedId lets the refusal check accept exactly this
                                ' endpoint, whether or not it is a box sound card.
                                Dim status = InspectEndpoint(New BoxEndpoint With {.Id = device.ID, .Name = device.FriendlyName, .Flow = device.DataFlow}, True, selectedId)
                                Log("Selected device: " & status.ToString())
                                Return status
                            End Using
                        End Using
                    End SyncLock
                End Function)
        End Function

        ''' <summary>
        ''' Readable state of the Windows audio enhancements switch.
        ''' </summary>
        Public Enum EnhancementState
            ''' <summary>Switch in an undecided state.</summary>
            Unknown
            ''' <summary>Enhancements configured - Windows runs them.</summary>
            [On]
            ''' <summary>Enhancements unconfigured - Windows runs without.</summary>
            [Off]
        End Enum

        ''' <summary>
        ''' Checked state of one endpoint.
        ''' </summary>
        Public NotInheritable Class EndpointStatus
            ''' <summary>Friendly name of the Windows audio endpoint.</summary>
            Public ReadOnly Property Name As String
            ''' <summary>Direction of the endpoint - sound to the speaker or sound recorded from the microphone.</summary>
            Public ReadOnly Property Flow As DataFlow
            ''' <summary>Windows id of the endpoint.</summary>
            Public ReadOnly Property EndpointId As String
            ''' <summary>Device instance path of the audio device driver the endpoint belongs to.</summary>
            Public ReadOnly Property DeviceInstanceId As String
            ''' <summary>Decided state of the Windows audio enhancements switch.</summary>
            Public ReadOnly Property Enhancements As EnhancementState
            ''' <summary>Applying an OFF operation switched the enhancement off.</summary>
            Public ReadOnly Property Changed As Boolean
            ''' <summary>Switch before applying the OFF operation.</summary>
            Public ReadOnly Property ValueBefore As String
            ''' <summary>Switch after applying the OFF operation.</summary>
            Public ReadOnly Property ValueAfter As String
            ''' <summary>Error text - empty when the line is completed as requested.</summary>
            Public ReadOnly Property ErrorText As String

            ''' <summary>Creates a checked status of one endpoint.</summary>
            Public Sub New(name As String, flow As DataFlow, endpointId As String, deviceInstanceId As String,
                enhancements As EnhancementState, changed As Boolean, valueBefore As String, valueAfter As String, errorText As String)
                ' Nothing becomes "" so that ToString and the ErrorText <> "" checks never meet
                ' Nothing.
                Me.Name = If(name, "")
                Me.Flow = flow
                Me.EndpointId = If(endpointId, "")
                Me.DeviceInstanceId = If(deviceInstanceId, "")
                Me.Enhancements = enhancements
                Me.Changed = changed
                Me.ValueBefore = If(valueBefore, "")
                Me.ValueAfter = If(valueAfter, "")
                Me.ErrorText = If(errorText, "")
            End Sub

            ''' <summary>Creates the status line which represents the failed endpoint list check.</summary>
            Public Shared Function ForListFailure(errorText As String) As EndpointStatus
                Return New EndpointStatus("Windows audio endpoint list", DataFlow.All, "", "",
                    EnhancementState.Unknown, False, "", "", errorText)
            End Function

            ''' <summary>True when the line describes the failed endpoint list check.</summary>
            Public ReadOnly Property IsListFailure As Boolean
                Get
                    ' Endpoint rows carry the endpoint's own direction, so DataFlow.All marks only
                    ' the row made by ForListFailure.
                    Return Flow = DataFlow.All
                End Get
            End Property

            Public ReadOnly Property FlowText As String
                Get
                    Return FlowName(Flow)
                End Get
            End Property

            Public ReadOnly Property RoleText As String
                Get
                    If IsListFailure Then Return "endpoint list"
                    ' Every row that is not a capture row counts as a speaker.
                    Return If(Flow = DataFlow.Capture, "microphone", "speaker")
                End Get
            End Property

            Public Overrides Function ToString() As String
                If IsListFailure Then Return "could not be checked completely - " & ErrorText
                Dim s = $"'{Name}' [{FlowText}, {EndpointId}]: enhancements {DescribeState(Enhancements)}" &
                        $" (Disable_SysFx before: {If(ValueBefore = "", "?", ValueBefore)}" &
                        If(ValueAfter <> "", $", after: {ValueAfter}", "") &
                        If(Changed, "; switched off now", "") & ")"
                If ErrorText <> "" Then s &= " - " & ErrorText
                Return s
            End Function

        End Class

        ''' <summary>
        ''' Receives IMMDeviceEnumerator notifications and forwards the ones
        ''' that may bring new or renamed endpoints.
        ''' </summary>
        <ComVisible(True)>
        Friend NotInheritable Class EndpointNotificationClient
            Implements IMMNotificationClient

            Private ReadOnly _onEndpointArrived As Action(Of String)

            Public Sub New(onEndpointArrived As Action(Of String))
                _onEndpointArrived = onEndpointArrived
            End Sub

            ''' <summary>
            ''' Callbacks arrive on a Windows audio thread; each one only schedules a debounced run.
            ''' </summary>
            Public Sub OnDeviceStateChanged(deviceId As String, newState As DeviceState) Implements IMMNotificationClient.OnDeviceStateChanged
                ' Only the arrival of endpoints (active state) is of interest.
                If newState = DeviceState.Active Then Forward("endpoint became active: " & deviceId)
            End Sub
            Public Sub OnDeviceAdded(pwstrDeviceId As String) Implements IMMNotificationClient.OnDeviceAdded
                Forward("endpoint added: " & pwstrDeviceId)
            End Sub
            ''' <summary>
            ''' Removals schedule no run, since the next run lists only active endpoints anyway.
            ''' </summary>
            Public Sub OnDeviceRemoved(deviceId As String) Implements IMMNotificationClient.OnDeviceRemoved
            End Sub
            Public Sub OnDefaultDeviceChanged(flow As DataFlow, role As Role, defaultDeviceId As String) Implements IMMNotificationClient.OnDefaultDeviceChanged
                ' Only the console playback default is followed, the role used when the PC output
                ' is the explicit default.
                If flow = DataFlow.Render AndAlso role = Role.Console Then Forward("default playback device changed")
            End Sub
            ''' <summary>
            ''' A rename can add or remove the box name, which changes whether an endpoint is
            ''' handled.
            ''' </summary>
            Public Sub OnPropertyValueChanged(pwstrDeviceId As String, key As PropertyKey) Implements IMMNotificationClient.OnPropertyValueChanged
                ' Only renames of endpoints are of interest.
                If key.Equals(PropertyKeys.PKEY_Device_FriendlyName) Then Forward("audio endpoint renamed")
            End Sub
            Private Sub Forward(reason As String)
                Try
                    ' Exceptions are swallowed so none reaches the Windows caller of the
                    ' notification.
                    _onEndpointArrived?.Invoke(reason)
                Catch
                End Try
            End Sub
        End Class

        ''' <summary>
        ''' COM interface of class CLSID_PolicyConfigClient, used to read and set
        ''' the Windows audio enhancements switch of one endpoint.
        ''' Only GetPropertyValue and SetPropertyValue are used, the other slots
        ''' keep the interface layout intact. An undocumented interface.
        ''' </summary>
        <ComImport, Guid("f8679f50-850a-41cf-9c72-430f290290c8"),
         InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Private Interface IPolicyConfig
            ''' <summary>
            ''' The slots of a COM interface are called by position, so all ten methods must stay in
            ''' this order even though only the last two are used. Dropping or moving an unused
            ''' method would make GetPropertyValue and SetPropertyValue call a different method.
            ''' </summary>
            <PreserveSig> Function GetMixFormat(<MarshalAs(UnmanagedType.LPWStr)> deviceId As String, format As IntPtr) As Integer
            <PreserveSig> Function GetDeviceFormat(<MarshalAs(UnmanagedType.LPWStr)> deviceId As String, useDefault As Integer, format As IntPtr) As Integer
            <PreserveSig> Function ResetDeviceFormat(<MarshalAs(UnmanagedType.LPWStr)> deviceId As String) As Integer
            <PreserveSig> Function SetDeviceFormat(<MarshalAs(UnmanagedType.LPWStr)> deviceId As String, endpointFormat As IntPtr, mixFormat As IntPtr) As Integer
            <PreserveSig> Function GetProcessingPeriod(<MarshalAs(UnmanagedType.LPWStr)> deviceId As String, useDefault As Integer, defaultPeriod As IntPtr, minimumPeriod As IntPtr) As Integer
            <PreserveSig> Function SetProcessingPeriod(<MarshalAs(UnmanagedType.LPWStr)> deviceId As String, period As IntPtr) As Integer
            <PreserveSig> Function GetShareMode(<MarshalAs(UnmanagedType.LPWStr)> deviceId As String, mode As IntPtr) As Integer
            <PreserveSig> Function SetShareMode(<MarshalAs(UnmanagedType.LPWStr)> deviceId As String, mode As IntPtr) As Integer
            <PreserveSig> Function GetPropertyValue(<MarshalAs(UnmanagedType.LPWStr)> deviceId As String, fxStore As Integer, ByRef key As PolicyPropertyKey, <Out> ByRef value As PolicyPropVariant) As Integer
            <PreserveSig> Function SetPropertyValue(<MarshalAs(UnmanagedType.LPWStr)> deviceId As String, fxStore As Integer, ByRef key As PolicyPropertyKey, ByRef value As PolicyPropVariant) As Integer
        End Interface

        ''' <summary>
        ''' vt takes bytes 0-1, and three reserved 16-bit fields follow, so the value union starts
        ''' at byte 8. The 24 bytes cover the full PROPVARIANT on 64-bit Windows, so the callee's
        ''' writes stay inside this structure.
        ''' </summary>
        <StructLayout(LayoutKind.Explicit, Size:=24)>
        Friend Structure PolicyPropVariant
            <FieldOffset(0)> Public VarType As UShort
            <FieldOffset(8)> Public UInt32Value As UInteger
        End Structure

        Friend Structure PolicyPropertyKey
            Public FormatId As Guid
            Public PropertyId As Integer
        End Structure

        Private Structure BoxEndpoint
            Public Id As String
            Public Name As String
            Public Flow As DataFlow
            Public InstanceId As String
        End Structure

        ''' <summary>
        ''' Outcome of one property read: The HRESULT, the PROPVARIANT type
        ''' read and the gross switch value.
        ''' </summary>
        Friend Structure SysFxReading
            Public HResult As Integer
            Public VarType As UShort
            Public Value As UInteger

            Public ReadOnly Property Succeeded As Boolean
                Get
                    Return HResult >= 0
                End Get
            End Property

            Public ReadOnly Property State As EnhancementState
                Get
                    If Not Succeeded Then Return EnhancementState.Unknown
                    Return InterpretDisableSysFx(VarType, Value)
                End Get
            End Property

            Public ReadOnly Property Text As String
                Get
                    If Not Succeeded Then Return "?"
                    Return DescribeDisableSysFxValue(VarType, Value)
                End Get
            End Property
        End Structure

        ''' <summary>
        ''' Maps type and gross value of the switch PKEY_AudioEndpoint_Disable_SysFx
        ''' onto the state of the Windows audio enhancements:
        ''' 1 switches the enhancements off, 0 restores them, and a not set
        ''' property (vt = VT_EMPTY/0) means enhancements on.
        ''' </summary>
        Public Shared Function InterpretDisableSysFx(varType As UShort, value As UInteger) As EnhancementState
            ' A property that was never set means Windows runs the enhancements. A VT_UI4 value
            ' other than 0 or 1, for example 2, gives Unknown.
            If varType = VT_EMPTY Then Return EnhancementState.On
            If varType <> VT_UI4 Then Return EnhancementState.Unknown
            If value = ENDPOINT_SYSFX_DISABLED Then Return EnhancementState.Off
            If value = 0 Then Return EnhancementState.On
            Return EnhancementState.Unknown
        End Function

        ''' <summary>
        ''' Gross switch value as readable text.
        ''' </summary>
        Public Shared Function DescribeDisableSysFxValue(varType As UShort, value As UInteger) As String
            If varType = VT_EMPTY Then Return "not set"
            If varType = VT_UI4 Then Return value.ToString(Globalization.CultureInfo.InvariantCulture)
            Return $"unexpected type vt={varType}"
        End Function

        ''' <summary>
        ''' State as readable word.
        ''' </summary>
        Public Shared Function DescribeState(state As EnhancementState) As String
            Select Case state
                Case EnhancementState.On : Return "On"
                Case EnhancementState.Off : Return "Off"
                Case Else : Return "Unknown"
            End Select
        End Function

        ''' <summary>
        ''' Endpoint line-up as a status text for the GUI, one state per
        ''' direction, speaker first, then microphone.
        ''' </summary>
        Public Shared Function DescribeStatus(statuses As IReadOnlyList(Of EndpointStatus)) As String
            ' Nothing means no run has completed yet.
            If statuses Is Nothing Then Return "Windows audio enhancements (USB sound card): checking…"
            Dim output = DescribeFlow(statuses, DataFlow.Render)
            Dim input = DescribeFlow(statuses, DataFlow.Capture)
            Dim listFailed = statuses.Any(Function(s) s.IsListFailure)
            ' A missing direction is reported as an error rather than "not found" when the
            ' endpoint list was incomplete. For example: "speaker Off, microphone Unknown (error,
            ' see Log tab)".
            Dim brokenNote = If(listFailed, UnknownWithErrorText, "not found")
            If output Is Nothing AndAlso input Is Nothing Then
                Return "Windows audio enhancements (USB sound card): " &
                       If(listFailed, UnknownWithErrorText, "not found on this PC")
            End If
            Return "Windows audio enhancements (USB sound card): " &
                   $"speaker {If(output, brokenNote)}, microphone {If(input, brokenNote)}"
        End Function

        ''' <summary>
        ''' True when an endpoint is not switched off or reports an error, or
        ''' when the endpoint list check failed and the speaker or microphone
        ''' endpoint is missing.
        ''' </summary>
        Public Shared Function NeedsAttention(statuses As IReadOnlyList(Of EndpointStatus)) As Boolean
            ' Before the first run there is nothing to flag, so the GUI raises no alarm.
            If statuses Is Nothing Then Return False
            ' List-failure rows are left out here because their state is always Unknown.
            If statuses.Any(Function(s) Not s.IsListFailure AndAlso
                    (s.Enhancements <> EnhancementState.Off OrElse s.ErrorText <> "")) Then Return True
            ' After a list failure, attention is needed only if a direction is missing. For
            ' example, Render Off, Capture Off and a list-failure row give False.
            If statuses.Any(Function(s) s.IsListFailure) Then
                ' Flow = Render never matches the list-failure row, which carries DataFlow.All.
                Return Not statuses.Any(Function(s) s.Flow = DataFlow.Render) OrElse
                       Not statuses.Any(Function(s) s.Flow = DataFlow.Capture)
            End If
            Return False
        End Function

        Private Shared Function DescribeFlow(statuses As IReadOnlyList(Of EndpointStatus), flow As DataFlow) As String
            Dim rows = statuses.Where(Function(s) s.Flow = flow).ToList()
            If rows.Count = 0 Then Return Nothing
            Dim state = EnhancementState.Off
            ' Unknown beats On, and On beats Off. For example, rows On and Unknown give "Unknown",
            ' and only all-Off rows give "Off".
            If rows.Any(Function(s) s.Enhancements = EnhancementState.Unknown) Then
                state = EnhancementState.Unknown
            ElseIf rows.Any(Function(s) s.Enhancements = EnhancementState.On) Then
                state = EnhancementState.On
            End If
            Dim text = DescribeState(state)
            If rows.Any(Function(s) s.ErrorText <> "") Then text &= " (error, see Log tab)"
            Return text
        End Function

        Private Shared Function FlowName(flow As DataFlow) As String
            Select Case flow
                Case DataFlow.Render : Return "Render"
                Case DataFlow.Capture : Return "Capture"
                Case Else : Return "All"
            End Select
        End Function

        ''' <summary>
        ''' Reads a string property of an endpoint - "" when the key is missing
        ''' or the read fails.
        ''' </summary>
        Private Shared Function ReadEndpointString(device As MMDevice, key As PropertyKey) As String
            Try
                Dim store = device.Properties

                If store Is Nothing OrElse Not store.Contains(key) Then Return ""

                ' A value that is not a string gives "", the same as a missing key.
                Return If(TryCast(store(key).Value, String), "")
            Catch ex As Exception
                Log($"Reading property {key.formatId},{key.propertyId} failed: {ex.Message}")
                Return ""
            End Try
        End Function

        Private Shared Sub Log(message As String)
        End Sub
    End Class

End Namespace
