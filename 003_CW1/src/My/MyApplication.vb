Imports CW1

Namespace My
    Partial Class MyApplication

        ' net48 has no ApplyApplicationDefaults event; a net48 program without a DPI manifest
        ' entry is DPI-unaware already.

        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            ' These two calls run outside any Try, so their exceptions escape Startup.
            ClassContainerDataRescue.RunOnce()
            ClassNetworkPathPolicy.InitializeAtStartup()
            ' Each refresh has its own Try, so a failure in the remote shortcuts does not skip the
            ' CwLink refresh.
            Try
                ClassRemoteShortcutManager.RefreshExistingShortcuts()
            Catch
            End Try
            Try
                ClassCwLinkShortcutManager.RefreshExistingShortcuts()
            Catch
            End Try
            Try
                ClassThirdPartyNotices.EnsureDeployed()
            Catch
            End Try
            Try
                FormSplash.ShowSplash(False)
            Catch
            End Try
        End Sub

    End Class
End Namespace
