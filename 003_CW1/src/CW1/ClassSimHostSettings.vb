' Holds the simulator host's settings and stores them as indented UTF-8 JSON under the local
' application data folder. Load reads and deserializes the file, then Normalize forces each value
' into its allowed range. A missing file, unreadable file or parse failure gives defaults instead.
' Save normalizes first, writes a temporary file, then moves it onto the real path.
Imports Newtonsoft.Json

Namespace CW1
Public Class SimHostSettings
    Public Property StationId As String = "DXSIM"
    Public Property Secret As String = ""
    Public Property ReadOnlySecret As String = ""
    Public ReadOnly Property OperatorNote As String
        Get
            Return "DX Arena - use Operator ID (Callsign) for CQ and S&P"
        End Get
    End Property
    Public Property Activity As Integer = 6
    Public Property MaxVoices As Integer = 6
    Public Property NoiseEnabled As Boolean = True
    Public Property QrnEnabled As Boolean = True
    Public Property QrmEnabled As Boolean = True
    Public Property QsbEnabled As Boolean = True
    Public Property FlutterEnabled As Boolean = False
    Public Property LidsEnabled As Boolean = True
    Public Property Wpm As Integer = 28
    Public Property StartHz As Long = ClassArenaBandPlan.Band20.RunStartHz
    Public Property CivRigctldPort As Integer = 4590
    Public Property CivCatPort As Integer = 4591
    Public Property RigctldPort As Integer = 4532

    ''' <summary>
    ''' Changes values in place and does not reject input. Both Load and Save call it, so stored and
    ''' loaded settings are always within range.
    ''' </summary>
    Public Sub Normalize()
        StationId = ClassRemoteAudioChannelHelper.SanitizeStationId(If(StationId, ""))
        If StationId.Length = 0 Then StationId = "DXSIM"
        Secret = If(Secret, "").Trim()
        ReadOnlySecret = If(ReadOnlySecret, "").Trim()
        ' For example, Activity 12 becomes 9 and 0 becomes 1.
        Activity = Math.Max(1, Math.Min(9, Activity))
        MaxVoices = Math.Max(1, Math.Min(6, MaxVoices))
        Wpm = Math.Max(10, Math.Min(45, Wpm))
        ' A start frequency the band plan does not recognize falls back to the 20 m run start.
        If ClassArenaBandPlan.ForFrequency(StartHz) Is Nothing Then StartHz = ClassArenaBandPlan.Band20.RunStartHz
        If CivRigctldPort < 1024 OrElse CivRigctldPort > 65535 Then CivRigctldPort = 4590
        ' This runs after the rigctld port is fixed, so the CAT port is compared against a valid
        ' value. If both are 4590, the CAT port becomes 4591. If the rigctld port is 65535, the
        ' CAT port becomes 65534.
        If CivCatPort < 1024 OrElse CivCatPort > 65535 OrElse CivCatPort = CivRigctldPort Then CivCatPort = If(CivRigctldPort < 65535, CivRigctldPort + 1, CivRigctldPort - 1)
        If RigctldPort < 1024 OrElse RigctldPort > 65535 Then RigctldPort = 4532
    End Sub
End Class

Public NotInheritable Class ClassSimHostSettingsStore
    Private Sub New()
    End Sub

    Private Shared ReadOnly Property SettingsFolder As String
        Get
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OpenShack", "Remote")
        End Get
    End Property

    Public Shared ReadOnly Property FilePath As String
        Get
            Return IO.Path.Combine(SettingsFolder, "remote-host-simulator.json")
        End Get
    End Property

    Public Shared Function Load() As SimHostSettings
        Try
            If IO.File.Exists(FilePath) Then
                Dim settings = JsonConvert.DeserializeObject(Of SimHostSettings)(IO.File.ReadAllText(FilePath, Text.Encoding.UTF8))
                ' A JSON literal null deserializes to Nothing and falls through to the defaults.
                If settings IsNot Nothing Then
                    settings.Normalize()
                    Return settings
                End If
            End If
        Catch ex As Exception
        End Try
        Return New SimHostSettings()
    End Function

    Public Shared Sub Save(settings As SimHostSettings)
        ' Nothing is silently ignored, and write errors are swallowed too.
        If settings Is Nothing Then Return
        Try
            settings.Normalize()
            IO.Directory.CreateDirectory(SettingsFolder)
            ' The content is written beside the target first, so a failed write leaves the
            ' existing file untouched.
            Dim tmpPath = FilePath & ".tmp"
            IO.File.WriteAllText(tmpPath, JsonConvert.SerializeObject(settings, Formatting.Indented), Text.Encoding.UTF8)
            MoveFile(tmpPath, FilePath, True)
        Catch ex As Exception
        End Try
    End Sub
End Class
End Namespace
