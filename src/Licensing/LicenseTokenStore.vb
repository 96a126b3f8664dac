' Keeps the license token as a JSON file at one path fixed at construction, using the shared JSON
' helpers. The token document wraps the license state with its issue time and a hash of the
' license key.
Imports System
Imports System.Runtime.Serialization
Imports Infrastructure

Namespace Licensing
    <DataContract>
    Public Class LicenseTokenDocument
        <DataMember> Public Property IssuedAtUtc As DateTime = DateTime.MinValue
        <DataMember> Public Property LicenseKeyHash As String = String.Empty
        <DataMember> Public Property License As LicenseState = New LicenseState()
    End Class

    Public NotInheritable Class LicenseTokenStore
        Private ReadOnly _tokenPath As String
        Private ReadOnly _logger As PluginLogger

        Public Sub New(tokenPath As String, logger As PluginLogger)
            _tokenPath = tokenPath
            _logger = logger
        End Sub

        Public Function LoadToken() As LicenseTokenDocument
            Dim value As LicenseTokenDocument = Nothing
            If JsonSerialization.TryLoad(Of LicenseTokenDocument)(_tokenPath, value, _logger) Then
                Return value
            End If
            ' A missing, unreadable or wrongly typed file all end here, so callers cannot tell
            ' these cases apart.
            Return Nothing
        End Function

        Public Sub SaveToken(token As LicenseTokenDocument)
            ' The helper's Boolean result is discarded, so a failed save shows up only in the
            ' logger.
            JsonSerialization.TrySave(Of LicenseTokenDocument)(_tokenPath, token, _logger)
        End Sub

        Public Shared Function ResolveDefaultTokenPath() As String
            Dim common As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            If String.IsNullOrEmpty(common) Then
                ' Falls back to the per-user application data folder when the machine-wide folder
                ' resolves to an empty path.
                common = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            End If
            Return System.IO.Path.Combine(common, "SelreVio", "license-token.json")
        End Function
    End Class
End Namespace
