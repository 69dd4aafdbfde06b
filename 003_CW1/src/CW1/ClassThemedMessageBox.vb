Namespace CW1
''' <summary>MessageBox.Show in the console look: the same arguments and results, drawn by <see cref="FormThemedMessageBox"/>.</summary>
Public Module ClassThemedMessageBox

    Public Function Show(owner As IWin32Window, text As String, Optional caption As String = "",
                         Optional buttons As MessageBoxButtons = MessageBoxButtons.OK,
                         Optional icon As MessageBoxIcon = MessageBoxIcon.None,
                         Optional defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult
        Using box As New FormThemedMessageBox(owner, text, caption, buttons, icon, defaultButton, Nothing, Nothing, Nothing)
            Return box.ShowDialog(owner)
        End Using
    End Function

End Module
End Namespace
