Namespace Global.Beflam.Core
    ''' <summary>
    ''' Writes the print worker's logs into the Log folder under the base directory, beside
    ''' MQLogger's log: Process_yyyyMMdd.log, MQ_yyyyMMdd.log for the queue traffic, and one
    ''' Print_printer_yyyyMMdd.log per printer. Failures are swallowed, so logging never throws.
    ''' </summary>
    Public NotInheritable Class FileWrite
        ''' <summary>
        ''' One lock is shared by every log file, so appends from concurrent threads in this process
        ''' do not interleave.
        ''' </summary>
        Private Shared ReadOnly WriteLocker As New Object

        Public Shared Sub SaveFile(ByVal content As String, ByVal isMQLog As Boolean, ByVal withTime As Boolean, ByVal newLine As Boolean)
            WriteLog(If(isMQLog, "MQ", "Process"), content, withTime, newLine)
        End Sub

        Public Shared Sub SaveFile(ByVal content As String, ByVal printer As String, ByVal withTime As Boolean, ByVal newLine As Boolean)
            ' Each character not allowed in a file name becomes "_". For example, printer a/b logs
            ' to Print_a_b_ followed by the date.
            For Each c As Char In IO.Path.GetInvalidFileNameChars()
                printer = printer.Replace(c, "_"c)
            Next
            WriteLog("Print_" & printer, content, withTime, newLine)
        End Sub

        Public Shared Function GetPrinterLogContent(ByVal printer As String, ByVal content As String) As String
            ' The line starts with the time to the millisecond and the printer in brackets, for
            ' example "09:05:03.120 [PDF1] done".
            Return String.Format("{0} [{1}] {2}", DateTime.Now.ToString("HH:mm:ss.fff"), printer, content)
        End Function

        Private Shared Sub WriteLog(ByVal name As String, ByVal content As String, ByVal withTime As Boolean, ByVal newLine As Boolean)
            Try
                Dim dirPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log")
                ' withTime prefixes the date and the time to the second. newLine appends CRLF on
                ' every platform.
                If withTime Then content = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & " " & content
                If newLine Then content &= vbCrLf
                SyncLock WriteLocker
                    IO.Directory.CreateDirectory(dirPath)
                    ' The day's date is in the file name, so each name starts a new file every
                    ' day.
                    IO.File.AppendAllText(IO.Path.Combine(dirPath, String.Format("{0}_{1:yyyyMMdd}.log", name, DateTime.Now)), content)
                End SyncLock
            Catch
            End Try
        End Sub
    End Class
End Namespace
