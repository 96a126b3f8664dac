Imports System.Runtime.Serialization

''' <summary>
''' Loaded from settings.json beside the license token; a missing file means these defaults. A
''' missing member reads as Nothing, as the serializer skips the initializers.
''' </summary>
<DataContract>
Public Class PluginSettings
    ''' <summary>
    ''' File path or URL of the update manifest; empty means no update check.
    ''' </summary>
    <DataMember> Public Property UpdateManifestLocation As String = String.Empty
    ''' <summary>
    ''' When set, only a manifest of this channel applies.
    ''' </summary>
    <DataMember> Public Property UpdateChannel As String = String.Empty
End Class
