Namespace CW1
''' <summary>
''' Live status of one rotator. TurnDirection is set while a turn button is held, LimitDirection
''' after an end stop, MoveDirection while the antenna really turns; each is "CW", "CCW" or "".
''' </summary>
Public Class AuxRotatorModel

    Public Property ModelId As String = ""
    Public Property DeviceName As String = ""
    Public Property Azimuth As Double = 0.0
    Public Property HasAzimuth As Boolean = False
    Public Property TurnDirection As String = ""
    Public Property LimitDirection As String = ""
    Public Property MoveDirection As String = ""

    Public Function HasChangedFrom(ByVal other As AuxRotatorModel) As Boolean
        If other Is Nothing Then Return True
        Return Not String.Equals(ClassAuxDevicePayload.SerializeRotator(Me),
                                 ClassAuxDevicePayload.SerializeRotator(other), StringComparison.Ordinal)
    End Function

    Public Function Clone() As AuxRotatorModel
        Return CType(MemberwiseClone(), AuxRotatorModel)
    End Function

End Class
End Namespace
