Namespace CW1
Partial Class FormContestArena

    ''' <summary>The Check Partial window comes back where the operator left it (-1: no saved place).</summary>
    Private Sub PlaceCheckWindow()
        If _settings.CheckPartialLeft < 0 OrElse _settings.CheckPartialTop < 0 Then Return
        _checkWindow.Bounds = New Rectangle(_settings.CheckPartialLeft, _settings.CheckPartialTop,
                                            Math.Max(_checkWindow.MinimumSize.Width, _settings.CheckPartialWidth),
                                            Math.Max(_checkWindow.MinimumSize.Height, _settings.CheckPartialHeight))
    End Sub

    ''' <summary>The companion windows' last place and size, for the next opening.</summary>
    Private Sub SaveCompanionGeometry()
        If _waterfall IsNot Nothing AndAlso Not _waterfall.IsDisposed Then
            _settings.WaterfallLeft = _waterfall.Left : _settings.WaterfallTop = _waterfall.Top
            _settings.WaterfallWidth = _waterfall.Width : _settings.WaterfallHeight = _waterfall.Height
        End If
        If _checkWindow IsNot Nothing AndAlso Not _checkWindow.IsDisposed Then
            _settings.CheckPartialLeft = _checkWindow.Left : _settings.CheckPartialTop = _checkWindow.Top
            _settings.CheckPartialWidth = _checkWindow.Width : _settings.CheckPartialHeight = _checkWindow.Height
        End If
        If _clusterWindow IsNot Nothing AndAlso Not _clusterWindow.IsDisposed Then
            _settings.ClusterLeft = _clusterWindow.Left : _settings.ClusterTop = _clusterWindow.Top
            _settings.ClusterWidth = _clusterWindow.Width : _settings.ClusterHeight = _clusterWindow.Height
        End If
    End Sub

End Class
End Namespace
