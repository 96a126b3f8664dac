' Declares an update contract: check a current version, download a manifest's package, verify a
' local package against the manifest.
Namespace Updates
    Public Interface IUpdateService
        Function CheckForUpdate(settings As PluginSettings, currentVersion As String) As UpdateCheckResult
        Function DownloadPackage(manifest As UpdaterManifest) As String
        Function VerifyPackage(manifest As UpdaterManifest, localPackagePath As String) As Boolean
    End Interface
End Namespace
