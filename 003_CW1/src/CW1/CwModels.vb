' Plain data classes: a token pairing text with an element string, a context carrying the user's
' and partner's callsigns, candidate calls, style, leniency and user details, and a parsed
' transmission holding an action kind plus each extracted field.
Namespace CW1
Public Class CwToken
    Public Property Text As String = ""
    Public Property Elements As String = ""

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Sets both properties from the arguments; the parameterless constructor leaves both as empty
    ''' strings.
    ''' </summary>
    Public Sub New(ByVal text As String, ByVal elements As String)
        Me.Text = text
        Me.Elements = elements
    End Sub
End Class

Public Class CwVocabularyContext
    Public Property UserCall As String = ""
    Public Property PartnerCall As String = ""
    ''' <summary>
    ''' Each new context gets its own empty list, so callers can add candidates without a null
    ''' check.
    ''' </summary>
    Public Property CandidateCalls As List(Of String) = New List(Of String)()
    Public Property StyleId As String = "standard"
    Public Property Leniency As Integer = 1
    Public Property UserName As String = ""
    Public Property UserLocator As String = ""
    Public Property UserNumber As String = ""
    Public Property ExchangeHasReport As Boolean = True
End Class

Public Class CwParsedTransmission
    Public Property RawText As String = ""
    ''' <summary>
    ''' Action stays Other until something assigns a recognised kind.
    ''' </summary>
    Public Property Action As QsoUserActionKind = QsoUserActionKind.Other
    Public Property PartnerCallText As String = ""
    Public Property OwnCallText As String = ""
    Public Property Rst As String = ""
    Public Property NameValue As String = ""
    Public Property QthValue As String = ""
    Public Property NumericExchangeValue As String = ""
    Public Property HasExchangeContent As Boolean
    Public Property QueryElement As String = ""
    Public Property TuBeforeCq As Boolean
    Public Property SignOffCallText As String = ""
    Public Property SpeedRequest As String = ""
    ''' <summary>
    ''' Each parsed transmission starts with its own empty annotation list.
    ''' </summary>
    Public Property Annotations As List(Of String) = New List(Of String)()
End Class
End Namespace
