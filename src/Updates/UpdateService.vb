Imports System.Net
Imports System.Security.Cryptography
Imports Infrastructure

Namespace Updates
    ''' <summary>
    ''' Reads the update manifest from the file path or URL the settings name, fetches the package
    ''' into the temp folder and checks it against the manifest's SHA-256.
    ''' </summary>
    Public NotInheritable Class UpdateService
        Implements IUpdateService

        Private ReadOnly _logger As PluginLogger

        Public Sub New(logger As PluginLogger)
            _logger = logger
        End Sub

        ' An update applies when the manifest's version is newer, this version reaches its minimum
        ' (when set) and its channel is the settings' channel (when set).
        Public Function CheckForUpdate(settings As PluginSettings, currentVersion As String) As UpdateCheckResult Implements IUpdateService.CheckForUpdate
            Dim result As New UpdateCheckResult()
            Dim manifest As UpdaterManifest = Nothing
            Dim manifestPath As String = Fetch(settings.UpdateManifestLocation)
            Try
                If manifestPath Is Nothing OrElse Not JsonSerialization.TryLoad(Of UpdaterManifest)(manifestPath, manifest, _logger) Then
                    result.Message = "Update check failed: the manifest could not be read."
                ElseIf New Version(manifest.Version) <= New Version(currentVersion) Then
                    result.Message = $"No update: version {manifest.Version} is not newer than {currentVersion}."
                ElseIf Not String.IsNullOrEmpty(manifest.MinPluginVersion) AndAlso New Version(currentVersion) < New Version(manifest.MinPluginVersion) Then
                    result.Message = $"No update: version {manifest.Version} needs plugin version {manifest.MinPluginVersion} or later."
                ElseIf Not String.IsNullOrEmpty(settings.UpdateChannel) AndAlso Not String.Equals(manifest.Channel, settings.UpdateChannel, StringComparison.OrdinalIgnoreCase) Then
                    result.Message = $"No update: version {manifest.Version} is for the {manifest.Channel} channel."
                Else
                    result.IsUpdateAvailable = True
                    result.Manifest = manifest
                    result.Message = $"Update {manifest.Version} is available."
                End If
            Catch ex As Exception
                ' A version that does not parse makes the manifest unusable.
                _logger.Write("update_check_failed", "Update manifest has a bad version.", ex, settings.UpdateManifestLocation)
                result.Message = "Update check failed: the manifest has a bad version."
            End Try
            Return result
        End Function

        ' Nothing when the package could not be fetched; the failure is in the log.
        Public Function DownloadPackage(manifest As UpdaterManifest) As String Implements IUpdateService.DownloadPackage
            Return Fetch(manifest.PackageUrl)
        End Function

        Public Function VerifyPackage(manifest As UpdaterManifest, localPackagePath As String) As Boolean Implements IUpdateService.VerifyPackage
            If Not File.Exists(localPackagePath) Then
                Return False
            End If
            Using sha256 As SHA256 = SHA256.Create(), stream As FileStream = File.OpenRead(localPackagePath)
                Dim hex As String = BitConverter.ToString(sha256.ComputeHash(stream)).Replace("-", String.Empty)
                Return String.Equals(hex, manifest.Sha256, StringComparison.OrdinalIgnoreCase)
            End Using
        End Function

        ' Copies a file path or URL into the temp folder under its own file name.
        Private Function Fetch(address As String) As String
            Try
                Dim localPath As String = Path.Combine(Path.GetTempPath(), "SelreVio-" & Path.GetFileName(New Uri(address).LocalPath))
                Using client As New WebClient()
                    client.DownloadFile(address, localPath)
                End Using
                Return localPath
            Catch ex As Exception
                _logger.Write("update_fetch_failed", "Failed to fetch update file.", ex, address)
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
