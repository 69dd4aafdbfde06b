Namespace CW1
''' <summary>
''' Base for the antenna controllers on a serial port (ANT_n): the slot, the port's fault text
''' while it is lost, raising the model when it changed, and the client's commands.
''' </summary>
Public MustInherit Class ClassAuxAntennaAdapterBase
    Inherits ClassAuxDeviceAdapterBase

    Protected ReadOnly _model As AuxAntennaModel
    Protected ReadOnly _stateLock As New Object()
    Private _published As AuxAntennaModel
    Private ReadOnly _logName As String

    Protected Sub New(portName As String, baudRate As Integer, model As AuxAntennaModel, logName As String)
        MyBase.New(portName, baudRate)
        _model = model
        _logName = logName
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

    ''' <summary>ORI_NORMAL, ORI_180, ORI_BIDIR keep the frequency and set the direction;
    ''' FREQ=kHz keeps the direction; RETRACT folds the elements.</summary>
    Public Overrides Function SendCommandAsync(command As String) As Task
        Dim c As String = If(command, "").Trim().ToUpperInvariant()
        RaiseDebugMessage($"{_logName}: command '{c}'.")
        Dim freq As Integer, direction As Integer
        SyncLock _stateLock
            freq = _model.FrequencyKhz
            direction = _model.Orientation
        End SyncLock
        Dim retract As Boolean = False
        Select Case c
            Case "ORI_NORMAL" : direction = 0
            Case "ORI_180" : direction = 1
            Case "ORI_BIDIR" : direction = 2
            Case "RETRACT" : retract = True
            Case Else
                If Not c.StartsWith("FREQ=", StringComparison.Ordinal) OrElse Not Integer.TryParse(c.Substring(5), freq) Then
                    RaiseDebugMessage($"{_logName}: command '{c}' not supported.")
                    Return Task.CompletedTask
                End If
        End Select
        SendMove(freq, direction, retract)
        Return Task.CompletedTask
    End Function

    ''' <summary>Sends the elements to the frequency (kHz) and direction (0 normal, 1 reverse, 2
    ''' bidirectional), or folds them.</summary>
    Protected MustOverride Sub SendMove(freqKhz As Integer, direction As Integer, retract As Boolean)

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
