Imports System.IO

''' <summary>
''' The log files that the programs write in the Log folder, and the text of the one selected.
''' </summary>
Public Class ctrlDailySetting

    Private ReadOnly LogPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log")

    Private Sub ctrlDailySetting_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Directory.Exists(LogPath) Then
            For Each file As String In Directory.GetFiles(LogPath)
                lstLog.Items.Add(Path.GetFileName(file))
            Next
        End If
    End Sub

    Private Sub lstLog_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstLog.SelectedIndexChanged
        ' The programs may be writing the file, so it is opened for reading with writers allowed.
        Using reader As New StreamReader(New FileStream(Path.Combine(LogPath, CStr(lstLog.SelectedItem)), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            txtLog.Text = reader.ReadToEnd()
        End Using
    End Sub
End Class
