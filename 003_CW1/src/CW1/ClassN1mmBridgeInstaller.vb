Imports System.IO

Namespace CW1
''' <summary>
''' Installs the bundled bridge (002_MorseRunnerStub) as N1MM+'s morserunner4.exe in an N1MM+
''' user folder, so N1MM+'s MorseRunner Mode drives DX Arena. The program found there first is
''' parked as morserunner4.exe.real and never overwritten.
''' </summary>
Public Module ClassN1mmBridgeInstaller

    Private Const IniFileName As String = "N1MM Logger.ini"
    Private Const ProcessName As String = "morserunner4"
    ' N1MM+ refuses a morserunner4.exe smaller than this, so the bridge is padded up to it.
    Private Const SizeFloor As Integer = 1048576
    ' The bridge's assembly name, found in its metadata: it tells our file from any other.
    Private Const BridgeMark As String = "MorseRunnerStub"

    ''' <summary>The bridge as built beside OpenShack.</summary>
    Public Function BundledBridgePath() As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, BridgeMark & ".exe")
    End Function

    ''' <summary>True for a folder that holds N1MM Logger.ini.</summary>
    Public Function IsN1mmUserDir(userDir As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(userDir) AndAlso
               File.Exists(Path.Combine(userDir, IniFileName))
    End Function

    ''' <summary>Where N1MM+ starts Morse Runner from in this user folder.</summary>
    Public Function TargetPath(userDir As String) As String
        Return Path.Combine(userDir, "MorseRunner", ProcessName & ".exe")
    End Function

    Public Function IsMorseRunnerRunning() As Boolean
        Dim processes = Process.GetProcessesByName(ProcessName)
        Try
            Return processes.Length > 0
        Finally
            For Each p In processes
                p.Dispose()
            Next
        End Try
    End Function

    Public Function GetState(userDir As String) As N1mmBridgeInstallState
        If Not File.Exists(BundledBridgePath()) Then Return N1mmBridgeInstallState.BundleMissing
        If Not IsN1mmUserDir(userDir) Then Return N1mmBridgeInstallState.UserDirNotFound
        Dim target = TargetPath(userDir)
        If Not File.Exists(target) Then Return N1mmBridgeInstallState.NotInstalled
        Dim installed = File.ReadAllBytes(target)
        If Not IsBridge(installed) Then Return N1mmBridgeInstallState.NotInstalled
        Return If(installed.SequenceEqual(BridgeImage()), N1mmBridgeInstallState.Installed,
                  N1mmBridgeInstallState.Outdated)
    End Function

    ''' <summary>
    ''' Installs or updates the bridge. Returns a blank string on success, otherwise the reason.
    ''' </summary>
    Public Function Install(userDir As String) As String
        If Not IsN1mmUserDir(userDir) Then Return "This is not an N1MM+ user folder. Choose the folder with N1MM Logger.ini."
        If Not File.Exists(BundledBridgePath()) Then Return "This OpenShack build does not include the N1MM+ bridge."
        If IsMorseRunnerRunning() Then Return "N1MM+ has Morse Runner running. Turn off MorseRunner Mode in N1MM+ or close N1MM+ first."
        Try
            Dim target = TargetPath(userDir)
            Dim parked = target & ".real"
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            If File.Exists(target) AndAlso Not File.Exists(parked) AndAlso
               Not IsBridge(File.ReadAllBytes(target)) Then
                File.Move(target, parked)
            End If
            File.WriteAllBytes(target, BridgeImage())
            Return ""
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Return "Installing the bridge failed: " & ex.Message
        End Try
    End Function

    ''' <summary>The bundled bridge as it is installed: padded with zeros up to the size floor.</summary>
    Private Function BridgeImage() As Byte()
        Dim bundle = File.ReadAllBytes(BundledBridgePath())
        If bundle.Length >= SizeFloor Then Return bundle
        Dim image(SizeFloor - 1) As Byte
        Array.Copy(bundle, image, bundle.Length)
        Return image
    End Function

    Private Function IsBridge(bytes As Byte()) As Boolean
        Return Text.Encoding.ASCII.GetString(bytes).Contains(BridgeMark)
    End Function
End Module
End Namespace
