''' <summary>
''' Appends one tab-separated line per event to the log file it was created with.
''' </summary>
Public NotInheritable Class PluginLogger
    Private ReadOnly _logPath As String

    Public Sub New(logPath As String)
        _logPath = logPath
    End Sub

    Public Sub Write(eventName As String, message As String, ex As Exception, detail As String)
        ' Callers write from their own Catch blocks, so a failed write is swallowed rather than
        ' thrown back into them.
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(_logPath))
            Dim errorText As String = If(ex Is Nothing, String.Empty, ex.GetType().Name & ": " & ex.Message)
            File.AppendAllText(_logPath, $"{DateTime.UtcNow:o}{vbTab}{eventName}{vbTab}{message}{vbTab}{detail}{vbTab}{errorText}" & Environment.NewLine)
        Catch
        End Try
    End Sub
End Class
