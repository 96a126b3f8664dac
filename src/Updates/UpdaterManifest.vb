' Shapes update data: a serializable manifest giving a package's version, location, hash,
' signature, minimum plugin version and channel, plus a check result pairing an availability flag,
' manifest and message.
Imports System.Runtime.Serialization

Namespace Updates
    <DataContract()>
    Public Class UpdaterManifest
        <DataMember()> Public Property Version As String = String.Empty
        <DataMember()> Public Property PackageUrl As String = String.Empty
        <DataMember()> Public Property Sha256 As String = String.Empty
        <DataMember()> Public Property Signature As String = String.Empty
        <DataMember()> Public Property MinPluginVersion As String = String.Empty
        <DataMember()> Public Property Channel As String = String.Empty
    End Class

    Public Class UpdateCheckResult
        Public Property IsUpdateAvailable As Boolean = False
        ''' <summary>
        ''' Defaults to Nothing, so a result left unset carries no manifest at all.
        ''' </summary>
        Public Property Manifest As UpdaterManifest = Nothing
        Public Property Message As String = String.Empty
    End Class
End Namespace
