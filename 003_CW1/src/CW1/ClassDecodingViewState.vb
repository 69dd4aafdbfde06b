' Plain object the store serializes to JSON; zero sizes mean no size was saved.
Namespace CW1
Public Class ClassDecodingViewState
    Property Mode As Integer = 0
    Property FullWidth As Integer = 0
    Property FullHeight As Integer = 0
    Property TextWidth As Integer = 0
    Property TextHeight As Integer = 0

End Class
End Namespace
