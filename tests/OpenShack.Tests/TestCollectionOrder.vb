Imports Xunit.Abstractions
Imports Xunit.Sdk

' The window tests that run a chat room and a remote session over loopback go first, while the
' process is fresh; the other collections follow in name order.
<Assembly: TestCollectionOrderer("OpenShack.Tests.TestCollectionOrder", "OpenShack.Tests")>

Public Class TestCollectionOrder
    Implements ITestCollectionOrderer

    Private Shared ReadOnly First As String() = {"ChatTests", "RemoteStationTests"}

    Shared Sub New()
        SelfTestReport.StartUiThread()
    End Sub

    Public Function OrderTestCollections(testCollections As IEnumerable(Of ITestCollection)) As IEnumerable(Of ITestCollection) Implements ITestCollectionOrderer.OrderTestCollections
        Return testCollections.OrderBy(Function(c) Rank(c.DisplayName)).ThenBy(Function(c) c.DisplayName, StringComparer.Ordinal)
    End Function

    Private Shared Function Rank(name As String) As Integer
        For i = 0 To First.Length - 1
            If name.EndsWith("." & First(i), StringComparison.Ordinal) Then Return i
        Next
        Return First.Length
    End Function

End Class
