Namespace CW1
''' <summary>
''' Where the N1MM+ bridge stands in one N1MM+ user folder, as the setup dialog reports it.
''' </summary>
Public Enum N1mmBridgeInstallState
    ''' <summary>This build has no bridge to install.</summary>
    BundleMissing
    ''' <summary>The folder holds no N1MM Logger.ini.</summary>
    UserDirNotFound
    ''' <summary>No morserunner4.exe, or another program under that name.</summary>
    NotInstalled
    ''' <summary>A bridge from another build is installed.</summary>
    Outdated
    ''' <summary>This build's bridge is installed.</summary>
    Installed
End Enum
End Namespace
