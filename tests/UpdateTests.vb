Imports System.Security.Cryptography
Imports Updates

Public Class UpdateTests
    ''' <summary>
    ''' Each instance gets its own temp folder for the package, manifest and log.
    ''' </summary>
    Private ReadOnly _folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly _service As New UpdateService(New PluginLogger(Path.Combine(_folder, "plugin.log")))

    ' Writes a package and a manifest for it (with the package's real hash unless one is given)
    ' and returns the manifest's path.
    Public Shared Function WriteManifest(folder As String, version As String, minPluginVersion As String, channel As String, Optional sha256Hex As String = Nothing) As String
        ' The package name is fixed, so each call overwrites the previous package and manifest.
        Dim packagePath As String = Path.Combine(folder, "package.zip")
        File.WriteAllText(packagePath, "package " & version)
        Using sha256 As SHA256 = SHA256.Create()
            ' A given hash is kept; otherwise the package's own hash is written in lowercase,
            ' which VerifyPackage accepts since it compares ignoring case.
            sha256Hex = If(sha256Hex, BitConverter.ToString(sha256.ComputeHash(File.ReadAllBytes(packagePath))).Replace("-", "").ToLowerInvariant())
        End Using
        Dim manifestPath As String = Path.Combine(folder, "manifest.json")
        ' PackageUrl is a local file path, which Fetch copies into the temp folder like a URL.
        File.WriteAllText(manifestPath, $"{{""Version"":""{version}"",""PackageUrl"":""{packagePath}"",""Sha256"":""{sha256Hex}"",""MinPluginVersion"":""{minPluginVersion}"",""Channel"":""{channel}""}}")
        Return manifestPath
    End Function

    Private Function Check(version As String, minPluginVersion As String, channel As String) As UpdateCheckResult
        Dim settings As New PluginSettings() With {.UpdateManifestLocation = WriteManifest(_folder, version, minPluginVersion, channel), .UpdateChannel = "stable"}
        Return _service.CheckForUpdate(settings, "1.0.0.0")
    End Function

    <Fact>
    Public Sub UpdateAppliesOnlyWhenNewerReachableAndOnTheChannel()
        Assert.True(Check("1.1", "1.0", "Stable").IsUpdateAvailable)
        Assert.Equal("No update: version 1.0.0.0 is not newer than 1.0.0.0.", Check("1.0.0.0", "", "stable").Message)
        Assert.Equal("No update: version 2.0 needs plugin version 1.5 or later.", Check("2.0", "1.5", "stable").Message)
        Assert.Equal("No update: version 2.0 is for the beta channel.", Check("2.0", "1.0", "beta").Message)
    End Sub

    <Fact>
    Public Sub BadManifestOrPackageIsRefused()
        Dim manifestPath As String = WriteManifest(_folder, "2.0", "", "", New String("0"c, 64))
        ' With no channel and no minimum set, version 2.0 is available, so result.Manifest is
        ' filled.
        Dim result = _service.CheckForUpdate(New PluginSettings() With {.UpdateManifestLocation = manifestPath}, "1.0")
        ' The download succeeds, but the manifest carries the given hash instead of the package's
        ' own, so the test expects verification to fail.
        Assert.False(_service.VerifyPackage(result.Manifest, _service.DownloadPackage(result.Manifest)))

        File.WriteAllText(manifestPath, "{ not json")
        result = _service.CheckForUpdate(New PluginSettings() With {.UpdateManifestLocation = manifestPath}, "1.0")
        Assert.False(result.IsUpdateAvailable)
        ' TryLoad logs the parse failure through the service's logger, whose file sits in this
        ' test's folder.
        Assert.Contains("json_load_failed", File.ReadAllText(Path.Combine(_folder, "plugin.log")))
    End Sub
End Class
