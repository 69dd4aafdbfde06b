Namespace CW1
''' <summary>Desktop shortcut that starts OpenShack straight into CW Link; kept current like the Remote one.</summary>
Public NotInheritable Class ClassCwLinkShortcutManager

    Private Const ShortcutName As String = "OpenShack CW Link.lnk"

    Public Shared Sub RefreshExistingShortcuts()
        ClassRemoteShortcutManager.RefreshShortcut(ShortcutName, "--cwlink")
    End Sub

End Class
End Namespace
