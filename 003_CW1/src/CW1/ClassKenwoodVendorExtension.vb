Namespace CW1
''' <summary>
''' Kenwood-style CAT rigs. Hamlib covers them; this is the base of the makers whose CAT is
''' Kenwood's (Elecraft) and adds nothing of its own.
''' </summary>
Public Class ClassKenwoodVendorExtension
    Inherits ClassRigVendorExtensionBase

    Public Overrides ReadOnly Property ExtensionKey As String
        Get
            Return "Kenwood-Cat"
        End Get
    End Property

    Public Overrides Function Matches(dumpCaps As ClassDumpCapsInfo) As Boolean
        Return MatchManufacturer(dumpCaps, "Kenwood")
    End Function
End Class
End Namespace
