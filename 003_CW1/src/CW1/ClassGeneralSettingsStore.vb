Imports System.Reflection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CW1
''' <summary>
''' The app's general settings, one property each, kept as one JSON object in
''' %LOCALAPPDATA%\OpenShack\settings.json. The file is read once on first use; Save writes every
''' property back. A missing or unreadable file, or a value of the wrong type, leaves the default.
''' </summary>
Public Module ClassGeneralSettingsStore

    ' --- Box / hardware ---
    Public Property DoNotUseRENREDEXBox As Boolean = False
    ''' <summary>The Box's COM port number as text, e.g. "5" for COM5.</summary>
    Public Property ComboBoxLocalKeyerComPort As String = ""
    Public Property HardwareConnectThroughNetwork As Boolean = False
    Public Property HardwareIPAddress As String = ""
    Public Property CwWorldAppsCwPttOutEnabled As Boolean = False
    Public Property CwWinkeyProxyEnabled As Boolean = False
    Public Property CwWinkeyProxyComPort As String = ""

    ' --- Audio ---
    Public Property PCAudioOutputDeviceId As String = ""
    Public Property PCAudioOutputDeviceName As String = ""
    Public Property PCAudioExplicitDefault As Boolean = False
    Public Property MorseFrequency As UInteger = 700UI
    Public Property MicrophoneConsentPrimed As Boolean = False
    Public Property AudioDecoderMyCall As String = ""

    ' --- Chat ---
    Public Property ChatApiUrl As String = ""
    Public Property ChatApiKey As String = ""
    Public Property ChatModel As String = ""
    Public Property ChatInitialPrompt As String = ""
    Public Property ChatCallsign As String = ""
    Public Property ChatTotalChats As Integer = 0
    Public Property FormChatFrequency As UInteger = 700UI
    Public Property FormChatWPM As UInteger = 20UI
    Public Property FormChatFarnsworthWPM As UInteger = 0UI
    Public Property FormChatPlayMessagesAsCw As Boolean = False

    ' --- Trainers ---
    Public Property RecordingTimeSeconds As Integer = 60
    Public Property TxIaruHstRules As Boolean = False
    Public Property TxLiveResultsOnTop As Boolean = False
    Public Property TxReferenceOnTop As Boolean = False
    Public Property MetricsOnTop As Boolean = False
    Public Property TxReplaySlowFactor As Integer = 1
    Public Property RxGroupsCategory As String = ""
    Public Property RxGroupsSpeed As Integer = 0
    Public Property RxGroupsFarnsworthCpm As Integer = 0
    Public Property RxGroupsUseBoxAudio As Boolean = False
    Public Property WPMStartSpeed As UInteger = 0UI
    Public Property RufzXPTXLastDuration As UInteger = 0UI
    Public Property RufzXPTimeOut As UInteger = 0UI
    Public Property RufzXPWaitTime As UInteger = 0UI
    Public Property RufzXPcmbWPMplus As Integer = 0
    Public Property RufzXPcmbWPMinus As Integer = 0
    Public Property RufzXPcmbSuccessConsecutivePlus As Integer = 0
    Public Property RufzXPcmbMissesConsecutiveMinus As Integer = 0
    Public Property RufzXPcmbCallRepeats As Integer = 0

    ' --- Competition mode ---
    Public Property CompetitionModeEnabled As Boolean = False
    Public Property CompetitionCallsign As String = ""
    Public Property CompEnableTx As Boolean = True
    Public Property CompEnableQualityRx As Boolean = True
    Public Property CompEnableListening As Boolean = True
    Public Property CompEnableRufzXP As Boolean = True
    Public Property CompEnablePileUp As Boolean = True
    Public Property CompEnableNewcomer As Boolean = True
    Public Property CompMaxAttempts As Integer = 1
    Public Property CompPileUpDurationMinutes As Integer = 5
    Public Property CompPileUpSimultaneous As Integer = 3
    Public Property CompPileUpRepetitions As Integer = 1
    Public Property CompPileUpBaseWpm As Integer = 25

    ' --- Servers and data ---
    ''' <summary>Use the backend profile file in the app-data folder instead of the built-in one.</summary>
    Public Property UseCustomServers As Boolean = False
    Public Property RemoteRelayRegion As String = ""
    Public Property RemoteVfoKnobEnabled As Boolean = True
    Public Property ScpAutoUpdate As Boolean = False
    Public Property ScpLastDownloadUtc As String = ""

    ''' <summary>While True, Save writes nothing, so tests leave the user's file alone.</summary>
    <JsonIgnore>
    Public Property SuspendDiskWritesForTests As Boolean = False

    Public ReadOnly Property FilePath As String
        Get
            Return IO.Path.Combine(ClassAppDataPaths.GetRoot(), "settings.json")
        End Get
    End Property

    Private ReadOnly _sync As New Object()

    Private Function StoredProperties() As IEnumerable(Of PropertyInfo)
        Return GetType(ClassGeneralSettingsStore).GetProperties(BindingFlags.Public Or BindingFlags.Static).
            Where(Function(p) p.CanWrite AndAlso p.GetCustomAttribute(Of JsonIgnoreAttribute)() Is Nothing)
    End Function

    Sub New()
        Try
            If Not IO.File.Exists(FilePath) Then Return
            Dim data = JObject.Parse(IO.File.ReadAllText(FilePath))
            For Each p In StoredProperties()
                Dim token = data(p.Name)
                If token Is Nothing OrElse token.Type = JTokenType.Null Then Continue For
                Try
                    p.SetValue(Nothing, token.ToObject(p.PropertyType))
                Catch
                    ' A value of the wrong type keeps that setting's default.
                End Try
            Next
        Catch
        End Try
    End Sub

    ''' <summary>Writes all settings; a failed write leaves the old file.</summary>
    Public Sub Save()
        If SuspendDiskWritesForTests Then Return
        SyncLock _sync
            Try
                Dim data As New JObject()
                For Each p In StoredProperties()
                    Dim value = p.GetValue(Nothing)
                    data(p.Name) = If(value Is Nothing, JValue.CreateNull(), JToken.FromObject(value))
                Next
                IO.Directory.CreateDirectory(ClassAppDataPaths.GetRoot())
                Dim tmp = FilePath & ".tmp"
                IO.File.WriteAllText(tmp, data.ToString(Formatting.Indented))
                If IO.File.Exists(FilePath) Then IO.File.Delete(FilePath)
                IO.File.Move(tmp, FilePath)
            Catch
            End Try
        End SyncLock
    End Sub

End Module
End Namespace
