Namespace CW1
''' <summary>
''' Desktop shortcut that starts OpenShack straight into Remote Station. After an update moves the
''' program, an existing shortcut is pointed at the running program again; none is created here.
''' </summary>
Public NotInheritable Class ClassRemoteShortcutManager

    Private Const ShortcutName As String = "OpenShack Remote Station.lnk"

    Public Shared Sub RefreshExistingShortcuts()
        RefreshShortcut(ShortcutName, "--remote")
    End Sub

    ''' <summary>Re-targets the desktop shortcut of that name, when it exists, through the Windows shell.</summary>
    Friend Shared Sub RefreshShortcut(fileName As String, arguments As String)
        Dim path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), fileName)
        If Not IO.File.Exists(path) Then Return
        Dim shell As Object = CreateObject("WScript.Shell")
        Dim link As Object = shell.CreateShortcut(path)
        link.TargetPath = Application.ExecutablePath
        link.Arguments = arguments
        link.WorkingDirectory = Application.StartupPath
        link.Save()
    End Sub

End Class
End Namespace
