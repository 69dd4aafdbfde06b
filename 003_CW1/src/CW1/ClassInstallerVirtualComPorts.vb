Imports Newtonsoft.Json

Namespace CW1
''' <summary>
''' The virtual COM port pairs that the installer set up, by function name (e.g.
''' "Winkey Proxy/Emulator"): the port the app opens (Renredex side) and the port an outside
''' program opens (External side). The installer writes them to
''' %LOCALAPPDATA%\OpenShack\virtual-com-ports.json as a list of
''' {"Name", "RenredexPort", "ExternalPort"}; without the file every lookup is "".
''' </summary>
Public Class ClassInstallerVirtualComPorts

    Public Class PortAssignment
        Public Property Name As String = ""
        Public Property RenredexPort As String = ""
        Public Property ExternalPort As String = ""
    End Class

    Private ReadOnly _assignments As List(Of PortAssignment)

    Private Sub New(assignments As List(Of PortAssignment))
        _assignments = If(assignments, New List(Of PortAssignment)())
    End Sub

    Public Shared Function Load() As ClassInstallerVirtualComPorts
        Try
            Dim path = IO.Path.Combine(ClassAppDataPaths.GetRoot(), "virtual-com-ports.json")
            If IO.File.Exists(path) Then
                Return New ClassInstallerVirtualComPorts(JsonConvert.DeserializeObject(Of List(Of PortAssignment))(IO.File.ReadAllText(path)))
            End If
        Catch
        End Try
        Return New ClassInstallerVirtualComPorts(Nothing)
    End Function

    Public Function LookupRenredexPort(name As String) As String
        Return If(Find(name)?.RenredexPort, "")
    End Function

    Public Function LookupExternalPort(name As String) As String
        Return If(Find(name)?.ExternalPort, "")
    End Function

    Private Function Find(name As String) As PortAssignment
        Return _assignments.FirstOrDefault(Function(a) a IsNot Nothing AndAlso String.Equals(a.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

End Class
End Namespace
