Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace CW1

    ''' <summary>
    ''' Defuses accidental value changes from the mouse wheel over ComboBoxes that sit
    ''' inside a scrollable page. While the mouse is over a ComboBox whose dropdown is
    ''' closed, turning the wheel would otherwise change the selected value rather than
    ''' scroll the page -- a common source of mis-set options. Instead the wheel messages
    ''' are forwarded to the enclosing scrollable container so the page still scrolls,
    ''' and the ComboBox keeps its value.
    ''' </summary>
    Public Class ClassMouseWheelGuard
        Implements IMessageFilter

        ''' <summary>
        ''' SendMessage is synchronous, so the container scrolls before the filter returns.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="SendMessage", SetLastError:=True)> Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        End Function

        Private Const WM_MOUSEWHEEL As Integer = &H20A
        Private _installed As Boolean = False

        Public Sub Install()
            ' Installing twice would add the filter twice; the flag keeps it single.
            If _installed Then Exit Sub
            Application.AddMessageFilter(Me)
            _installed = True
        End Sub

        Public Sub Uninstall()
            If Not _installed Then Exit Sub
            Application.RemoveMessageFilter(Me)
            _installed = False
        End Sub

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            If m.Msg <> WM_MOUSEWHEEL Then Return False

            ' Windows with no WinForms control around them give Nothing and pass through untouched;
            ' the native edit window of an editable ComboBox gives the ComboBox.
            Dim target As Control = Control.FromChildHandle(m.HWnd)
            If target Is Nothing Then Return False

            ' The wheel may be reported on the ComboBox itself or on a child window inside it.
            Dim cb As ComboBox = TryCast(target, ComboBox)
            If cb Is Nothing Then cb = TryCast(target.Parent, ComboBox)
            If cb Is Nothing Then Return False

            ' Let the wheel change the value only when the dropdown is already open.
            If cb.DroppedDown Then Return False

            ' Redirect the wheel to the enclosing scrollable container.
            Dim scrollable As ScrollableControl = FindScrollableParent(cb)
            ' With no AutoScroll ancestor, the ComboBox gets the wheel as usual.
            If scrollable Is Nothing Then Return False
            ' The same wParam and lParam carry the wheel delta and screen position. Returning True
            ' drops the original so the ComboBox value stays.
            SendMessage(scrollable.Handle, m.Msg, m.WParam, m.LParam)
            Return True
        End Function

        Private Shared Function FindScrollableParent(ctrl As Control) As ScrollableControl
            Dim parent As Control = ctrl.Parent
            Do While parent IsNot Nothing
                Dim sc As ScrollableControl = TryCast(parent, ScrollableControl)
                ' Only AutoScroll containers are chosen; other ScrollableControls are skipped in
                ' favour of an outer one.
                If sc IsNot Nothing AndAlso sc.AutoScroll Then Return sc
                parent = parent.Parent
            Loop
            Return Nothing
        End Function

    End Class

End Namespace
