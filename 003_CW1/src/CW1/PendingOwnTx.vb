' Holds one queued own transmission with its text, action, entry-field snapshot, callsigns and
' completion callback, and recognises a bare QRZ query.
Namespace CW1
Friend Class PendingOwnTx

    ''' <summary>Verzonden tekst.</summary>
    Public Property Text As String = ""

    Public Property Action As QsoUserActionKind

    Public Property Fields As QsoEntryFieldsSnapshot

    Public Property CallToken As String = ""

    Public Property SentCall As String = ""

    Public Property OnCompleted As System.Action

    Public Property Doubled As Boolean

    ''' <summary>True voor een QRZ-vraag, hoofdletter ongevoelig.</summary>
    Public Shared Function IsQrzQuery(text As String) As Boolean
        ' A null input counts as empty. For example, " qrz? " matches but "QRZ ?" does not.
        Dim upper = If(text, "").Trim.ToUpperInvariant
        Return (upper = "QRZ") OrElse (upper = "QRZ?")
    End Function

End Class
End Namespace
