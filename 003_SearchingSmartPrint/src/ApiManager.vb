Imports System.Net
Imports System.Text

''' <summary>
''' The calls of API mode to the HTTP print server at ApplicationConfig.APIHost. Tables come back
''' as DataSet XML with their schema, so a table without rows still has its columns.
''' </summary>
Public NotInheritable Class ApiManager

    Private Shared Function GetTable(ByVal query As String) As DataTable
        Using client As New WebClient With {.Encoding = Encoding.UTF8}
            Return XMLDataSetConvert.ConvertXMLToDataSet(client.DownloadString(New ApplicationConfig().APIHost & query)).Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' The tasks waiting for these printers, with the QUEUE_* columns that Print reads.
    ''' </summary>
    Public Shared Function getPrintingQueue(ByVal printers As List(Of String)) As DataTable
        Return GetTable("/queue?" & String.Join("&", printers.Select(Function(p) "printer=" & Uri.EscapeDataString(p))))
    End Function

    ''' <summary>
    ''' The label's row (FILEID, FILEVERSION), or no row when the server has no such label.
    ''' </summary>
    Public Shared Function getReportFileTable(ByVal label As String) As DataTable
        Return GetTable("/label?name=" & Uri.EscapeDataString(label))
    End Function

    Public Shared Function getReportFileContent(ByVal fileId As Object) As Byte()
        Using client As New WebClient
            Return client.DownloadData(New ApplicationConfig().APIHost & "/file?id=" & Uri.EscapeDataString(CStr(fileId)))
        End Using
    End Function

    Public Shared Sub confirmPrintTask(ByVal taskId As Long, ByVal ip As String, ByVal hostName As String)
        Using client As New WebClient
            client.UploadValues(New ApplicationConfig().APIHost & "/confirm", New Specialized.NameValueCollection From {{"id", CStr(taskId)}, {"ip", ip}, {"host", hostName}})
        End Using
    End Sub
End Class
