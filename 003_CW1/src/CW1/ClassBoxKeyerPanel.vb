Namespace CW1
''' <summary>
''' The Box keyer strip of the trainers and the chat: shows whether the Box is connected and its
''' keyer speed, and sets the speed with - and +. The owner binds where the state comes from.
''' </summary>
Public Class ClassBoxKeyerPanel
    Inherits UserControl

    Private ReadOnly _title As New Label With {.Text = "BOX KEYER", .AutoSize = True, .Anchor = AnchorStyles.Left}
    Private ReadOnly _minus As New Button With {.Text = "-", .Width = 30, .Anchor = AnchorStyles.Left}
    Private ReadOnly _wpm As New Label With {.Text = "--", .AutoSize = True, .Anchor = AnchorStyles.Left}
    Private ReadOnly _plus As New Button With {.Text = "+", .Width = 30, .Anchor = AnchorStyles.Left}
    Private _isConnected As Func(Of Boolean) = Function() False
    Private _readWpm As Func(Of Integer) = Function() 0
    Private _setWpm As Func(Of Integer, Task(Of Integer))
    Private _busy As Boolean

    Public Sub New()
        Dim row As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False}
        row.Controls.AddRange(New Control() {_title, _minus, _wpm, _plus})
        Controls.Add(row)
        AddHandler _minus.Click, Sub() StepWpm(-1)
        AddHandler _plus.Click, Sub() StepWpm(1)
        RefreshBoxState()
    End Sub

    ''' <summary>Where the panel reads the connection and the speed, and how it sets the speed.</summary>
    Public Sub BindState(isConnected As Func(Of Boolean), readWpm As Func(Of Integer),
                         setWpm As Func(Of Integer, Task(Of Integer)))
        _isConnected = If(isConnected, Function() False)
        _readWpm = If(readWpm, Function() 0)
        _setWpm = setWpm
        RefreshBoxState()
    End Sub

    ''' <summary>Shows the current state: the speed while connected, else "not connected".</summary>
    Public Sub RefreshBoxState()
        Dim connected As Boolean = _isConnected()
        Dim wpm As Integer = If(connected, _readWpm(), 0)
        _wpm.Text = If(Not connected, "not connected", If(wpm > 0, $"{wpm} WPM", "-- WPM"))
        _minus.Enabled = connected AndAlso Not _busy AndAlso _setWpm IsNot Nothing
        _plus.Enabled = _minus.Enabled
    End Sub

    Private Async Sub StepWpm(delta As Integer)
        If _setWpm Is Nothing OrElse Not _isConnected() Then Return
        Dim target As Integer = Math.Max(5, Math.Min(100, _readWpm() + delta))
        _busy = True
        RefreshBoxState()
        Try
            Dim confirmed As Integer = Await _setWpm(target)
            _wpm.Text = $"{confirmed} WPM"
        Catch ex As Exception
            _wpm.Text = "speed not set"
        Finally
            _busy = False
            _minus.Enabled = _isConnected()
            _plus.Enabled = _minus.Enabled
        End Try
    End Sub

End Class
End Namespace
