' Runs a label-printing service that sends report jobs to the locally installed printers, in one
' of two modes chosen by the UseAPI setting. StartServer must run InitSettings first, because the
' RabbitMQ connection factory built there is used by every later queue call; it then starts one
' server thread. In queue mode that thread loops once a minute until the configured run time
' passes: it keeps a per-process label reply queue alive and starts an MQPrint consumer thread for
' each printer not yet in PrinterList, which is shared with those threads under PrinterSyncObj. In
' API mode the thread fetches pending jobs from ApiManager once, passes each to Print, and ends.
' Print loads templates through GetLabelReportMQ, which caches them in PrintReportsDict and, in
' queue mode, asks a label server for them and falls back to files stored in the Reports folder.
Imports System.ServiceProcess
Imports System.Threading
Imports System.Data
Imports Beflam.Core
Imports System.Drawing.Printing
Imports System.Text
Imports System.IO
Imports System.Net
Imports RabbitMQ.Client
Imports RabbitMQ.Client.Events

Partial Public Class ProcessPrint
    ''' <summary>
    ''' Source of every setting copied in InitSettings; its UseAPI flag is also read again in the
    ''' server thread, Print and GetLabelReportMQ to choose between queue and API behaviour.
    ''' </summary>
    Private objSystem As ApplicationConfig = New ApplicationConfig
    ''' <summary>
    ''' Printer name to its open connection and channel. In queue mode an entry exists only after
    ''' MQPrint has bound that printer's queue. In API mode the values stay Nothing and only the
    ''' keys are used.
    ''' </summary>
    Private PrinterList As Dictionary(Of String, MQueueEntity) = New Dictionary(Of String, MQueueEntity)
    ''' <summary>
    ''' When true, Print collects a step-by-step trace and the server loop logs a process snapshot
    ''' on each pass.
    ''' </summary>
    Private IsDetailLog As Boolean = False
    ''' <summary>
    ''' When true, a failed job is logged and Print returns normally, so the caller cannot tell it
    ''' apart from a printed job.
    ''' </summary>
    Private _IsIgnorePrintFail As Boolean
    ''' <summary>
    ''' Maximum run time in seconds for the queue loop. A value of 0 or less means the loop never
    ''' ends on its own.
    ''' </summary>
    Private RunTime As Integer = 0
    Private serverThread As Thread = Nothing
    ''' <summary>
    ''' True sends one print call with Copies set to the job's count. False sends that many separate
    ''' single-copy calls.
    ''' </summary>
    Private PrintMode As Boolean = True ''是否使用打印驱动模式
    ''' <summary>
    ''' Host name and IP are filled on the server thread and stay empty if the lookup fails. They go
    ''' into the label connection name, the label request and the API confirmation.
    ''' </summary>
    Private HostNameStr As String = ""
    Private HostIPStr As String = ""
    ''' <summary>
    ''' Cache of loaded templates, keyed by the label string exactly as it arrives in the job,
    ''' extension included. It is emptied whenever a retried print also fails.
    ''' </summary>
    Private PrintReportsDict As New Dictionary(Of String, LabelEntity)
    ''' <summary>
    ''' Label files are stored here under the name "label#version", for example "box.mrt#1.2".
    ''' </summary>
    Private PrintReportsPath As String
    Private dtBegin As DateTime
    ''' <summary>
    ''' One label connection and channel per process; LabelUpdateQueueDeclare rebuilds both whenever
    ''' the channel is missing or closed.
    ''' </summary>
    Private mqLabelConnection As IConnection = Nothing
    Private mqLabelChannel As IModel = Nothing
    Private factory As ConnectionFactory
    Private Const PRINTER_ID As String = "X-PRINTER_ID"
    Private Const LABEL_ID As String = "X-LABEL_ID"
    Private Const LABEL_VER As String = "X-LABEL_VER"
    ''' <summary>
    ''' Direct exchanges. Print jobs and confirmations are routed by queue name, and label requests
    ''' use the label exchange name itself as their routing key.
    ''' </summary>
    Private Const ExchangeQueueName As String = "searching.mqprint"
    Private Const ExchangeQueueConfirmName As String = "searching.mqprint.confirm"
    Private Const ExchangeQueueLabelName As String = "searching.mqprint.label"
    ''' <summary>
    ''' Unique per instance (exchange name, ".", a new GUID), so each running process has its own
    ''' reply queue. It is also the binding key and travels in each label request as QUEUE.
    ''' </summary>
    Private mQueueLabelName As String
    Private Const Printer_QueueId As String = "Printer_QueueId"


    ''' <summary>
    ''' Shared across instances. PrinterSyncObj guards PrinterList. LabelReportSyncLocker serialises
    ''' rebuilding the label channel and the network path of template loading.
    ''' </summary>
    Private Shared PrinterSyncObj As New Object
    Private Shared LabelReportSyncLocker As New Object

    ''' <summary>
    ''' Only computes names here; no folder or broker is touched until InitSettings runs.
    ''' </summary>
    Public Sub New()
        PrintReportsPath = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory(), "Reports")
        mQueueLabelName = String.Format("{0}.{1}", ExchangeQueueLabelName, Guid.NewGuid().ToString())
    End Sub

    ''' <summary>
    ''' Copies the settings and creates the Reports folder. The connection factory is built only in
    ''' queue mode, so queue code must never run with UseAPI on. On any failure whose message
    ''' mentions RPC, the Windows print spooler is started if it is not running. The original
    ''' exception is then rethrown even after a successful restart, so StartServer still fails.
    ''' </summary>
    Private Sub InitSettings()

        Try
            Console.WriteLine("Begin InitSettings")
            '初始化相应的集合

            IsDetailLog = objSystem.IsDetailLog
            _IsIgnorePrintFail = objSystem.IgnorePrintFail
            RunTime = objSystem.ProcessRunTime
            PrintMode = objSystem.IsUsePrinterDrive

            If Directory.Exists(PrintReportsPath) = False Then
                Directory.CreateDirectory(PrintReportsPath)
            End If

            If (objSystem.UseAPI = False) Then
                '初始化消息队列
                factory = New ConnectionFactory()
                factory.HostName = objSystem.MQServer
                factory.Port = objSystem.MQPort
                factory.UserName = objSystem.MQUserName
                factory.Password = objSystem.MQPassword
                factory.Protocol = Protocols.DefaultProtocol
                ' Background I/O threads let the process end once the main loop ends.
                factory.UseBackgroundThreadsForIO = True
            End If
            Console.WriteLine("End InitSettings")
        Catch ex As Exception
            FileWrite.SaveFile(ex.ToString(), False, True, True)
            ''模拟重启服务
            Try
                If ex.Message.Contains("RPC") OrElse ex.Message.Contains("rpc") Then
                    Dim controller As New ServiceController("Spooler")
                    If controller.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                        FileWrite.SaveFile("检测到Spooler 服务已经停止", False, True, True)
                        ' 100000 ms gives the spooler up to 100 seconds to reach Running before
                        ' WaitForStatus throws.
                        Dim timeout As TimeSpan = TimeSpan.FromMilliseconds(100000)

                        FileWrite.SaveFile("正在重新启动Spooler服务", False, True, True)
                        controller.Start()
                        controller.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running, timeout)
                    End If
                End If
            Catch ex2 As Exception
                FileWrite.SaveFile("Spooler服务启动异常：" & ex2.ToString(), False, True, True)
                ' A failed spooler start replaces the original exception with its own.
                Throw ex2
            End Try

            Throw ex

        End Try


    End Sub

    ''' <summary>
    ''' An exception from InitSettings reaches the caller before the thread is created, so no
    ''' printing starts with half-read settings.
    ''' </summary>
    Public Sub StartServer()

        InitSettings()
        FileWrite.SaveFile("StartServer ------------------", False, True, True)
        serverThread = New Thread(AddressOf ServerThreadStart)
        serverThread.Start()
    End Sub


    ''' <summary>
    ''' Body of the single server thread. Its outer Catch only logs, so any escaping exception ends
    ''' the thread and with it all further polling.
    ''' </summary>
    Private Sub ServerThreadStart()
        Console.WriteLine("ServerThreadStart")

        Try
            HostNameStr = Dns.GetHostName()
            Dim ipadrlist As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName())
            ' Takes the last address the DNS lookup returns. A lookup failure is only logged, and
            ' printing goes on with empty host strings.
            HostIPStr = ipadrlist.AddressList(ipadrlist.AddressList.Length - 1).ToString()
        Catch ex As Exception
            FileWrite.SaveFile(ex.ToString, False, True, True)
        End Try
        Try
            dtBegin = DateTime.Now
            FileWrite.SaveFile("初始化完成，开始打印", False, True, True)
            '开始打印
            If (objSystem.UseAPI = False) Then
                Do

                    ' Checked only at the top of each pass, so with RunTime 3600 the loop stops at
                    ' the first pass starting after one hour, up to about 60 seconds late.
                    If RunTime > 0 Then
                        Dim dtLongOn As TimeSpan = DateTime.Now.Subtract(dtBegin)
                        If dtLongOn.TotalSeconds > RunTime Then
                            FileWrite.SaveFile("运行时间到，结束当前进程", False, True, True)
                            Exit Do
                        End If
                    End If


                    '//判断是否存在标签更新队列
                    ' A broker that cannot be reached is tried again on the next pass.
                    Try
                        ' Does nothing while the label channel is still open, so calling it on
                        ' every pass only costs a check.
                        LabelUpdateQueueDeclare()
                    Catch ex As Exception
                        FileWrite.SaveFile(String.Format("label queue with ex - {0}", ex.Message), True, True, True)
                    End Try

                    If IsDetailLog Then
                        ' GetProcessInfo never throws; it returns its error text instead.
                        FileWrite.SaveFile(GetProcessInfo(), False, True, True)
                    End If

                    ' Removing entries while enumerating the dictionary would throw, so the
                    ' loop walks a snapshot of the keys instead. The consumer threads change
                    ' the dictionary too, so it is read and changed under PrinterSyncObj.
                    SyncLock PrinterSyncObj
                    ' Entries whose CheckStatus is False are dropped here, so the
                    ' installed-printer scan below starts a fresh MQPrint for them in the same
                    ' pass.
                    Dim keys() As String = PrinterList.Keys.ToArray
                    For Each key As String In keys
                        If PrinterList.ContainsKey(key) Then
                            If PrinterList(key).CheckStatus = False Then
                                PrinterList.Remove(key)
                            End If
                        End If
                    Next
                    ' A new thread is started for each installed printer that has no entry. It
                    ' adds its own entry only after binding, and only once this pass releases the
                    ' lock. If binding is still unfinished on the next pass, a second thread can
                    ' start; MQPrint copes by closing the older connection when it finds an
                    ' existing entry.
                    For Each strPrinterName As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters()
                        If PrinterList.ContainsKey(strPrinterName) = False Then
                            Dim PrinterQueueThread As Thread = New Thread(AddressOf MQPrint)
                            PrinterQueueThread.Start(strPrinterName)
                        End If
                    Next
                    End SyncLock
                    ' The lock is released before sleeping, so consumer threads can register
                    ' meanwhile.
                    Thread.Sleep(60 * 1000) '一分钟循环一次
                Loop
            Else '使用API
                ' PrinterList serves here only as a list of names to send to the API. The values
                ' are Nothing, and this branch never touches the broker factory, which does not
                ' exist in API mode.
                For Each strPrinterName As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters()
                    If PrinterList.ContainsKey(strPrinterName) = False Then
                        PrinterList.Add(strPrinterName, Nothing)
                    End If
                Next
                Dim dtQueue As DataTable = ApiManager.getPrintingQueue(PrinterList.Keys.ToList())
                ' Each row becomes a column-name to value map, the same shape Print reads. A job
                ' that fails without IgnorePrintFail throws out of this loop into the outer Catch,
                ' and the remaining rows are not printed.
                For Each row In dtQueue.Rows
                    Dim data As New Dictionary(Of String, Object)
                    For Each col As DataColumn In dtQueue.Columns
                        data.Add(col.ColumnName, row(col.ColumnName))
                    Next
                    Print(data)
                Next
            End If

        Catch ex As System.Exception
            FileWrite.SaveFile("Main Thread Exit With Exception: " & ex.ToString, False, True, True)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on its own thread for one printer. It opens a connection named after the printer and
    ''' declares durable queues named after the printer and "printer-confirm", each bound with its
    ''' own name as routing key. It then starts consuming jobs and records the connection in
    ''' PrinterList. On any failure it removes the entry and closes the connection, so the next
    ''' server pass retries the printer.
    ''' </summary>
    Private Sub MQPrint(ByVal printer As String)
        Dim printerConnection As IConnection = Nothing
        Try
            '获得队列信息
            FileWrite.SaveFile(String.Format("{0} MQPrint QueueBinding......", printer), True, True, True)

            printerConnection = factory.CreateConnection(printer)

            Dim printerChannel = printerConnection.CreateModel()
            ' The shutdown handler only logs. Reconnection happens through the CheckStatus sweep
            ' in the server loop.
            AddHandler printerChannel.ModelShutdown, AddressOf MQPrintShutDown

            '设置交换队列   
            printerChannel.ExchangeDeclare(ExchangeQueueName, "direct", True)
            printerChannel.ExchangeDeclare(ExchangeQueueConfirmName, "direct", True)
            '定义打印队列
            printerChannel.QueueDeclare(printer, True, False, False, Nothing)

            printerChannel.QueueDeclare(String.Format("{0}-confirm", printer), True, False, False, Nothing)
            '将队列通过路由键绑定到对应的交换队列


            printerChannel.QueueBind(printer, ExchangeQueueName, printer)
            printerChannel.QueueBind(String.Format("{0}-confirm", printer), ExchangeQueueConfirmName, String.Format("{0}-confirm", printer))
            '设置队列最大并发为1
            printerChannel.BasicQos(0, 1, False)

            Dim consumer As EventingBasicConsumer = New EventingBasicConsumer(printerChannel)
            AddHandler consumer.Shutdown, AddressOf MQPrintShutDown
            ' Each delivered job is handled by MQPrintReceived on the client library's dispatch
            ' thread.
            AddHandler consumer.Received, AddressOf MQPrintReceived
            '绑定消息接收后的事件委托
            printerChannel.BasicConsume(printer, False, consumer)
            '消息队列已绑定并设置好接收处理函数
            SyncLock PrinterSyncObj
            If PrinterList.ContainsKey(printer) Then
                Dim entity As MQueueEntity = PrinterList(printer)
                ' Closes a connection left by an earlier thread for the same printer before
                ' replacing its entry, so only one consumer per printer stays registered.
                If entity.Connection IsNot Nothing AndAlso entity.Connection.IsOpen Then
                    entity.Connection.Close()
                End If
                PrinterList(printer) = New MQueueEntity(printer, printerConnection, printerChannel)
            Else
                PrinterList.Add(printer, New MQueueEntity(printer, printerConnection, printerChannel))
            End If
            End SyncLock
            FileWrite.SaveFile(String.Format("{0} MQPrint QueueBinded!", printer), True, True, True)


        Catch ex As Exception

            ' Cleanup runs for failures at any step, including after the entry was already
            ' registered.
            SyncLock PrinterSyncObj
            If PrinterList.ContainsKey(printer) Then
                PrinterList.Remove(printer)
            End If
            End SyncLock
            If printerConnection IsNot Nothing AndAlso printerConnection.IsOpen Then
                printerConnection.Close()
            End If
            FileWrite.SaveFile(String.Format("{0} MQPrint Exception with {1}", printer, ex.Message), True, True, True)
        End Try

    End Sub

    ''' <summary>
    ''' Initiator tells whether the application, the library or the broker closed the channel.
    ''' </summary>
    Private Sub MQPrintShutDown(sender As Object, e As ShutdownEventArgs)
        FileWrite.SaveFile(String.Format("MQPrint - Consumer Shutdown with {0}", e.Initiator), True, True, True)
    End Sub

    ''' <summary>
    ''' Prints one job described by the QUEUE_* keys. QUEUE_ID and QUEUE_PRINTER are converted
    ''' before the Try, so a missing or invalid value there throws without any log. Each table of
    ''' the job's data set is printed through a fresh clone of the cached template. Afterwards the
    ''' job is confirmed to the API in API mode, and in every case the trace is written to the log.
    ''' </summary>
    Private Sub Print(ByVal data As Dictionary(Of String, Object))
        Dim PrintTaskDetail As New StringBuilder
        Dim TaskId As Long = CLng(data("QUEUE_ID"))
        Dim Printer As String = CStr(data("QUEUE_PRINTER"))
        Try

            Dim vLABEL = data("QUEUE_LABEL")
            Dim vDATA = data("QUEUE_DATA")

            Dim PrintTimes As Integer = CInt(data("QUEUE_PRINTTIMES"))
            Dim PrintLandscape As Boolean = CBool(data("QUEUE_LANDSCAPE"))
            Dim PrintDataSet As DataSet = XMLDataSetConvert.ConvertXMLToDataSet(vDATA)

            ' The extension after the last dot picks the renderer. For "box.mrt" part is 3 and
            ' "MRT" selects the template path. Any other extension, a name without a dot, or a
            ' name whose only dot is first skips printing but still reaches the success steps
            ' below.
            Dim part As Integer = vLABEL.LastIndexOf(".")
            If part > 0 Then
                Select Case vLABEL.Substring(part + 1).ToUpper().Trim()
                    Case "RPT", "MRT"  '默认

                        Dim PrintLabelReportEntity As LabelEntity = GetLabelReportMQ(Printer, vLABEL)
                        If PrintLabelReportEntity IsNot Nothing Then
                            Dim PrinterSettings As New System.Drawing.Printing.PrinterSettings
                            PrinterSettings.PrinterName = Printer
                            ' CShort throws an OverflowException when the copy count exceeds
                            ' 32767; the outer Catch handles it like any other failure.
                            PrinterSettings.Copies = CShort(PrintTimes)
                            PrinterSettings.DefaultPageSettings.Landscape = PrintLandscape
                            If IsDetailLog Then PrintTaskDetail.AppendLine(FileWrite.GetPrinterLogContent(Printer, String.Format("Begin Print {0}", TaskId)))
                            Console.WriteLine(Printer & "-" & DateTime.Now.ToString("yyyy/MM/dd hh: mm:ss") & String.Format("-Begin Print {0}", TaskId))
                            '''''数据源
                            If PrintDataSet IsNot Nothing Then
                                ' Each table of the data set is printed as its own document,
                                ' registered under the business-object name "Data" that the
                                ' template binds to.
                                For Each Dt As DataTable In PrintDataSet.Tables
                                    If IsDetailLog Then PrintTaskDetail.AppendLine(FileWrite.GetPrinterLogContent(Printer, "Report Clone"))
                                    ' Cloning keeps the cached template free of this job's data
                                    ' and render state.
                                    Dim rep As Stimulsoft.Report.StiReport = PrintLabelReportEntity.LabelData.Report.Clone()
                                    If IsDetailLog Then PrintTaskDetail.AppendLine(FileWrite.GetPrinterLogContent(Printer, "RegBusinessObject"))
                                    rep.RegBusinessObject("Data", "Data", Dt)
                                    If IsDetailLog Then PrintTaskDetail.AppendLine(FileWrite.GetPrinterLogContent(Printer, "Render"))
                                    rep.Render(False)
                                    If IsDetailLog Then PrintTaskDetail.AppendLine(FileWrite.GetPrinterLogContent(Printer, "PrintMode" & PrintMode.ToString()))

                                    Try
                                        ' With 3 copies, driver mode makes one call with Copies 3,
                                        ' while the other mode makes three calls with Copies 1.
                                        ' That leaves Copies at 1 for later tables and for the
                                        ' retry.
                                        If PrintMode Then

                                            rep.Print(False, PrinterSettings)
                                        Else
                                            For i As Integer = 1 To PrintTimes
                                                PrinterSettings.Copies = 1
                                                rep.Print(False, PrinterSettings)
                                            Next
                                        End If
                                    Catch exPrint As Exception
                                        ' On failure the template is reloaded from its file,
                                        ' rendered with the same table and printed once more.
                                        ' If that also fails, the whole cache is cleared so
                                        ' later jobs reload their templates, and the failure
                                        ' goes on to the outer Catch.
                                        PrintTaskDetail.AppendLine(FileWrite.GetPrinterLogContent(Printer, exPrint.ToString()))
                                        Try
                                            ' The reloaded template replaces LabelData on the
                                            ' cached entity, so later jobs for this label use the
                                            ' fresh copy.
                                            PrintLabelReportEntity.LabelData = New reportStimu(PrintLabelReportEntity.LabelVersion, PrintLabelReportEntity.LabelName, PrintLabelReportEntity.LabelPath)
                                            Using repRetry As Stimulsoft.Report.StiReport = PrintLabelReportEntity.LabelData.Report.Clone()
                                                repRetry.RegBusinessObject("Data", "Data", Dt)
                                                repRetry.Render(False)
                                                repRetry.Print(False, PrinterSettings)
                                            End Using

                                        Catch exRetry As Exception
                                            If IsDetailLog Then PrintTaskDetail.AppendLine(FileWrite.GetPrinterLogContent(Printer, "Exception at Report Print" & exRetry.Message & "Report Dictionary Clear"))
                                            PrintReportsDict.Clear()
                                            Throw
                                        End Try

                                    Finally
                                        If IsDetailLog Then PrintTaskDetail.AppendLine(FileWrite.GetPrinterLogContent(Printer, "Report Cache Clear"))
                                        rep.BusinessObjectsStore.Clear()
                                        rep.ClearAllStates()
                                        Stimulsoft.Report.StiReport.ClearImageCache()
                                        Stimulsoft.Report.StiReport.ClearReportCache()
                                        rep.Dispose()
                                    End Try

                                Next
                            Else
                                ' A data set that cannot be built fails the job. With
                                ' IgnorePrintFail on, it is still reported as printed.
                                Throw New Exception(String.Format("QUEUE_DATA null?? {0}-{1}", TaskId, vDATA))
                            End If
                            If IsDetailLog Then
                                PrintTaskDetail.AppendLine(FileWrite.GetPrinterLogContent(Printer, String.Format("End Print {0}", TaskId)))
                            End If
                            Console.WriteLine(Printer & "-" & System.DateTime.Now.ToString("yyyy/MM/dd hh:mm:ss") & String.Format("-End Print {0}", TaskId))
                        Else
                            ' Reached when no template entity came back for the label.
                            Throw New Exception(Printer + "-" + "报表文件" + vLABEL + "不存在!")
                        End If
                End Select
            End If

            If IsDetailLog Then PrintTaskDetail.AppendLine(FileWrite.GetPrinterLogContent(Printer, "Confirm Print Task"))

            ' Only API mode confirms the task here, using the host strings filled by the server
            ' thread.
            If objSystem.UseAPI Then
                ApiManager.confirmPrintTask(TaskId, HostIPStr, HostNameStr)
            End If

            PrintTaskDetail.AppendLine(FileWrite.GetPrinterLogContent(Printer, TaskId.ToString & "/" & HostIPStr & "/" & HostNameStr & " 打印成功."))
            Console.WriteLine(Printer & "-" & TaskId.ToString & "/" & HostIPStr & "/" & HostNameStr & " 打印成功.")
        Catch ex As Exception
            PrintTaskDetail.AppendLine(FileWrite.GetPrinterLogContent(Printer, ex.ToString()))
            Console.WriteLine(ex.Message)
            ' With the flag on, the exception is swallowed, so the API confirmation above is
            ' skipped even though the job counts as done.
            If _IsIgnorePrintFail = True Then '利用网络打印 是否打印失败仍会扣点
                PrintTaskDetail.AppendLine(FileWrite.GetPrinterLogContent(Printer, "打印失败，IgnorePrintFail为True，系统默认打印成功！"))
                Console.WriteLine(Printer & "-打印失败，IgnorePrintFail为True，系统默认打印成功！")
            Else
                Throw ex

            End If
        Finally
            ' The collected trace is saved in every case, together with the printer name, whether
            ' the job succeeded, was ignored or rethrown.
            FileWrite.SaveFile(PrintTaskDetail.ToString(), Printer, True, True)
        End Try

    End Sub
    ''' <summary>
    ''' Rebuilds the label reply channel only when it is missing or closed. Holding
    ''' LabelReportSyncLocker means a rebuild waits while GetLabelReportMQ is polling for a
    ''' template, and the reverse.
    ''' </summary>
    Private Sub LabelUpdateQueueDeclare()
        SyncLock LabelReportSyncLocker
            If mqLabelChannel Is Nothing OrElse mqLabelChannel.IsOpen = False Then
                If mqLabelChannel Is Nothing Then
                    FileWrite.SaveFile("label queue new", True, True, True)
                Else
                    FileWrite.SaveFile("label queue create", True, True, True)
                End If
                '正常情况下 Connection是没有机会关闭的 这里只是为了做一下检查
                If mqLabelConnection IsNot Nothing AndAlso mqLabelConnection.IsOpen Then
                    mqLabelConnection.Close()
                End If
                '初始化消息队列
                mqLabelConnection = factory.CreateConnection("searching.mqprint.label." & HostIPStr)
                mqLabelChannel = mqLabelConnection.CreateModel()
                mqLabelChannel.ExchangeDeclare(ExchangeQueueLabelName, "direct", True)
                ' Non-durable, exclusive and auto-delete: only this connection can use the queue,
                ' and the broker drops it once the connection goes away. A rebuild therefore
                ' declares it afresh under the same name.
                mqLabelChannel.QueueDeclare(mQueueLabelName, False, True, True, Nothing)
                mqLabelChannel.QueueBind(mQueueLabelName, ExchangeQueueLabelName, mQueueLabelName)
                Dim Consumer_Received As EventingBasicConsumer = New EventingBasicConsumer(mqLabelChannel)
                AddHandler Consumer_Received.Received, AddressOf OnLabelUpdateQueueReceived
                ' autoAck True: a reply is removed from the queue as soon as it is delivered, even
                ' if saving the file then fails.
                mqLabelChannel.BasicConsume(mQueueLabelName, True, Consumer_Received)
                FileWrite.SaveFile("label queue binded", True, True, True)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Handles a label server reply. The first byte selects the kind; only 13 carries a file, and
    ''' the other values are just logged through the Catch. Only the file is written here. The cache
    ''' entry is created later, when GetLabelFromLocalFile reads the folder.
    ''' </summary>
    Private Sub OnLabelUpdateQueueReceived(sender As Object, e As BasicDeliverEventArgs)

        Try
            Dim bodyByte() As Byte = e.Body
            FileWrite.SaveFile("label queue received - " & bodyByte(0).ToString(), True, True, True)
            ' The frame is 13, the name bytes, 13, the version bytes, 13, then the file bytes. An
            ' empty body fails on bodyByte(0) and is only logged.
            If bodyByte(0) = 13 Then
                '//1 read labelname
                Dim data As New List(Of Byte)
                Dim index As Integer
                For index = 1 To bodyByte.Length - 1
                    If bodyByte(index) = 13 Then
                        Exit For
                    End If
                    data.Add(bodyByte(index))
                Next
                Dim labelName As String = System.Text.Encoding.UTF8.GetString(data.ToArray())
                data.Clear()
                '//2 read version 
                For j As Integer = index + 1 To bodyByte.Length - 1
                    If bodyByte(j) = 13 Then
                        Exit For

                    End If
                    data.Add(bodyByte(j))
                Next
                Dim labelVer As String = System.Text.Encoding.UTF8.GetString(data.ToArray())
                ' Trace for [13,a,b,13,1,.,0,13,f1,f2]: the name loop stops at index 3, giving
                ' "ab". The version loop stops at 7 with 3 bytes, giving "1.0". Then index = 3 + 3
                ' + 2 = 8, the first file byte.
                index = index + (data.Count + 2)
                data.Clear()
                '3 get file
                Dim bufferfilename = GetReportFilePath(labelName & "#" & labelVer)
                If (System.IO.File.Exists(bufferfilename) = False) Then
                    ' Upper bound Length - index - 1 gives Length - index bytes: 10 - 8 = 2 in the
                    ' trace above.
                    Dim fileBytes(bodyByte.Length - index - 1) As Byte
                    Array.Copy(bodyByte, index, fileBytes, 0, fileBytes.Length)
                    ' An existing file for the same name and version is never overwritten. A new
                    ' version gets a new file.
                    System.IO.File.WriteAllBytes(bufferfilename, fileBytes)
                End If
            ElseIf bodyByte(0) = 14 Then
                '// rabbitmq copy file exception
                Throw New Exception("Label Server Exception")
            ElseIf bodyByte(0) = 15 Then
                '不存在或者已经下线
                Throw New Exception("Label Not Exist")
            Else
                Throw New Exception("UnKnow Exception")
            End If
        Catch ex As Exception
            FileWrite.SaveFile(String.Format("label queue with ex - {0}", ex.Message), True, True, True)
        End Try

    End Sub

    ''' <summary>
    ''' Resolves a label file name inside the Reports folder. "box.mrt#1.2" gives
    ''' Reports\box.mrt#1.2, while a name containing "..\" that resolves elsewhere throws.
    ''' </summary>
    Private Function GetReportFilePath(ByVal fileName As String) As String
        Dim basePath As String = Path.GetFullPath(PrintReportsPath)
        If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            ' The trailing separator stops a sibling folder such as "Reports2" from passing the
            ' prefix test.
            basePath &= Path.DirectorySeparatorChar
        End If
        Dim fullPath As String = Path.GetFullPath(Path.Combine(basePath, fileName))
        ' The comparison ignores case, matching Windows file name rules.
        If Not fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
            Throw New Exception("invalid label file name " & fileName)
        End If
        Return fullPath
    End Function

    ''' <summary>
    ''' Returns the cached template or loads it. Queue mode publishes a request and then waits for
    ''' the cache entry. API mode downloads the file if it is not stored yet and adds it to the
    ''' cache. A label that cannot be found throws rather than returning Nothing.
    ''' </summary>
    Private Function GetLabelReportMQ(ByVal printer As String, ByVal label As String) As LabelEntity

        Dim LabelReportEntity As LabelEntity = Nothing
        If PrintReportsDict.ContainsKey(label) Then
            LabelReportEntity = PrintReportsDict(label)
        Else

            If objSystem.UseAPI = False Then
                SyncLock LabelReportSyncLocker
                    ' Checked again under the lock, because another thread may have loaded the
                    ' label while this one waited. Returning inside SyncLock still releases the
                    ' lock.
                    If PrintReportsDict.ContainsKey(label) Then
                        LabelReportEntity = PrintReportsDict(label)
                        Return LabelReportEntity
                    End If

                    '进入到加锁阶段 同时只能有一个标签访问
                    '发送get标签的消息
                    FileWrite.SaveFile("Request Label", printer, True, True)
                    Console.WriteLine(printer & "-" & DateTime.Now.ToString("yyyy/MM/dd hh: mm:ss") & "-Request Label")
                    Dim requestConnection As IConnection = Nothing
                    Dim connectionneedclose As Boolean = False
                    ' Reuses the printer's open consumer connection when there is one. Otherwise a
                    ' temporary connection named "printer-label" is opened and closed right after
                    ' publishing.
                    If PrinterList.ContainsKey(printer) Then
                        requestConnection = PrinterList(printer).Connection
                    Else
                        requestConnection = factory.CreateConnection(String.Format("{0}-{1}", printer, label))
                        connectionneedclose = True
                    End If
                    Dim requestChannel = requestConnection.CreateModel()
                    Dim body As New Dictionary(Of String, Object)
                    body.Add("PRINTER", printer)
                    body.Add("LABEL", label)
                    ' QUEUE names this process's reply queue, which is where the label server's
                    ' reply frame should be routed.
                    body.Add("QUEUE", mQueueLabelName)
                    body.Add("CLIENT", HostIPStr)

                    Dim serializer As System.Web.Script.Serialization.JavaScriptSerializer = New System.Web.Script.Serialization.JavaScriptSerializer()
                    Dim jsonStr As String = serializer.Serialize(body)
                    Try
                        ' The channel is always closed in Finally, so a failed publish leaves
                        ' neither channel nor temporary connection open.
                        requestChannel.BasicPublish(ExchangeQueueLabelName, ExchangeQueueLabelName, Nothing, System.Text.Encoding.UTF8.GetBytes(jsonStr))
                    Finally
                        If requestChannel.IsOpen Then requestChannel.Close()
                        If connectionneedclose AndAlso requestConnection.IsOpen Then requestConnection.Close()
                    End Try
                    ' 50 checks 100 ms apart give about 5 seconds, all while holding
                    ' LabelReportSyncLocker, so every other queue-mode template load waits.
                    For i As Integer = 0 To 49   '//5s未得到
                        If PrintReportsDict.ContainsKey(label) Then
                            LabelReportEntity = PrintReportsDict(label)
                            Return LabelReportEntity
                        Else
                            Thread.Sleep(100)
                        End If
                    Next
                    ' Falls back to whatever versions are stored in the Reports folder, including
                    ' one just written by OnLabelUpdateQueueReceived; it throws if none exists.
                    LabelReportEntity = GetLabelFromLocalFile(label)
                End SyncLock
            Else '使用API
                Dim dtLabel = ApiManager.getReportFileTable(label)
                If dtLabel IsNot Nothing AndAlso dtLabel.Rows.Count > 0 Then
                    ' Only the first row's FILEVERSION and FILEID are used.
                    Dim labelVersion As String = dtLabel.Rows(0)("FILEVERSION").ToString().Trim()
                    Dim labelFileName As String = label & "#" & labelVersion
                    Dim filePath As String = GetReportFilePath(labelFileName)
                    ' A version already on disk is reused without downloading it again.
                    If System.IO.File.Exists(filePath) = False Then
                        System.IO.File.WriteAllBytes(filePath, ApiManager.getReportFileContent(dtLabel.Rows(0)("FILEID")))
                    End If
                    LabelReportEntity = New LabelEntity() With {.LabelName = label,
                                                                 .LabelPath = filePath,
                                                                 .LabelData = New reportStimu(labelVersion, label, filePath),
                                                                 .LabelVersion = labelVersion}
                    PrintReportsDict.Add(label, LabelReportEntity)

                Else
                    Throw New Exception("label file " & label & " not found!")
                End If
            End If
        End If
        Return LabelReportEntity
    End Function

    ''' <summary>
    ''' 1 版本号 不存在队列更新时
    ''' 2 如果版本号不同 则使用版本号最新的
    ''' </summary>
    ''' <returns></returns>
    Private Function GetLabelFromLocalFile(ByVal labelName As String) As LabelEntity

        Dim result As LabelEntity = Nothing
        If PrintReportsDict.ContainsKey(labelName) Then
            result = PrintReportsDict(labelName)
        Else
            Dim clientVerion As String = ""
            Dim clientLabelFile As String = ""
            Dim fileNames = Directory.GetFiles(PrintReportsPath, String.Format("{0}*", labelName))
            If fileNames IsNot Nothing AndAlso fileNames.Count > 0 Then
                Dim max As System.Version = New System.Version(0, 0, 0, 0)
                For Each fn In fileNames
                    ' The text after the last "#" is parsed with Version.TryParse, which needs two
                    ' to four numeric parts. With no "#", LastIndexOf gives -1, so the whole path
                    ' is tried and fails.
                    Dim fnver As String = fn.Substring(fn.LastIndexOf("#") + 1)
                    Dim curver As System.Version = Nothing
                    If System.Version.TryParse(fnver, curver) Then
                        If curver > max Then
                            max = curver
                            clientVerion = fnver
                            clientLabelFile = fn
                        End If
                    End If
                Next
                If String.IsNullOrEmpty(clientVerion) Then
                    ' When no name yields a usable version, the first file found is used with an
                    ' empty version string.
                    clientLabelFile = fileNames(0)
                End If
                result = New LabelEntity() With {.LabelName = labelName,
                                                 .LabelPath = clientLabelFile,
                                                 .LabelData = New reportStimu(clientVerion, labelName, clientLabelFile),
                                                 .LabelVersion = clientVerion}
                ' Adding to the cache means later calls for this label skip the disk search until
                ' the cache is cleared.
                PrintReportsDict.Add(labelName, result)


            Else
                '打印错误Report不存在
                Throw New Exception("label file " & labelName & " not found!")
            End If
        End If
        Return result

    End Function
    ''' <summary>
    ''' Builds a multi-line snapshot of this process's memory, CPU times and threads for the detail
    ''' log. Any exception, for example from reading a thread's start time, appends its text after
    ''' what was gathered and is not rethrown.
    ''' </summary>
    Private Function GetProcessInfo() As String
        Dim msgbuf As New System.Text.StringBuilder
        Try
            Dim peakPagedMemorySize64 As Long = 0
            Dim peakWorkingSet64 As Long = 0
            Dim peakVirtualMemorySize64 As Long = 0
            Dim p As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess
            ' For the current process HasExited is false, so the snapshot is always taken.
            If Not p.HasExited Then
                p.Refresh()
                msgbuf.AppendLine(">>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>")
                msgbuf.AppendLine(DateTime.Now.ToString("yyyy/MM/dd hh:mm:ss") & "- " & p.ProcessName)
                msgbuf.AppendLine("-------------------------------------")
                msgbuf.AppendLine("physical memory usage:" & p.WorkingSet64.ToString())
                msgbuf.AppendLine("base priority:" & p.BasePriority.ToString())
                msgbuf.AppendLine("user processor time:" & p.UserProcessorTime.ToString())
                msgbuf.AppendLine("privileged processor time:" & p.PrivilegedProcessorTime.ToString())
                msgbuf.AppendLine("total processor time:" & p.TotalProcessorTime.ToString())

                peakPagedMemorySize64 = p.PeakPagedMemorySize64
                peakVirtualMemorySize64 = p.PeakVirtualMemorySize64
                peakWorkingSet64 = p.PeakWorkingSet64
                msgbuf.AppendLine("Peak physical memory usage of the process:" & peakWorkingSet64.ToString())
                msgbuf.AppendLine("Peak paged memory usage of the process:" & peakPagedMemorySize64.ToString())
                msgbuf.AppendLine("Peak virtual memory usage of the process:" & peakVirtualMemorySize64.ToString())

                msgbuf.AppendLine("-------------------------------------")
                msgbuf.AppendLine("thread qty:" & p.Threads.Count.ToString())
                Dim i As Integer = 0
                For Each pt As ProcessThread In p.Threads()
                    i = i + 1
                    msgbuf.Append(i.ToString() & ";ID = " & pt.Id.ToString() & ";StartTime" & pt.StartTime.ToString() & ";Status = " & pt.ThreadState.ToString())
                    msgbuf.Append(";PriorityLevel = " & pt.PriorityLevel.ToString())
                    msgbuf.Append(";TotalProcessorTime = " & pt.TotalProcessorTime.TotalSeconds.ToString())
                    msgbuf.AppendLine(";UserProcessorTime = " & pt.UserProcessorTime.TotalSeconds.ToString())
                Next
                msgbuf.Append("<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<")
            End If
        Catch ex As Exception
            msgbuf.Append(ex.ToString())

        End Try
        Return msgbuf.ToString()

    End Function

End Class
