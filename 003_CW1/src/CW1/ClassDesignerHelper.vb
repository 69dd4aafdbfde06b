' Reports whether code runs inside a design-time host, judged only by the license manager's
' current usage mode.
Namespace CW1
Public Module ClassDesignerHelper

    Function IsInDesignerHost() As Boolean
        Select Case System.ComponentModel.LicenseManager.UsageMode
            Case System.ComponentModel.LicenseUsageMode.Designtime
                Return True
            ' Runtime and any other usage mode count as not designer-hosted.
            Case Else
                Return False
        End Select
    End Function

End Module
End Namespace
