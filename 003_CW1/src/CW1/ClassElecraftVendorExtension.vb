Namespace CW1
''' <summary>
''' Elecraft K3, K3S, KX3 and KX2: Kenwood CAT. The TUNE carrier is held with SWH16; and ended with
''' RX;, on the models that have it (not the KX2).
''' </summary>
Public Class ClassElecraftVendorExtension
    Inherits ClassKenwoodVendorExtension

    Private Const TimeoutMs As Integer = 1500
    ''' <summary>Hamlib model ids: K3, K3S and KX3 have the TUNE carrier, the KX2 not.</summary>
    Private Shared ReadOnly TuneCarrierModelIds As Integer() = {2029, 2043, 2045}
    Private Shared ReadOnly ModelIds As Integer() = {2029, 2043, 2045, 2044}

    Private _supportsTuneCarrier As Boolean

    Public Overrides ReadOnly Property ExtensionKey As String
        Get
            Return "Elecraft-Cat"
        End Get
    End Property

    Public Overrides ReadOnly Property Priority As Integer
        Get
            Return 10
        End Get
    End Property

    Public Overrides ReadOnly Property SupportsTuneCarrier As Boolean
        Get
            Return _supportsTuneCarrier
        End Get
    End Property

    Public Overrides Function Matches(dumpCaps As ClassDumpCapsInfo) As Boolean
        Dim matched = MatchManufacturer(dumpCaps, "Elecraft") AndAlso MatchModelIds(dumpCaps, ModelIds)
        _supportsTuneCarrier = matched AndAlso MatchModelIds(dumpCaps, TuneCarrierModelIds)
        Return matched
    End Function

    Public Overrides Async Function TrySetTuneCarrierAsync(enabled As Boolean, hub As ClassRigctldCommandHub) As Task(Of Boolean)
        If hub Is Nothing OrElse Not _supportsTuneCarrier Then Return False
        Try
            Await hub.SendRigctldAsciiCommandAsync(ExtensionKey, If(enabled, "SWH16;", "RX;"), False, 0, TimeoutMs).ConfigureAwait(False)
            Return True
        Catch ex As Exception
            hub.LogVendorExtensionEvent(ExtensionKey, "EXT-TUNE", ex.Message)
            Return False
        End Try
    End Function
End Class
End Namespace
