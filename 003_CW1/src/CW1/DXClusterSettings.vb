Namespace CW1

''' <summary>The DX Cluster window's settings, kept by ClassDXClusterSettingsStore.</summary>
Public Class DXClusterSettings
    Public Property Callsign As String = ""
    Public Property Servers As New List(Of DXClusterServer)()
    Public Property LastUsedServer As String = ""
    Public Property AutoReconnect As Boolean = False
    ''' <summary>Spot age limit in minutes; 0 means no limit.</summary>
    Public Property SpotMaxAgeMinutes As Integer = 15
    Public Property BandFilterEnabled As Boolean = False
    Public Property ModeRangeFilterEnabled As Boolean = False
    Public Property BlockBeaconSpots As Boolean = False
    Public Property SkimmerEnabled As Boolean = False
    Public Property SkimmerOnly As Boolean = False
    Public Property SpotterContinents As New List(Of String)()
    Public Property SortColumn As Integer = -1
    Public Property SortAscending As Boolean = True
    ''' <summary>How many spots the window keeps.</summary>
    Public Property MaxSpots As Integer = 500

    ''' <summary>How many of the oldest spots go at once when MaxSpots is passed: a tenth, at least one.</summary>
    Public ReadOnly Property PruneCount As Integer
        Get
            Return Math.Max(1, MaxSpots \ 10)
        End Get
    End Property
End Class

End Namespace
