Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports RabbitMQ.Client.Events
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ProcessPrintTests
    ' The worker runs one consumer thread per printer; tasks alternate between the two.
    Private Shared ReadOnly Printers() As String = {"PDF1", "PDF2"}
    ''' <summary>
    ''' This is the test domain's base directory, where the worker executable, Reports and
    ''' Application.config are found.
    ''' </summary>
    Private ReadOnly BaseDir As String = AppDomain.CurrentDomain.BaseDirectory

    Private Shared Function StartProgram(ByVal file As String, ByVal args As String) As Process
        ' UseShellExecute must be False for the output to be redirected and read by the caller.
        Dim info As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file), args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Return Process.Start(info)
    End Function

    ''' <summary>
    ''' The method's own exception is rethrown instead of reflection's TargetInvocationException, so
    ''' Assert.Throws sees its real type.
    ''' </summary>
    Private Shared Function Invoke(ByVal target As Object, ByVal method As String, ParamArray args() As Object) As Object
        Try
            Return target.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' A task file with one task per id, for PDF1 and PDF2 in turn, and the label test.mrt#1.0.
    ''' Each task's data is N and its id, in digits only: the PDF's text turns letter pairs such as
    ''' "ff" into ligatures.
    ''' </summary>
    Private Shared Function WriteTasks(ByVal ids() As String, ByVal labels() As String) As String
        ' The folder is named after the first id, so runs with different ids use different
        ' folders.
        Dim work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "tasks" & ids(0))).FullName
        ' The label file is named name#version. Its {CODE} placeholder takes the CODE column of
        ' each task's data.
        File.WriteAllText(Path.Combine(work, "test.mrt#1.0"), "Code: {CODE}")
        Dim lines As New List(Of String) From {String.Join(vbTab, "QUEUE_ID", "QUEUE_PRINTER", "QUEUE_LABEL", "QUEUE_PRINTTIMES", "QUEUE_LANDSCAPE", "QUEUE_DATA")}
        For i As Integer = 0 To ids.Length - 1
            ' i Mod 2 alternates the printers: ids(0) goes to PDF1, ids(1) to PDF2 and ids(2) to
            ' PDF1 again. An id of 123 gives data N123, printed as "Code: N123".
            lines.Add(String.Join(vbTab, ids(i), Printers(i Mod 2), labels(i), "1", "False", "<NewDataSet><Data><CODE>N" & ids(i) & "</CODE></Data></NewDataSet>"))
        Next
        File.WriteAllLines(Path.Combine(work, "tasks.tsv"), lines)
        Return work
    End Function

    ''' <summary>
    ''' Starts the print-server stand-in; the lines it prints are collected in output.
    ''' </summary>
    Private Shared Function StartServer(ByVal mode As String, ByVal work As String, ByVal address As String, ByVal output As List(Of String)) As Process
        ' The arguments are the mode, the task file, the work folder and the address, with the
        ' paths quoted in case they hold spaces.
        Dim server As Process = StartProgram("PrintServer.exe", String.Format("{0} ""{1}"" ""{2}"" {3}", mode, Path.Combine(work, "tasks.tsv"), work, address))
        AddHandler server.OutputDataReceived, Sub(sender, e)
                                                  ' Output arrives on another thread, so the list is
                                                  ' locked here and in Confirmed.
                                                  SyncLock output
                                                      ' A Nothing Data marks the end of the stream and is
                                                      ' not stored.
                                                      If e.Data IsNot Nothing Then output.Add(e.Data)
                                                  End SyncLock
                                              End Sub
        server.BeginOutputReadLine()
        Return server
    End Function

    Private Shared Function Confirmed(ByVal output As List(Of String), ByVal id As String) As Boolean
        SyncLock output
            ' The match includes the quotes around the id, so id 12 does not match a confirmation
            ' for 123.
            Return output.Any(Function(line) line.StartsWith("Confirmed: ") AndAlso line.Contains("""QUEUE_ID"":""" & id & """"))
        End SyncLock
    End Function

    ''' <summary>
    ''' A loopback port that nothing listens on.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a free port. The listener is stopped at once, so nothing
        ' listens on it.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>
    ''' The condition is polled once a second for up to seconds (60 by default). False is returned
    ''' on timeout, so the caller's Assert supplies the message.
    ''' </summary>
    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 60) As Boolean
        For i As Integer = 1 To seconds
            If condition() Then Return True
            Thread.Sleep(1000)
        Next
        Return False
    End Function

    Private Shared Function PdfShows(ByVal id As String) As Boolean
        Dim pdfFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        ' Every PDF in ~/PDF is converted by pdftotext to standard output and searched for "Code:
        ' N" plus the id. This waits up to 60 seconds.
        Return WaitFor(Function() Directory.Exists(pdfFolder) AndAlso Directory.GetFiles(pdfFolder, "*.pdf").Any(
                           Function(pdf) Process.Start(New ProcessStartInfo("pdftotext", """" & pdf & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True}).StandardOutput.ReadToEnd().Contains("Code: N" & id)))
    End Function

    <Fact>
    Public Sub PrintsQueuedTasksOfTwoPrintersWithLabelFromServerAndConfirmsThem()
        ' The ids come from the clock's ticks modulo 1,000,000,000, so one run's ids differ from
        ' earlier runs' confirmations and PDFs.
        Dim first As Long = DateTime.Now.Ticks Mod 1000000000
        Dim ids() As String = {CStr(first), CStr(first + 1)}
        Dim work As String = WriteTasks(ids, {"test.mrt", "test.mrt"})
        ' Reports is removed, so the label must come from the server instead of a local file.
        If Directory.Exists(Path.Combine(BaseDir, "Reports")) Then Directory.Delete(Path.Combine(BaseDir, "Reports"), True)

        Dim output As New List(Of String)
        Dim server As Process = StartServer("mq", work, "localhost", output)
        Dim worker As Process = Nothing
        Try
            worker = StartProgram("MQPrintClientProcess.exe", "")
            Assert.True(WaitFor(Function() Confirmed(output, ids(0)) AndAlso Confirmed(output, ids(1))), "the tasks were not confirmed")
            ' The label fetched from the server is kept under Reports as name#version.
            Assert.True(File.Exists(Path.Combine(BaseDir, "Reports", "test.mrt#1.0")))
            Assert.True(PdfShows(ids(0)) AndAlso PdfShows(ids(1)), "no PDF shows the tasks' data")
        Finally
            server.Kill()
            ' worker stays Nothing when StartProgram threw.
            If worker IsNot Nothing Then worker.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub MQModeBindsThePrintersOnTheNextPassWhenTheBrokerWasUnreachable()
        Dim first As Long = DateTime.Now.Ticks Mod 1000000000
        Dim ids() As String = {CStr(first), CStr(first + 1)}
        Dim work As String = WriteTasks(ids, {"test.mrt", "test.mrt"})
        Dim configFile As String = Path.Combine(BaseDir, "Application.config")
        Dim original As String = File.ReadAllText(configFile)
        ' The worker reaches the broker through a port of its own, which is closed on its first pass.
        Dim forwarder As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, FreePort())
        Dim config As New ApplicationConfig()
        ' The worker is pointed at the forwarder's port instead of the broker's.
        config.MQPort = CType(forwarder.LocalEndpoint, Net.IPEndPoint).Port
        config.SaveData()

        Dim output As New List(Of String)
        Dim server As Process = StartServer("mq", work, "localhost", output)
        Dim worker As Process = StartProgram("MQPrintClientProcess.exe", "")
        Try
            ' This gives the worker's first pass time to fail before the port opens.
            Thread.Sleep(5000)
            forwarder.Start()
            Dim forward As New Thread(Sub()
                                          Try
                                              While True
                                                  ' Each accepted connection is paired with one to the
                                                  ' broker on 5672, the default AMQP port. The streams
                                                  ' are copied both ways without waiting, and the loop
                                                  ' ends when Stop makes AcceptTcpClient throw.
                                                  Dim client As Net.Sockets.TcpClient = forwarder.AcceptTcpClient()
                                                  Dim broker As New Net.Sockets.TcpClient("localhost", 5672)
                                                  client.GetStream().CopyToAsync(broker.GetStream())
                                                  broker.GetStream().CopyToAsync(client.GetStream())
                                              End While
                                          Catch ex As Exception
                                          End Try
                                      End Sub) With {.IsBackground = True}
            forward.Start()
            ' The longer 90-second wait allows for the worker's later pass, which must bind both
            ' printers.
            Assert.True(WaitFor(Function() Confirmed(output, ids(0)) AndAlso Confirmed(output, ids(1)), 90), "the tasks were not confirmed")
        Finally
            forwarder.Stop()
            server.Kill()
            ' Kill throws on a process that has already exited, so this is checked first.
            If Not worker.HasExited Then worker.Kill()
            File.WriteAllText(configFile, original)
        End Try
    End Sub

    <Fact>
    Public Sub DataSetTurnsIntoXmlThatReadsBack()
        Dim data As New DataSet()
        data.Tables.Add("Data").Columns.Add("CODE")
        data.Tables(0).Rows.Add("N1")
        Dim xml As String = XMLDataSetConvert.ConvertDataSetToXML(data)
        ' The XML must have the NewDataSet root that the tasks' QUEUE_DATA uses, and reading it
        ' back must give N1 again.
        Assert.StartsWith("<NewDataSet>", xml, StringComparison.Ordinal)
        Assert.Equal("N1", XMLDataSetConvert.ConvertXMLToDataSet(xml).Tables(0).Rows(0)("CODE"))
    End Sub

    <Fact>
    Public Sub ApiModePrintsTheTasksOfOnePassAndConfirmsThem()
        Dim first As Long = DateTime.Now.Ticks Mod 1000000000
        Dim ids() As String = {CStr(first), CStr(first + 1), CStr(first + 2)}
        ' The third task's label is not on the server: with IgnorePrintFail (the default) it is
        ' passed over and not confirmed.
        Dim work As String = WriteTasks(ids, {"test.mrt", "test.mrt", "missing.mrt"})
        If Directory.Exists(Path.Combine(BaseDir, "Reports")) Then Directory.Delete(Path.Combine(BaseDir, "Reports"), True)
        Dim configFile As String = Path.Combine(BaseDir, "Application.config")
        Dim original As String = File.ReadAllText(configFile)
        ' ApiManager appends paths such as /queue, so APIHost gets the address without a slash and
        ' the server gets it with one.
        Dim address As String = "http://127.0.0.1:" & FreePort()
        Dim config As New ApplicationConfig()
        config.UseAPI = True
        config.APIHost = address
        config.SaveData()

        Dim output As New List(Of String)
        Dim server As Process = StartServer("api", work, address & "/", output)
        Try
            Thread.Sleep(1000)
            ' In API mode the worker makes one pass and then exits, which must happen within 60
            ' seconds.
            Assert.True(StartProgram("MQPrintClientProcess.exe", "").WaitForExit(60000), "the API pass did not end")
            Assert.True(WaitFor(Function() Confirmed(output, ids(0)) AndAlso Confirmed(output, ids(1))), "the tasks were not confirmed")
            ' The third task's label is missing, so it must not be confirmed.
            Assert.False(Confirmed(output, ids(2)))
            Assert.True(File.Exists(Path.Combine(BaseDir, "Reports", "test.mrt#1.0")))
            Assert.True(PdfShows(ids(0)) AndAlso PdfShows(ids(1)), "no PDF shows the tasks' data")
        Finally
            server.Kill()
            File.WriteAllText(configFile, original)
        End Try
    End Sub

    <Fact>
    Public Sub SavedSettingsReadBackAndPasswordIsStoredEncrypted()
        Dim file As String = Path.GetTempFileName()
        ' GetTempFileName creates the file, and deleting it makes InitialData start from no file.
        ' The defaults are then read: Service mode and ProcessRunTime 3600.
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
        ' The reread returns the password while the file text does not hold it, so it is stored
        ' encrypted and decrypted on reading.
        Assert.DoesNotContain("s3cret", IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub LabelReplyIsSavedAndNewestLocalVersionIsUsed()
        Dim reports As String = Path.Combine(BaseDir, "Reports")
        If Directory.Exists(reports) Then Directory.Delete(reports, True)
        Directory.CreateDirectory(reports)
        Dim proc As New ProcessPrint()
        ' The reply is byte 13, the label name, 13, the version, 13, then the content. It must be
        ' saved as box.mrt#1.10 holding that content.
        Dim reply As New List(Of Byte) From {13}
        reply.AddRange(Text.Encoding.UTF8.GetBytes("box.mrt"))
        reply.Add(13)
        reply.AddRange(Text.Encoding.UTF8.GetBytes("1.10"))
        reply.Add(13)
        reply.AddRange(Text.Encoding.UTF8.GetBytes("Box {NAME}"))
        Invoke(proc, "OnLabelUpdateQueueReceived", Nothing, New BasicDeliverEventArgs("", 1, False, "", "", Nothing, reply.ToArray()))
        ' A body of the single byte 15 comes next. Assert.Single below shows it adds no file.
        Invoke(proc, "OnLabelUpdateQueueReceived", Nothing, New BasicDeliverEventArgs("", 2, False, "", "", Nothing, New Byte() {15}))
        Assert.Equal("Box {NAME}", File.ReadAllText(Path.Combine(reports, "box.mrt#1.10")))
        Assert.Single(Directory.GetFiles(reports))

        ' As text, 1.2 sorts after 1.10, but 1.10 must be chosen, so versions compare part by part
        ' as numbers.
        File.WriteAllText(Path.Combine(reports, "box.mrt#1.2"), "old")
        Dim label As LabelEntity = Invoke(proc, "GetLabelFromLocalFile", "box.mrt")
        Assert.Equal("1.10", label.LabelVersion)
        ' A label with no local file must make the method throw Exception.
        Assert.Throws(Of Exception)(Sub() Invoke(proc, "GetLabelFromLocalFile", "none.mrt"))
    End Sub
End Class
