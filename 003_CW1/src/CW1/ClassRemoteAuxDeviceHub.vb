Namespace CW1
''' <summary>
''' The host's aux devices: starts one adapter per enabled device of the settings, each on its
''' fixed slot, and hands every model it announces on as a wire payload (PayloadReadyToSend).
''' A client command "ModelId:CMD:command" goes to the adapter that announced ModelId.
''' Slots: SPE 1, KPA500 and KAT500 2, KPA1500 3, RF2K-S 4, Ultrabeam 5, JUMA 6, SteppIR 7,
''' rotators 10 to 13, OM Power 14 to 17, DU4000AL 18, ACOM 2000A 19, ACOM S 20, Denkovi relays 21,
''' StackMax 22.
''' </summary>
Public Class ClassRemoteAuxDeviceHub

    Public Event PayloadReadyToSend(payload As String)

    Private ReadOnly _lock As New Object()
    Private ReadOnly _adapters As New List(Of ClassAuxDeviceAdapterBase)
    Private ReadOnly _routes As New Dictionary(Of String, ClassAuxDeviceAdapterBase)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _announced As New List(Of String)
    Private ReadOnly _lastPayloads As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The model ids announced so far, in the order they came.</summary>
    Public Function AnnouncedModelIds() As List(Of String)
        SyncLock _lock
            Return New List(Of String)(_announced)
        End SyncLock
    End Function

    Public Async Function StartAsync(settings As ClassAuxDeviceSettings) As Task
        [Stop](False)
        If settings Is Nothing Then Return
        If settings.SpeAmplifier?.Enabled Then Add(New ClassAuxDevSpeAmplifier(settings.SpeAmplifier), 1)
        If settings.ElecraftKpa500?.Enabled Then Add(New ClassAuxDevElecraftKpa500(settings.ElecraftKpa500), 2)
        If settings.ElecraftKat500?.Enabled Then Add(New ClassAuxDevElecraftKat500(settings.ElecraftKat500), 2)
        If settings.ElecraftKpa1500?.Enabled Then Add(New ClassAuxDevElecraftKpa1500(settings.ElecraftKpa1500), 3)
        If settings.Rf2ks?.Enabled Then Add(New ClassAuxDevRf2ks(settings.Rf2ks), 4)
        If settings.Ultrabeam?.Enabled Then Add(New ClassAuxDevUltrabeam(settings.Ultrabeam), 5)
        If settings.Juma?.Enabled Then Add(New ClassAuxDevJumaAmplifier(settings.Juma), 6)
        If settings.SteppIR?.Enabled Then Add(New ClassAuxDevSteppIR(settings.SteppIR), 7)
        Dim slot As Integer = 10
        For Each rotator In If(settings.Rotators, New List(Of RotatorConfig)).Take(4)
            If rotator IsNot Nothing AndAlso rotator.Enabled Then Add(New ClassAuxDevRotator(rotator), slot)
            slot += 1
        Next
        slot = 14
        For Each om In If(settings.OmPowerAmps, New List(Of OmPowerConfig)).Take(4)
            If om IsNot Nothing AndAlso om.Enabled Then Add(New ClassAuxDevOmPowerAmplifier(om), slot)
            slot += 1
        Next
        If settings.Du4000Al?.Enabled Then Add(New ClassAuxDevDu4000Al(settings.Du4000Al), 18)
        If settings.Acom2000A?.Enabled Then Add(New ClassAuxDevAcom2000A(settings.Acom2000A), 19)
        If settings.AcomS?.Enabled Then Add(New ClassAuxDevAcomS(settings.AcomS), 20)
        If settings.DenkoviRelay?.Enabled Then Add(New ClassAuxDevDenkoviRelay(settings.DenkoviRelay), 21)
        If settings.StackMax?.Enabled Then Add(New ClassAuxDevMicroHamStackMax(settings.StackMax), 22)

        Dim adapters As List(Of ClassAuxDeviceAdapterBase)
        SyncLock _lock
            adapters = New List(Of ClassAuxDeviceAdapterBase)(_adapters)
        End SyncLock
        For Each adapter In adapters
            Try
                Await adapter.StartAsync().ConfigureAwait(False)
            Catch ex As Exception
                Debug.WriteLine($"Aux hub: {adapter.GetType().Name} did not start: {ex.Message}")
            End Try
        Next
    End Function

    Private Sub Add(adapter As ClassAuxDeviceAdapterBase, slotNr As Integer)
        ' Every adapter has its own SetSlot; the base class has none.
        CObj(adapter).SetSlot(slotNr)
        AddHandler adapter.AmpModelUpdated, Sub(s, m) Announce(s, m.ModelId, ClassAuxDevicePayload.SerializeAmp(m))
        AddHandler adapter.TunerModelUpdated, Sub(s, m) Announce(s, m.ModelId, ClassAuxDevicePayload.SerializeTuner(m))
        AddHandler adapter.AntennaModelUpdated, Sub(s, m) Announce(s, m.ModelId, ClassAuxDevicePayload.SerializeAntenna(m))
        AddHandler adapter.SwitchModelUpdated, Sub(s, m) Announce(s, m.ModelId, ClassAuxDevicePayload.SerializeSwitch(m))
        AddHandler adapter.RotatorModelUpdated, Sub(s, m) Announce(s, m.ModelId, ClassAuxDevicePayload.SerializeRotator(m))
        AddHandler adapter.StackModelUpdated, Sub(s, m) Announce(s, m.ModelId, ClassAuxStackPayload.Serialize(m))
        AddHandler adapter.RawPayloadReady, Sub(s, p) RaiseEvent PayloadReadyToSend(p)
        AddHandler adapter.DebugMessageRaised, Sub(message) Debug.WriteLine(message)
        SyncLock _lock
            _adapters.Add(adapter)
        End SyncLock
    End Sub

    Private Sub Announce(sender As Object, modelId As String, payload As String)
        If String.IsNullOrEmpty(modelId) Then Return
        SyncLock _lock
            If Not _announced.Contains(modelId) Then _announced.Add(modelId)
            _routes(modelId) = CType(sender, ClassAuxDeviceAdapterBase)
            _lastPayloads(modelId) = payload
        End SyncLock
        RaiseEvent PayloadReadyToSend(payload)
    End Sub

    ''' <summary>Hands on each announced model's last state again: the adapters announce only
    ''' changes, which an operator who joins later has not seen.</summary>
    Public Sub RepublishAll()
        Dim payloads As List(Of String)
        SyncLock _lock
            payloads = _announced.Select(Function(id) _lastPayloads(id)).ToList()
        End SyncLock
        For Each payload In payloads
            RaiseEvent PayloadReadyToSend(payload)
        Next
    End Sub

    ''' <summary>Hands a client command "ModelId:CMD:command" to its adapter.</summary>
    Public Function SendCommandAsync(payload As String) As Task
        Dim parts As String() = If(payload, "").Split(New Char() {":"c}, 3)
        If parts.Length < 3 OrElse Not String.Equals(parts(1), "CMD", StringComparison.OrdinalIgnoreCase) Then Return Task.CompletedTask
        Dim adapter As ClassAuxDeviceAdapterBase = Nothing
        SyncLock _lock
            _routes.TryGetValue(parts(0), adapter)
        End SyncLock
        Return If(adapter Is Nothing, Task.CompletedTask, adapter.SendCommandAsync(parts(2)))
    End Function

    ''' <summary>Stops every adapter; powerDown tells the adapters whether to switch their
    ''' devices off (closing the host) or not (a restart after a settings change).</summary>
    Public Sub [Stop](powerDown As Boolean)
        Dim adapters As List(Of ClassAuxDeviceAdapterBase)
        SyncLock _lock
            adapters = New List(Of ClassAuxDeviceAdapterBase)(_adapters)
            _adapters.Clear()
            _routes.Clear()
            _announced.Clear()
            _lastPayloads.Clear()
        End SyncLock
        For Each adapter In adapters
            Try
                adapter.PowerDownOnStop = powerDown
                adapter.Stop()
            Catch ex As Exception
                Debug.WriteLine($"Aux hub: {adapter.GetType().Name} did not stop: {ex.Message}")
            End Try
        Next
    End Sub

End Class
End Namespace
