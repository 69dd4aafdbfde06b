Namespace CW1
''' <summary>
''' Base for the amplifier and tuner adapters: the amplifier model (AMP_n), the tuner model
''' (TUNER_n) of a tuner or of an amplifier's built-in one, the link fault when the port is lost
''' or opened, the amplifier that does not answer shown OFF, and raising the models when they
''' changed.
''' </summary>
Public MustInherit Class ClassAuxAmpTunerAdapterBase
    Inherits ClassAuxDeviceAdapterBase

    ''' <summary>Nothing for a tuner alone.</summary>
    Protected ReadOnly _ampModel As AuxAmpModel
    ''' <summary>Nothing for an amplifier without a tuner.</summary>
    Protected ReadOnly _tunerModel As AuxTunerModel
    Protected ReadOnly _stateLock As New Object()
    Private _published As AuxAmpModel
    Private _publishedTuner As AuxTunerModel

    Protected Sub New(portName As String, baudRate As Integer, ampModel As AuxAmpModel, Optional tunerModel As AuxTunerModel = Nothing)
        MyBase.New(portName, baudRate)
        _ampModel = ampModel
        _tunerModel = tunerModel
    End Sub

    Public Sub SetSlot(slotNr As Integer)
        SyncLock _stateLock
            If _ampModel IsNot Nothing Then _ampModel.ModelId = $"AMP_{slotNr}"
            If _tunerModel IsNot Nothing Then _tunerModel.ModelId = $"TUNER_{slotNr}"
        End SyncLock
    End Sub

    Protected Overrides Sub OnPortUnavailable(reason As String)
        SyncLock _stateLock
            _ampModel?.MarkUnreachable(reason)
            _tunerModel?.MarkUnreachable(reason)
        End SyncLock
        Publish(True)
    End Sub

    Protected Overrides Sub OnPortOpened()
        SyncLock _stateLock
            If _ampModel IsNot Nothing Then _ampModel.LinkFault = ""
            If _tunerModel IsNot Nothing Then _tunerModel.LinkFault = ""
            ClearReceived()
        End SyncLock
        Publish(True)
    End Sub

    ''' <summary>Drops what was received before the port opened. Caller holds _stateLock.</summary>
    Protected Overridable Sub ClearReceived()
    End Sub

    ''' <summary>An amplifier that is switched off does not answer: OFF, in standby, no output.
    ''' Caller holds _stateLock.</summary>
    Protected Sub MarkSilent()
        _ampModel.Fault = "OFF"
        _ampModel.Standby = True
        _ampModel.OutputPower = 0
        _ampModel.IsTransmitting = False
    End Sub

    ''' <summary>Raises a copy of each model that changed since the last one raised, or of both
    ''' when forced.</summary>
    Protected Sub Publish(force As Boolean)
        Dim outgoing As AuxAmpModel = Nothing
        Dim outgoingTuner As AuxTunerModel = Nothing
        SyncLock _stateLock
            If _ampModel IsNot Nothing AndAlso (force OrElse _ampModel.HasChangedFrom(_published)) Then
                _published = _ampModel.Clone()
                outgoing = _ampModel.Clone()
            End If
            If _tunerModel IsNot Nothing AndAlso (force OrElse _tunerModel.HasChangedFrom(_publishedTuner)) Then
                _publishedTuner = _tunerModel.Clone()
                outgoingTuner = _tunerModel.Clone()
            End If
        End SyncLock
        If outgoing IsNot Nothing Then RaiseAmpModelUpdated(outgoing)
        If outgoingTuner IsNot Nothing Then RaiseTunerModelUpdated(outgoingTuner)
    End Sub

End Class
End Namespace
