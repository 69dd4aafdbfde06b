Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json.Linq

Namespace CW1
''' <summary>
''' The licences this machine holds, as the licence server last stated them. Nothing is stored
''' locally: each start asks the server (at the backend profile's LicenseServerUrl) again, and
''' until it answers no licence is held. Exchanges are JSON POSTs to activate, deactivate and
''' refresh; an answer's "licenses" list holds objects with "type" (CW, REMOTE, COMPETITION,
''' ADMIN, BETA, RHC), "code" and, for RHC, "expires_utc".
''' </summary>
Public Class ClassLicenseService

    Public Enum RemoteHostConnectState
        None
        Active
        ExpiringSoon
        Expired
    End Enum

    ''' <summary>One licence that the server confirmed for this machine.</summary>
    Public Class HeldLicense
        Public Property LicenseType As String = ""
        Public Property Code As String = ""
        Public Property ExpiresUtc As DateTime?
    End Class

    Private Const RhcWarningDays As Integer = 14
    Private Shared ReadOnly _instance As New Lazy(Of ClassLicenseService)(Function() New ClassLicenseService())
    Private ReadOnly _sync As New Object()
    Private _licenses As New List(Of HeldLicense)()

    Public Event LicenseStateChanged()

    Public Shared ReadOnly Property Instance As ClassLicenseService
        Get
            Return _instance.Value
        End Get
    End Property

    ''' <summary>True when the last exchange with the licence server got an answer.</summary>
    Public ReadOnly Property LastRefreshReachedServer As Boolean
    ''' <summary>True when the last refresh reported a licence activated by it (e.g. one bound to a newly found Box).</summary>
    Public ReadOnly Property WasJustActivated As Boolean
    ''' <summary>True when the last refresh said this machine's licence seat went to another machine.</summary>
    Public ReadOnly Property WasDisplaced As Boolean

    Public ReadOnly Property Licenses As IReadOnlyList(Of HeldLicense)
        Get
            SyncLock _sync
                Return _licenses.ToList()
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property HasCW As Boolean
        Get
            Return Holds("CW")
        End Get
    End Property

    Public ReadOnly Property HasRemote As Boolean
        Get
            Return Holds("REMOTE")
        End Get
    End Property

    Public ReadOnly Property HasCompetition As Boolean
        Get
            Return Holds("COMPETITION")
        End Get
    End Property

    Public ReadOnly Property IsAdmin As Boolean
        Get
            Return Holds("ADMIN")
        End Get
    End Property

    Public ReadOnly Property AreBetaFeaturesAvailable As Boolean
        Get
            Return IsAdmin OrElse Holds("BETA")
        End Get
    End Property

    Public ReadOnly Property RhcState As RemoteHostConnectState
        Get
            Dim rhc = Licenses.Where(Function(l) l.LicenseType = "RHC").
                OrderByDescending(Function(l) If(l.ExpiresUtc, DateTime.MaxValue)).FirstOrDefault()
            If rhc Is Nothing Then Return RemoteHostConnectState.None
            Dim expires As DateTime = If(rhc.ExpiresUtc, DateTime.MaxValue)
            If expires <= DateTime.UtcNow Then Return RemoteHostConnectState.Expired
            If expires <= DateTime.UtcNow.AddDays(RhcWarningDays) Then Return RemoteHostConnectState.ExpiringSoon
            Return RemoteHostConnectState.Active
        End Get
    End Property

    Public ReadOnly Property HasCurrentRHC As Boolean
        Get
            Dim state = RhcState
            Return state = RemoteHostConnectState.Active OrElse state = RemoteHostConnectState.ExpiringSoon
        End Get
    End Property

    Public ReadOnly Property ShouldOfferRhcRenewal As Boolean
        Get
            Dim state = RhcState
            Return state = RemoteHostConnectState.ExpiringSoon OrElse state = RemoteHostConnectState.Expired
        End Get
    End Property

    Public Function GetRhcStatusText() As String
        Dim expiry = Licenses.Where(Function(l) l.LicenseType = "RHC" AndAlso l.ExpiresUtc.HasValue).
            Select(Function(l) l.ExpiresUtc.Value.ToLocalTime().ToString("yyyy-MM-dd")).FirstOrDefault()
        Select Case RhcState
            Case RemoteHostConnectState.Active : Return If(expiry Is Nothing, "Remote Host Connect is active.", $"Remote Host Connect is active until {expiry}.")
            Case RemoteHostConnectState.ExpiringSoon : Return $"Remote Host Connect expires on {expiry}."
            Case RemoteHostConnectState.Expired : Return $"Remote Host Connect expired on {expiry}."
            Case Else : Return If(LastRefreshReachedServer, "No Remote Host Connect subscription.",
                                  "No Remote Host Connect subscription known: the licence server is unreachable.")
        End Select
    End Function

    ''' <summary>A stable id of this machine that the server binds licences to, e.g. 1A2B-3C4D-5E6F-7A8B.</summary>
    Public ReadOnly Property MachineId As String
        Get
            Using sha As SHA256 = SHA256.Create()
                Dim hash = sha.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName & "|" & Environment.UserName & "|" & Environment.ProcessorCount))
                Dim hex = BitConverter.ToString(hash, 0, 8).Replace("-", "")
                Return String.Join("-", Enumerable.Range(0, 4).Select(Function(i) hex.Substring(i * 4, 4)))
            End Using
        End Get
    End Property

    ''' <summary>Asks the server which licences this machine (and the connected Box, if any) holds.</summary>
    Public Async Function RefreshLicensesAsync(deviceMac As String) As Task
        Dim answer = Await PostAsync("refresh", New JObject From {{"machine_id", MachineId}, {"device_mac", If(deviceMac, "")}})
        _LastRefreshReachedServer = answer IsNot Nothing
        _WasJustActivated = answer IsNot Nothing AndAlso CBool(If(answer("just_activated"), False))
        _WasDisplaced = answer IsNot Nothing AndAlso CBool(If(answer("displaced"), False))
        ApplyLicenses(answer)
    End Function

    Public Async Function ActivateAsync(licenseCode As String) As Task(Of (Success As Boolean, Message As String, CustomerName As String))
        Dim answer = Await PostAsync("activate", New JObject From {{"code", licenseCode}, {"machine_id", MachineId}})
        If answer Is Nothing Then Return (False, UnreachableMessage(), "")
        Dim success = CBool(If(answer("success"), False))
        If success Then ApplyLicenses(answer)
        Return (success, CStr(If(answer("message"), "")), CStr(If(answer("customer_name"), "")))
    End Function

    Public Async Function DeactivateAsync(licenseCode As String) As Task(Of (Success As Boolean, Message As String))
        Dim answer = Await PostAsync("deactivate", New JObject From {{"code", licenseCode}, {"machine_id", MachineId}})
        If answer Is Nothing Then Return (False, UnreachableMessage())
        Dim success = CBool(If(answer("success"), False))
        If success Then ApplyLicenses(answer)
        Return (success, CStr(If(answer("message"), "")))
    End Function

    Private Function Holds(licenseType As String) As Boolean
        Return Licenses.Any(Function(l) l.LicenseType = licenseType AndAlso (Not l.ExpiresUtc.HasValue OrElse l.ExpiresUtc.Value > DateTime.UtcNow))
    End Function

    ''' <summary>Takes the server's licence list; without an answer no licence is held.</summary>
    Private Sub ApplyLicenses(answer As JObject)
        Dim fresh As New List(Of HeldLicense)()
        Dim list = TryCast(answer?("licenses"), JArray)
        If list IsNot Nothing Then
            For Each item In list.OfType(Of JObject)()
                Dim expires As DateTime
                fresh.Add(New HeldLicense With {
                    .LicenseType = CStr(If(item("type"), "")).Trim().ToUpperInvariant(),
                    .Code = CStr(If(item("code"), "")),
                    .ExpiresUtc = If(DateTime.TryParse(CStr(If(item("expires_utc"), "")), Globalization.CultureInfo.InvariantCulture,
                                                       Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal, expires),
                                     expires, CType(Nothing, DateTime?))})
            Next
        End If
        SyncLock _sync
            _licenses = fresh
        End SyncLock
        RaiseEvent LicenseStateChanged()
    End Sub

    Private Shared Function UnreachableMessage() As String
        Return If(String.IsNullOrWhiteSpace(ClassBackendProfileProvider.GetEffectiveProfile().LicenseServerUrl),
                  "No licence server is configured.", "The licence server is unreachable.")
    End Function

    ''' <summary>The server's JSON answer, or Nothing when there is no server or it does not answer.</summary>
    Private Shared Async Function PostAsync(action As String, body As JObject) As Task(Of JObject)
        Dim baseUrl = ClassBackendProfileProvider.GetEffectiveProfile().LicenseServerUrl
        If String.IsNullOrWhiteSpace(baseUrl) Then Return Nothing
        Try
            Using client As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(10)},
                  content As New StringContent(body.ToString(), Encoding.UTF8, "application/json")
                Using response = Await client.PostAsync(baseUrl.TrimEnd("/"c) & "/" & action, content)
                    Return JObject.Parse(Await response.Content.ReadAsStringAsync())
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

End Class
End Namespace
