' Stand-in for the Supabase client library (Supabase.Client), which no registry serves here:
' the members the chat calls only. Its realtime part talks to the backend stand-in of
' stubs/backend over loopback; the address comes from the app's backend profile.

Namespace Supabase

    Public Class SupabaseOptions
        Public Property AutoRefreshToken As Boolean
        Public Property AutoConnectRealtime As Boolean
    End Class

    ''' <summary>One connection to the backend: its realtime client.</summary>
    Public Class Client
        Private ReadOnly _options As SupabaseOptions

        Public ReadOnly Property Realtime As Supabase.Realtime.RealtimeClient

        Public Sub New(url As String, key As String, Optional options As SupabaseOptions = Nothing)
            _options = If(options, New SupabaseOptions())
            Realtime = New Supabase.Realtime.RealtimeClient(url, key)
        End Sub

        ''' <summary>Connects the realtime socket when the options ask for it.</summary>
        Public Async Function InitializeAsync() As Task(Of Client)
            If _options.AutoConnectRealtime Then Await Realtime.ConnectAsync().ConfigureAwait(False)
            Return Me
        End Function
    End Class

End Namespace
