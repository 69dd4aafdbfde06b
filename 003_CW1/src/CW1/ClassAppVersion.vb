Imports System.Reflection

Namespace CW1
''' <summary>The version of the running program, as its assembly states it.</summary>
Public NotInheritable Class ClassAppVersion

    ''' <summary>Major.Minor.Build of the program, e.g. "1.4.2".</summary>
    Public Shared Function GetInstalledVersion() As String
        Return GetType(ClassAppVersion).Assembly.GetName().Version.ToString(3)
    End Function

    ''' <summary>Version plus runtime and OS, for diagnostic logs.</summary>
    Public Shared Function GetDiagnosticsDescription() As String
        Return $"OpenShack {GetInstalledVersion()} ({Environment.OSVersion}, CLR {Environment.Version}, {If(Environment.Is64BitProcess, "64", "32")}-bit)"
    End Function

End Class
End Namespace
