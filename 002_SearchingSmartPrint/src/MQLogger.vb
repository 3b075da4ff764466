''' <summary>
''' Appends timestamped lines to Log\MQClientService.log under the application base directory, and
''' creates the Log folder when it is missing. The static constructor reads the logging switch from
''' ApplicationConfig once. When logging is off, or a write fails, LogMessage silently does nothing.
''' </summary>
Public Class MQLogger

    Friend Shared isLog As Boolean = True
    Friend Shared basePath = ""
    Shared Sub New()
        Dim tmpConfig = New ApplicationConfig()
        isLog = tmpConfig.IsLog
        basePath = AppDomain.CurrentDomain.BaseDirectory
    End Sub

    Public Shared Sub LogMessage(ByVal Message As String)
        Try

            If isLog Then
                Dim dirPath = IO.Path.Combine(basePath, "Log")
                If Not IO.Directory.Exists(dirPath) Then
                    IO.Directory.CreateDirectory(dirPath)
                End If
                IO.File.AppendAllText(IO.Path.Combine(basePath, "Log", "MQClientService.log"), DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") + " " + Message + vbCrLf)
            End If
        Catch
        End Try
    End Sub

End Class
