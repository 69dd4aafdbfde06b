' Scrolls a RichTextBox to its last line by sending it a Win32 vertical-scroll message, and does
' nothing if the box is missing, disposed or has no window handle yet.
Imports System.Runtime.InteropServices

Namespace CW1
Public Class ClassConsoleLogScroll

    Private Const WM_VSCROLL As Integer = &H115
    Private Const SB_BOTTOM As Integer = 7

    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function SendMessage(hWnd As IntPtr, Msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    Public Shared Sub ScrollToBottom(rtb As Windows.Forms.RichTextBox)

        If rtb Is Nothing Then Exit Sub
        If rtb.IsDisposed Then Exit Sub
        ' Reading Handle before the window exists would force it to be created, so the scroll is
        ' skipped instead.
        If Not rtb.IsHandleCreated Then Exit Sub

        Try
            SendMessage(rtb.Handle,
                        WM_VSCROLL,
                        CType(SB_BOTTOM, IntPtr),
                        IntPtr.Zero)
        Catch
        End Try

    End Sub

End Class
End Namespace
