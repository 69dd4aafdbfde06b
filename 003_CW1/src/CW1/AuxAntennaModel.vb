Namespace CW1
''' <summary>
''' Live status of one remote antenna controller (Ultrabeam, SteppIR). Fault is the one-line
''' cause when the controller cannot be reached or fails; empty means no fault.
''' </summary>
Public Class AuxAntennaModel

    Public Property ModelId As String = ""
    Public Property DeviceName As String = ""
    Public Property FrequencyKhz As Integer = 0
    Public Property Band As Integer = 0
    Public Property Orientation As Integer = 0
    Public Property Offset As Integer = 0
    Public Property MotorsMoving As Integer = 0
    Public Property ProgressTotal As Integer = 0
    Public Property ProgressCurrent As Integer = 0
    Public Property SupportedBands As String = ""
    Public Property Fault As String = ""

    Public Function HasFault() As Boolean
        Return Not String.IsNullOrWhiteSpace(Fault)
    End Function

    Public Function HasChangedFrom(ByVal other As AuxAntennaModel) As Boolean
        If other Is Nothing Then Return True
        Return Not String.Equals(ClassAuxDevicePayload.SerializeAntenna(Me),
                                 ClassAuxDevicePayload.SerializeAntenna(other), StringComparison.Ordinal)
    End Function

    Public Function Clone() As AuxAntennaModel
        Return CType(MemberwiseClone(), AuxAntennaModel)
    End Function

End Class
End Namespace
