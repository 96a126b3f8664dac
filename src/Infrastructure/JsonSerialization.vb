' Reads and writes one object of a data-contract type as a JSON file with
' DataContractJsonSerializer. Both methods return a Boolean instead of throwing, and log any
' caught exception with the file path. Saving writes to a ".tmp" sibling first, so the existing
' file is deleted only after the new content has been fully serialized.
Imports System
Imports System.IO
Imports System.Runtime.Serialization.Json

Namespace Infrastructure
    Friend NotInheritable Class JsonSerialization
        Private Sub New()
        End Sub

        Public Shared Function TryLoad(Of T As Class)(filePath As String, ByRef result As T, logger As PluginLogger) As Boolean
            ' An empty path or a missing file returns False without logging, so an absent file
            ' counts as a normal case rather than an error.
            If String.IsNullOrEmpty(filePath) OrElse Not File.Exists(filePath) Then
                Return False
            End If
            Try
                Dim serializer As New DataContractJsonSerializer(GetType(T))
                Using stream As FileStream = File.OpenRead(filePath)
                    result = TryCast(serializer.ReadObject(stream), T)
                End Using
                ' If the JSON root is not a T, TryCast yields Nothing, so the call returns False
                ' and result ends up Nothing.
                Return result IsNot Nothing
            Catch ex As Exception
                logger.Write("json_load_failed", "Failed to load JSON file.", ex, filePath)
                Return False
            End Try
        End Function

        Public Shared Function TrySave(Of T As Class)(filePath As String, value As T, logger As PluginLogger) As Boolean
            If String.IsNullOrEmpty(filePath) OrElse value Is Nothing Then
                Return False
            End If
            Try
                Dim dir As String = Path.GetDirectoryName(filePath)
                If Not String.IsNullOrEmpty(dir) Then
                    Directory.CreateDirectory(dir)
                End If
                Dim tempPath As String = filePath & ".tmp"
                Dim serializer As New DataContractJsonSerializer(GetType(T))
                Using stream As FileStream = File.Create(tempPath)
                    serializer.WriteObject(stream, value)
                End Using
                If File.Exists(filePath) Then File.Delete(filePath)
                File.Move(tempPath, filePath)
                Return True
            Catch ex As Exception
                logger.Write("json_save_failed", "Failed to save JSON file.", ex, filePath)
                Return False
            End Try
        End Function
    End Class
End Namespace
