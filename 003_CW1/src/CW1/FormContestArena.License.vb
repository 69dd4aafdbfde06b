Namespace CW1
Partial Public Class FormContestArena

    ''' <summary>The band features (VFO, bands, waterfall, spots, check partial, cluster, auto-log) need the OpenShack CW licence.</summary>
    Private ReadOnly Property BandLicensed As Boolean
        Get
            Return BandLicenseCheck.Invoke()
        End Get
    End Property

    ''' <summary>The logger link is one of the licensed band features.</summary>
    Private ReadOnly Property LoggerLinkAvailable As Boolean
        Get
            Return BandLicensed
        End Get
    End Property

End Class
End Namespace
