' Holds one remote host record; every property has a default, so a new entry has no null strings
' or collections.
Namespace CW1
Public Class ClassRemoteHostEntry
    ''' <summary>
    ''' Each new instance gets a fresh GUID in "N" format: 32 hex digits without hyphens.
    ''' </summary>
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property StationId As String = ""
    Public Property IsLocalIdentity As Boolean = False
    Public Property Name As String = ""
    Public Property Secret As String = ""
    Public Property ReadOnlySecret As String = ""
    Public Property OpenedFormsAtDisconnect As New List(Of String)
    Public Property HasConnectedSuccessfully As Boolean = False
    Public Property ClosedAuxForms As New List(Of String)
    Public Property AuxDeviceNames As New Dictionary(Of String, String)
End Class
End Namespace
