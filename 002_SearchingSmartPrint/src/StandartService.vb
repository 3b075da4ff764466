' Keeps an external worker executable running from a background thread. StartServer loads
' Application.config and starts the thread, which launches the process and relaunches it after
' each exit until StopServer sets the stop flag. A running worker is checked with WaitForExit once
' per listen interval. StopSingleProcess stops the launched process, then any leftover processes
' found by name. isStoppingSingle limits that cleanup to once per launch, and the loop clears it
' before each new start.
Imports System.Threading
Imports System.IO

Public Class StandartService
    Implements IDisposable
    ''' <summary>
    ''' StopServer sets this on the caller's thread, and both loops in RunSingleProcess read it on
    ''' the worker thread, so setting it ends both watching and relaunching.
    ''' </summary>
    Private m_stopServer As Boolean = False
    Private m_serverThread As Thread = Nothing
    Dim myProcess As Process = Nothing
    Dim objSystem As ApplicationConfig = Nothing
    ''' <summary>
    ''' Seconds per WaitForExit poll, multiplied by 1000. For example, 10 gives 10000 ms, so a stop
    ''' request is noticed within about 10 seconds.
    ''' </summary>
    Dim m_listenval As Integer = 0
    Dim m_IsHidden As Boolean = True
    Dim ProcessName As String = "MQPrintClientProcess.exe"
    ''' <summary>
    ''' StopServer and the worker's Finally block can both call StopSingleProcess for the same
    ''' launch, and this flag keeps the second call from doing anything.
    ''' </summary>
    Dim isStoppingSingle As Boolean = False

    Public Sub New(ByVal val As Integer, ByVal hidden As Boolean)
        m_listenval = val
        m_IsHidden = hidden
    End Sub

    Public Sub StartServer()

        ' The check runs on the caller's thread, so a missing config throws from StartServer
        ' before any worker thread is created.
        Dim ConfigPath As String = AppDomain.CurrentDomain.BaseDirectory & "\Application.config"
        If Not (System.IO.File.Exists(ConfigPath)) Then

            Throw (New Exception("Application.config不存在！"))   'explode hard for fastest notice
        End If

        objSystem = New ApplicationConfig()
        objSystem.InitialData(ConfigPath)

        ' IsBackground means this thread will not keep the host process alive on shutdown.
        m_serverThread = New Thread(New ThreadStart(AddressOf ServerThreadStartSingle))
        m_serverThread.IsBackground = True
        m_serverThread.Start()
    End Sub

    Public Sub StopServer()
        ' The flag is set before the kill, so the worker loop does not relaunch the process it is
        ' about to lose.
        m_stopServer = True
        StopSingleProcess()
        If (Not (m_serverThread) Is Nothing) Then

            ' Waits at most one second for the worker to leave its loops. A thread still blocked
            ' inside a long WaitForExit is aborted.
            m_serverThread.Join(1000)

            If (m_serverThread.IsAlive) Then

                m_serverThread.Abort()
            End If

            m_serverThread = Nothing
        End If
    End Sub

    Private Sub ServerThreadStartSingle()
        RunSingleProcess(m_listenval)
    End Sub


    Private Sub RunSingleProcess(ByVal listenval As Integer)
        MQLogger.LogMessage("Single MQ Service Starting...")
        ' Looks in the Process subfolder first, then falls back to the base directory. If both are
        ' missing, the error names only the first path.
        Dim processPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Process", ProcessName)

        If (Not (System.IO.File.Exists(processPath))) Then

            Dim errpath As String = processPath + "文件不存在!"
            processPath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ProcessName)
            If (Not (System.IO.File.Exists(processPath))) Then

                Throw (New Exception(errpath))   'explode hard for fastest notice
            End If

        End If

        MQLogger.LogMessage("Begin Initialize: Listen Interval=" + listenval.ToString())

        ' The start info is built once and reused for every relaunch.
        Dim proc As ProcessStartInfo = New ProcessStartInfo(processPath)

        If (m_IsHidden) Then
            proc.WindowStyle = ProcessWindowStyle.Hidden
        Else
            proc.WindowStyle = ProcessWindowStyle.Normal
        End If


        While (Not (m_stopServer))
            Try
                isStoppingSingle = False
                ' The guard is cleared here so the Finally block cleans up this launch as well.
                myProcess = System.Diagnostics.Process.Start(proc)

                myProcess.Refresh()

                Dim startDate As DateTime = DateTime.Now

                While (Not (m_stopServer))

                    ' Returns True once the process exits, or False when the interval ends, and
                    ' then loops to re-check the stop flag. With an interval of 0 the wait returns
                    ' at once, so the loop polls without pausing.
                    If (myProcess.WaitForExit(listenval * 1000)) Then

                        myProcess.Refresh()

                        Try
                            If (myProcess.HasExited) Then


                                MQLogger.LogMessage("MQ Process has exited, begin release resources...")
                                Exit While
                            End If
                        Catch e As Exception

                        End Try

                    End If

                End While

            Catch ex As Exception

                Throw (ex)

            Finally

                ' Runs after every exit, whether the process ended or an exception escaped, and
                ' again kills leftovers by name. The outer loop then relaunches unless a stop was
                ' requested.
                StopSingleProcess()
            End Try
        End While

    End Sub

    ''' <summary>
    ''' Asks the process to close, then kills it, then releases the handle. Each step swallows its
    ''' own errors so the later steps still run.
    ''' </summary>
    Private Sub StopProcess(ByVal proc As Process)
        If (Not proc Is Nothing) Then

            Try
                proc.CloseMainWindow()
            Catch e As Exception

            End Try

            Try
                proc.Kill()
            Catch ee As Exception

            End Try

            Try
                proc.Close()
            Catch eee As Exception

            End Try
        End If
    End Sub

    '按名称停止进程
    Private Sub StopProcessByName()
        ' Collects IDs from four name lookups. pList.Contains skips duplicates, so each process is
        ' stopped once.
        Dim pList As New List(Of Int32)
        For Each proc As Process In Process.GetProcessesByName(ProcessName)
            Try
                If (Not proc Is Nothing) Then
                    pList.Add(proc.Id)
                End If
            Catch e As Exception

            End Try
        Next


        ' Strips the last four characters, turning "MQPrintClientProcess.exe" into
        ' "MQPrintClientProcess".
        For Each procb As Process In Process.GetProcessesByName(ProcessName.Substring(0, ProcessName.Length - 4))
            Try
                If (Not (procb Is Nothing)) AndAlso (Not (pList.Contains(procb.Id))) Then

                    pList.Add(procb.Id)

                End If

            Catch ex As Exception

            End Try
        Next

        For Each proc1 As Process In Process.GetProcessesByName("SmartMQProcess")
            Try
                If (Not (proc1 Is Nothing)) AndAlso (Not (pList.Contains(proc1.Id))) Then

                    pList.Add(proc1.Id)

                End If

            Catch ex As Exception

            End Try
        Next

        For Each proc1 As Process In Process.GetProcessesByName("SmartMQProcess.exe")
            Try
                If (Not (proc1 Is Nothing)) AndAlso (Not (pList.Contains(proc1.Id))) Then

                    pList.Add(proc1.Id)

                End If

            Catch ex As Exception

            End Try
        Next

        If pList.Count > 0 Then
            MQLogger.LogMessage("Begin Release " + pList.Count.ToString() + " Resource.....")
            For Each id As Int32 In pList
                ' A process that has ended since it was listed is passed over.
                Try
                    Dim proc As Process = Process.GetProcessById(id)
                    StopProcess(proc)
                Catch e As Exception

                End Try
            Next
            MQLogger.LogMessage("Release " + pList.Count.ToString() + " Resource Sucessful.....")
        End If

    End Sub

    Public Sub StopSingleProcess()
        Try
            ' Returns early when cleanup has already run for the current launch.
            If (isStoppingSingle) Then
                Return
            End If

            isStoppingSingle = True
            MQLogger.LogMessage("Begin Release Main Resource.....")
            ' myProcess is not cleared afterwards, so it still refers to the closed process until
            ' the next launch replaces it.
            If (Not (myProcess) Is Nothing) Then
                StopProcess(myProcess)
            End If
            MQLogger.LogMessage("Release Main Resource Sucessful.....")
            StopProcessByName()
        Catch e As Exception

        End Try

    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean  ' 检测冗余的调用

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the first call with disposing True runs StopServer.
        If Not Me.disposedValue Then
            If disposing Then
                StopServer()
            End If
        End If
        ' Set even when disposing is False, so any later call does nothing.
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' 请勿更改此代码。将清理代码放入以上 Dispose(disposing As Boolean) 中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
