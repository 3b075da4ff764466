Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Web.Script.Serialization
Imports RabbitMQ.Client
Imports RabbitMQ.Client.Events

''' <summary>
''' Stand-in for the print server that feeds the print client.
''' PrintServer mq TASKFILE LABELFOLDER BROKERHOST publishes each task of the task file (a tab-
''' separated file whose header names the QUEUE_* columns) as JSON to exchange searching.mqprint
''' with the printer's name as routing key, answers the label requests of exchange
''' searching.mqprint.label from the label folder (files named label#version), and prints each
''' confirmation it receives.
''' PrintServer api TASKFILE LABELFOLDER PREFIX serves the same on HTTP at PREFIX (for example
''' http://127.0.0.1:8090/), as API mode asks for it: GET queue?printer=P... the tasks for those
''' printers not yet confirmed, GET label?name=L the label's row (FILEID, FILEVERSION), GET file?id=F
''' the label file's bytes (tables as DataSet XML with their schema), POST confirm (id, ip, host)
''' marks a task confirmed. It runs until it is ended.
''' </summary>
Module PrintServer
    Private ReadOnly Json As New JavaScriptSerializer()
    Private LabelFolder As String

    Sub Main(ByVal args As String())
        Dim tasks As DataTable = ReadTasks(args(1))
        LabelFolder = args(2)
        If args(0) = "mq" Then RunMQ(tasks, args(3))
        If args(0) = "api" Then RunApi(tasks, args(3))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Function ReadTasks(ByVal path As String) As DataTable
        Dim lines() As String = File.ReadAllLines(path).Where(Function(l) l.Trim().Length > 0).ToArray()
        Dim table As New DataTable("Queue")
        For Each name As String In lines(0).Split(vbTab)
            table.Columns.Add(name)
        Next
        For Each line As String In lines.Skip(1)
            table.Rows.Add(line.Split(vbTab))
        Next
        Return table
    End Function

    ''' <summary>
    ''' The label's file with the highest version, or Nothing.
    ''' </summary>
    Function FindLabel(ByVal label As String) As String
        Dim best As String = Nothing
        Dim bestVersion As Version = Nothing
        For Each file As String In Directory.GetFiles(LabelFolder, label & "#*")
            Dim fileVersion As Version = Nothing
            If Version.TryParse(file.Substring(file.LastIndexOf("#"c) + 1), fileVersion) AndAlso (bestVersion Is Nothing OrElse fileVersion > bestVersion) Then
                best = file
                bestVersion = fileVersion
            End If
        Next
        Return best
    End Function

    Sub RunMQ(ByVal tasks As DataTable, ByVal host As String)
        Dim connection As IConnection = New ConnectionFactory() With {.HostName = host}.CreateConnection("print-server-stand-in")
        Dim channel As IModel = connection.CreateModel()
        channel.ExchangeDeclare("searching.mqprint", "direct", True)
        channel.ExchangeDeclare("searching.mqprint.confirm", "direct", True)
        channel.ExchangeDeclare("searching.mqprint.label", "direct", True)

        Dim labelChannel As IModel = connection.CreateModel()
        labelChannel.QueueDeclare("searching.mqprint.label", False, False, True, Nothing)
        labelChannel.QueueBind("searching.mqprint.label", "searching.mqprint.label", "searching.mqprint.label")
        Dim labels As New EventingBasicConsumer(labelChannel)
        AddHandler labels.Received, Sub(sender, e) ReplyLabel(labelChannel, e)
        labelChannel.BasicConsume("searching.mqprint.label", True, labels)

        Dim printers As New HashSet(Of String)
        For Each row As DataRow In tasks.Rows
            Dim printer As String = CStr(row("QUEUE_PRINTER"))
            If printers.Add(printer) Then
                ' Declared as the client declares them, so that tasks wait for a client that
                ' has not started yet.
                channel.QueueDeclare(printer, True, False, False, Nothing)
                channel.QueueBind(printer, "searching.mqprint", printer)
                channel.QueueDeclare(printer & "-confirm", True, False, False, Nothing)
                channel.QueueBind(printer & "-confirm", "searching.mqprint.confirm", printer & "-confirm")
                Dim confirms As New EventingBasicConsumer(channel)
                AddHandler confirms.Received, Sub(sender, e) Console.WriteLine("Confirmed: " & Encoding.UTF8.GetString(e.Body))
                channel.BasicConsume(printer & "-confirm", True, confirms)
            End If
            Dim task As Dictionary(Of String, Object) = tasks.Columns.Cast(Of DataColumn).ToDictionary(Function(c) c.ColumnName, Function(c) row(c))
            channel.BasicPublish("searching.mqprint", printer, Nothing, Encoding.UTF8.GetBytes(Json.Serialize(task)))
            Console.WriteLine("Published task {0} for {1}", row("QUEUE_ID"), printer)
        Next
    End Sub

    Sub RunApi(ByVal tasks As DataTable, ByVal prefix As String)
        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Dim confirmed As New HashSet(Of String)
        While True
            Dim context As HttpListenerContext = listener.GetContext()
            Dim query As Specialized.NameValueCollection = context.Request.QueryString
            Dim answer() As Byte = {}
            Select Case context.Request.Url.Segments.Last().Trim("/"c)
                Case "queue"
                    Dim printers() As String = If(query.GetValues("printer"), New String() {})
                    Dim waiting As DataTable = tasks.Clone()
                    For Each row As DataRow In tasks.Rows
                        If printers.Contains(CStr(row("QUEUE_PRINTER"))) AndAlso Not confirmed.Contains(CStr(row("QUEUE_ID"))) Then waiting.ImportRow(row)
                    Next
                    answer = TableXml(waiting)
                Case "label"
                    Dim table As New DataTable("Label")
                    table.Columns.Add("FILEID")
                    table.Columns.Add("FILEVERSION")
                    Dim file As String = FindLabel(query("name"))
                    If file IsNot Nothing Then table.Rows.Add(Path.GetFileName(file), file.Substring(file.LastIndexOf("#"c) + 1))
                    answer = TableXml(table)
                Case "file"
                    answer = File.ReadAllBytes(Path.Combine(LabelFolder, Path.GetFileName(query("id"))))
                Case "confirm"
                    Dim form As Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(New StreamReader(context.Request.InputStream).ReadToEnd())
                    confirmed.Add(form("id"))
                    Console.WriteLine("Confirmed: " & Json.Serialize(New Dictionary(Of String, Object) From {{"QUEUE_ID", form("id")}, {"CLIENT", form("ip")}, {"HOSTNAME", form("host")}}))
            End Select
            context.Response.OutputStream.Write(answer, 0, answer.Length)
            context.Response.Close()
        End While
    End Sub

    Function TableXml(ByVal table As DataTable) As Byte()
        Dim data As New DataSet()
        data.Tables.Add(table)
        Using writer As New StringWriter()
            data.WriteXml(writer, XmlWriteMode.WriteSchema)
            Return Encoding.UTF8.GetBytes(writer.ToString())
        End Using
    End Function

    ''' <summary>
    ''' Replies 13, name, 13, version, 13 and the file's bytes, or 15 when there is no such label.
    ''' </summary>
    Sub ReplyLabel(ByVal channel As IModel, ByVal e As BasicDeliverEventArgs)
        Dim request As Dictionary(Of String, Object) = Json.Deserialize(Of Dictionary(Of String, Object))(Encoding.UTF8.GetString(e.Body))
        Dim label As String = CStr(request("LABEL"))
        Dim path As String = FindLabel(label)
        Dim body As New List(Of Byte)
        If path Is Nothing Then
            body.Add(15)
        Else
            body.Add(13)
            body.AddRange(Encoding.UTF8.GetBytes(label))
            body.Add(13)
            body.AddRange(Encoding.UTF8.GetBytes(path.Substring(path.LastIndexOf("#"c) + 1)))
            body.Add(13)
            body.AddRange(File.ReadAllBytes(path))
        End If
        channel.BasicPublish("searching.mqprint.label", CStr(request("QUEUE")), Nothing, body.ToArray())
        Console.WriteLine("Label {0} for {1}: {2}", label, request("PRINTER"), If(path, "not found"))
    End Sub
End Module
