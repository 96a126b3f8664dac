Imports System.Runtime.Serialization

''' <summary>
''' Loaded from settings.json beside the license token; a missing file means these defaults.
''' </summary>
<DataContract>
Public Class PluginSettings
End Class
