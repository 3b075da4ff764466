Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports RabbitMQ.Client.Events
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ProcessPrintTests
    Private Const Printer As String = "PDF1"
    Private ReadOnly BaseDir As String = AppDomain.CurrentDomain.BaseDirectory

    Private Shared Function StartProgram(ByVal file As String, ByVal args As String) As Process
        Dim info As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file), args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Return Process.Start(info)
    End Function

    Private Shared Function Invoke(ByVal target As Object, ByVal method As String, ParamArray args() As Object) As Object
        Try
            Return target.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    <Fact>
    Public Sub PrintsQueuedTaskWithLabelFromServerAndConfirmsIt()
        Dim taskId As String = CStr(DateTime.Now.Ticks Mod 1000000000)
        ' Digits only: the PDF's text turns letter pairs such as "ff" into ligatures.
        Dim marker As String = "N" & taskId
        Dim work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), marker)).FullName
        File.WriteAllText(Path.Combine(work, "test.mrt#1.0"), "Code: {CODE}")
        File.WriteAllText(Path.Combine(work, "tasks.tsv"), "QUEUE_ID" & vbTab & "QUEUE_PRINTER" & vbTab & "QUEUE_LABEL" & vbTab & "QUEUE_PRINTTIMES" & vbTab & "QUEUE_LANDSCAPE" & vbTab & "QUEUE_DATA" & vbLf &
                          taskId & vbTab & Printer & vbTab & "test.mrt" & vbTab & "1" & vbTab & "False" & vbTab & "<NewDataSet><Data><CODE>" & marker & "</CODE></Data></NewDataSet>" & vbLf)
        If Directory.Exists(Path.Combine(BaseDir, "Reports")) Then Directory.Delete(Path.Combine(BaseDir, "Reports"), True)

        Dim server As Process = StartProgram("PrintServer.exe", String.Format("mq ""{0}"" ""{1}"" localhost", Path.Combine(work, "tasks.tsv"), work))
        Dim worker As Process = Nothing
        Try
            Dim confirmed As New ManualResetEvent(False)
            AddHandler server.OutputDataReceived, Sub(s, e)
                                                      If e.Data IsNot Nothing AndAlso e.Data.Contains("""QUEUE_ID"":""" & taskId & """") Then confirmed.Set()
                                                  End Sub
            server.BeginOutputReadLine()
            worker = StartProgram("MQPrintClientProcess.exe", "")
            Assert.True(confirmed.WaitOne(60000), "no confirmation of the task")
            Assert.True(File.Exists(Path.Combine(BaseDir, "Reports", "test.mrt#1.0")))

            Dim pdfFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
            Dim printed As Boolean = False
            For i As Integer = 1 To 30
                For Each pdf As String In If(Directory.Exists(pdfFolder), Directory.GetFiles(pdfFolder, "*.pdf"), New String() {})
                    Dim text As Process = Process.Start(New ProcessStartInfo("pdftotext", """" & pdf & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                    If text.StandardOutput.ReadToEnd().Contains("Code: " & marker) Then printed = True
                Next
                If printed Then Exit For
                Thread.Sleep(1000)
            Next
            Assert.True(printed, "no PDF shows the task's data")
        Finally
            server.Kill()
            If worker IsNot Nothing Then worker.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub SavedSettingsReadBackAndPasswordIsStoredEncrypted()
        Dim file As String = Path.GetTempFileName()
        IO.File.Delete(file)
        Dim config As New ApplicationConfig()
        config.InitialData(file)
        Assert.Equal(StartType.Service, config.StartMode)
        Assert.Equal(3600, config.ProcessRunTime)
        config.MQPassword = "s3cret"
        config.StartMode = StartType.Form
        config.SaveData()

        Dim reread As New ApplicationConfig()
        reread.InitialData(file)
        Assert.Equal("s3cret", reread.MQPassword)
        Assert.Equal(StartType.Form, reread.StartMode)
        Assert.DoesNotContain("s3cret", IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub LabelReplyIsSavedAndNewestLocalVersionIsUsed()
        Dim reports As String = Path.Combine(BaseDir, "Reports")
        If Directory.Exists(reports) Then Directory.Delete(reports, True)
        Directory.CreateDirectory(reports)
        Dim proc As New ProcessPrint()
        Dim reply As New List(Of Byte) From {13}
        reply.AddRange(Text.Encoding.UTF8.GetBytes("box.mrt"))
        reply.Add(13)
        reply.AddRange(Text.Encoding.UTF8.GetBytes("1.10"))
        reply.Add(13)
        reply.AddRange(Text.Encoding.UTF8.GetBytes("Box {NAME}"))
        Invoke(proc, "OnLabelUpdateQueueReceived", Nothing, New BasicDeliverEventArgs("", 1, False, "", "", Nothing, reply.ToArray()))
        Invoke(proc, "OnLabelUpdateQueueReceived", Nothing, New BasicDeliverEventArgs("", 2, False, "", "", Nothing, New Byte() {15}))
        Assert.Equal("Box {NAME}", File.ReadAllText(Path.Combine(reports, "box.mrt#1.10")))
        Assert.Single(Directory.GetFiles(reports))

        File.WriteAllText(Path.Combine(reports, "box.mrt#1.2"), "old")
        Dim label As LabelEntity = Invoke(proc, "GetLabelFromLocalFile", "box.mrt")
        Assert.Equal("1.10", label.LabelVersion)
        Assert.Throws(Of Exception)(Sub() Invoke(proc, "GetLabelFromLocalFile", "none.mrt"))
    End Sub
End Class
