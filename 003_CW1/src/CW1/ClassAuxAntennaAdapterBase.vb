Namespace CW1
''' <summary>
''' Base for the antenna controllers on a serial port (ANT_n): the slot, the port's fault text
''' while it is lost, and raising the model when it changed.
''' </summary>
Public MustInherit Class ClassAuxAntennaAdapterBase
    Inherits ClassAuxDeviceAdapterBase

    Protected ReadOnly _model As AuxAntennaModel
    Protected ReadOnly _stateLock As New Object()
    Private _published As AuxAntennaModel

    Protected Sub New(portName As String, baudRate As Integer, model As AuxAntennaModel)
        MyBase.New(portName, baudRate)
        _model = model
    End Sub

    Public Sub SetSlot(slotNr As Integer)
        SyncLock _stateLock
            _model.ModelId = $"ANT_{slotNr}"
        End SyncLock
    End Sub

    Protected Overrides Sub OnPortUnavailable(reason As String)
        SyncLock _stateLock
            _model.Fault = reason
        End SyncLock
        Publish()
    End Sub

    Protected Overrides Sub OnPortOpened()
        SyncLock _stateLock
            _model.Fault = ""
            ClearReceived()
        End SyncLock
        Publish()
    End Sub

    ''' <summary>Drops what was received before the port opened. Caller holds _stateLock.</summary>
    Protected MustOverride Sub ClearReceived()

    Protected Sub Publish()
        Dim outgoing As AuxAntennaModel = Nothing
        SyncLock _stateLock
            If _model.HasChangedFrom(_published) Then
                _published = _model.Clone()
                outgoing = _model.Clone()
            End If
        End SyncLock
        If outgoing IsNot Nothing Then RaiseAntennaModelUpdated(outgoing)
    End Sub

End Class
End Namespace
