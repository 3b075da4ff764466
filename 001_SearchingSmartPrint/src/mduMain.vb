' Starts a single-instance tray or window client and keeps it that way. Main claims a global named
' mutex, kills any process with the old service's name now and then every minute, refreshes Start
' Menu and Startup shortcuts, and hands off to AppRunning. AppRunning picks the mode from the
' first command-line argument or, without arguments, from ApplicationConfig.StartMode. In service
' mode it installs, configures and starts a Windows service and returns without a message loop;
' the other modes uninstall that service and run a form.
Imports Microsoft.Win32
Imports System.IO
Imports System.ServiceProcess
Imports System.Threading
Imports System.Timers

Module mduMain
    ''' <summary>
    ''' Held in a module field so the mutex stays referenced, and its ownership held, for the whole
    ''' life of the process.
    ''' </summary>
    Dim instanceMutex As Mutex
    Private oldServerDetectTimer As Timers.Timer
    <STAThread>
    Public Sub Main(ByVal args As String())
        Try
            Dim first As Boolean
            ' Creating the mutex with initiallyOwned True sets first to True only in the process
            ' that created it; the Global prefix makes it visible across sessions, so a second
            ' copy started by another user also lands in the Else branch.
            instanceMutex = New Mutex(True, "Global\MQPrintClientApp", first)
            If first = True Then
                AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomain_UnhandledException
                ' Called once directly so an old process is killed at startup instead of a minute
                ' later; the handler ignores its arguments, so passing Nothing for both is
                ' harmless.
                OldPrintServiceDetect(Nothing, Nothing)
                ' 60000 ms is one minute; Elapsed runs on a thread-pool thread, so the handler
                ' must not touch forms.
                oldServerDetectTimer = New Timers.Timer(60000)
                AddHandler oldServerDetectTimer.Elapsed, AddressOf OldPrintServiceDetect
                oldServerDetectTimer.Start()
                AddStartMenu()
                ' AppRunning blocks here inside Application.Run until the form closes, except in
                ' service mode where it returns at once and Main ends.
                AppRunning(args)
            Else
                MessageBox.Show("MQPrintClientApp已经运行")
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Application.Exit()
        End Try
    End Sub
    Private Sub OldPrintServiceDetect(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try
            ' Processes are matched by executable name without extension; the inner Try lets one
            ' failed Kill (already exited, access denied) leave the rest of the list untouched,
            ' and the outer Try keeps timer ticks from raising.
            Dim processarr() As Diagnostics.Process = Diagnostics.Process.GetProcessesByName("SmartPrintApp")
            For Each processobj As Diagnostics.Process In processarr
                Try
                    If Not processobj Is Nothing Then
                        MQLogger.LogMessage("检测到旧打印服务，强制关闭")
                        processobj.Kill()
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub
    Private Sub CurrentDomain_UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        ' Catches exceptions from non-UI threads; ExceptionObject is an Object, so
        ' Convert.ToString gives its full text including the stack trace.
        MessageBox.Show(Convert.ToString(e.ExceptionObject))
    End Sub

    ''' <summary>
    ''' Catches exceptions raised on the UI thread while a form's message loop runs; it is attached
    ''' only just before Application.Run.
    ''' </summary>
    Private Sub Application_ThreadException(ByVal sender As System.Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        MessageBox.Show("Error: " & e.Exception.ToString, "Error:", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Sub AddStartMenu()
        Dim currentPath As New FileInfo(Application.ExecutablePath)
        ' Shortcuts point at the executable in the running program's own folder, so moving the
        ' install and starting it once updates every shortcut.
        Dim sourcePath As String = currentPath.Directory.ToString & "\MQPrintClientApp.exe"
        Dim Shell As New IWshRuntimeLibrary.IWshShell_Class
        ''创建开始菜单
        Dim targetDirectoryAtStartMenu As String = Environment.GetFolderPath(Environment.SpecialFolder.StartMenu) & "\MQPrintClient"
        ' Both branches end with the same .lnk path; the Else branch first creates the folder
        ' because Save fails on a missing directory, and the manager shortcut below relies on this
        ' folder too.
        If IO.Directory.Exists(targetDirectoryAtStartMenu) Then
            targetDirectoryAtStartMenu &= "\MQPrintClientApp.lnk"
        Else
            IO.Directory.CreateDirectory(targetDirectoryAtStartMenu)
            targetDirectoryAtStartMenu &= "\MQPrintClientApp.lnk"
        End If
        Dim shortcut As IWshRuntimeLibrary.IWshShortcut = DirectCast(Shell.CreateShortcut(targetDirectoryAtStartMenu), IWshRuntimeLibrary.IWshShortcut)
        shortcut.TargetPath = sourcePath
        shortcut.Description = "Searching MQPrintClient Application"
        shortcut.WorkingDirectory = currentPath.Directory.ToString()
        shortcut.Save()
        ''创建自启动
        Dim appConfig As New ApplicationConfig()
        ' In service mode the service itself handles autostart, so any Startup shortcut is
        ' removed; otherwise AutoStart decides between writing one and removing it.
        If appConfig.StartMode = StartType.Service Then
            Dim startupPath As String = Environment.GetFolderPath(Environment.SpecialFolder.Startup) & "\MQPrintClientApp.lnk"
            Dim startfileobj As New FileInfo(startupPath)
            If startfileobj.Exists Then
                startfileobj.Delete()
            End If
        Else
            If appConfig.AutoStart Then
                Dim startupPath As String = Environment.GetFolderPath(Environment.SpecialFolder.Startup) & "\MQPrintClientApp.lnk"
                Dim startupshortcut As IWshRuntimeLibrary.IWshShortcut = DirectCast(Shell.CreateShortcut(startupPath), IWshRuntimeLibrary.IWshShortcut)
                startupshortcut.TargetPath = sourcePath
                startupshortcut.WorkingDirectory = currentPath.Directory.ToString()
                startupshortcut.Description = "Searching MQPrintClient Application"
                startupshortcut.Save()
            Else
                Dim startupPath As String = Environment.GetFolderPath(Environment.SpecialFolder.Startup) & "\MQPrintClientApp.lnk"
                Dim startfileobj As New FileInfo(startupPath)
                If startfileobj.Exists Then
                    startfileobj.Delete()
                End If
            End If
        End If

        Dim manSourcePath As String = currentPath.Directory.ToString & "\MQPrintClientManager.exe"
        Dim targetManagerDirectoryAtStartMenu As String = Environment.GetFolderPath(Environment.SpecialFolder.StartMenu) & "\MQPrintClient\MQPrintClientManager.lnk"
        ' CreateShortcut returns a new shortcut object whether or not the .lnk already exists, so
        ' Save overwrites any stale target on each launch.
        Dim Managershortcut As IWshRuntimeLibrary.IWshShortcut = DirectCast(Shell.CreateShortcut(targetManagerDirectoryAtStartMenu), IWshRuntimeLibrary.IWshShortcut)
        Managershortcut.TargetPath = manSourcePath
        Managershortcut.Description = "Searching MQPrintClient Application"
        Managershortcut.WorkingDirectory = currentPath.Directory.ToString()
        Managershortcut.Save()
    End Sub
    Private Sub ChangAutoMode(bl As Boolean)
        ' Writing under HKLM needs administrator rights; the value sets the service start type, 2
        ' for automatic and 3 for manual, and CreateSubKey opens the service's key when it already
        ' exists.
        Dim key As RegistryKey = Registry.LocalMachine
        If bl Then
            key.OpenSubKey("SYSTEM\CurrentControlSet\Services", True).CreateSubKey(My.Settings.ServiceName.ToUpper().Trim()).SetValue("Start", 2, RegistryValueKind.DWord)
        Else
            key.OpenSubKey("SYSTEM\CurrentControlSet\Services", True).CreateSubKey(My.Settings.ServiceName.ToUpper().Trim()).SetValue("Start", 3, RegistryValueKind.DWord)
        End If
    End Sub
    Private Function CheckIsRunning() As Boolean
        Dim count As Integer = 0
        For Each p As Process In Process.GetProcesses()
            If p.ProcessName.ToUpper().Trim() = "MQPrintClientService".ToUpper().Trim() Then
                count += 1
            End If
        Next
        If count > 1 Then
            MessageBox.Show("MQPrintClientService正在运行中.")
            Return True
        Else
            Return False
        End If
    End Function
    Private Sub AppRunning(ByVal args As String())
        ' Only args(0) is read; ToUpper and Trim make it case-insensitive, so " trayapp" becomes
        ' "TRAYAPP".
        If (args.Length > 0) Then
            Dim command As String = args(0).ToUpper.Trim()
            If (command = "TRAYAPP") Then
                AddHandler Application.ThreadException, AddressOf Application_ThreadException
                Application.EnableVisualStyles()
                Application.Run(New frm_Tray)
            ElseIf (command = "WINFORM") Then
                AddHandler Application.ThreadException, AddressOf Application_ThreadException
                Application.EnableVisualStyles()
                Application.Run(New frm_WinForm)
            ElseIf ((command = "?") OrElse (command = "H")) Then
                Dim builder As New Text.StringBuilder()
                builder.AppendLine("Possible keys:")
                builder.AppendLine()
                builder.AppendLine("Trayapp, runs server as Windows Tray Application.")
                builder.AppendLine("Winform, runs server in Windows Forms Window.")
                MessageBox.Show(builder.ToString, "Info:", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Else
                MessageBox.Show("Invalid command line argument was specified !", "Error:", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Else
            Dim config As New ApplicationConfig()
            ' No argument means the configured mode decides; service names are compared
            ' upper-cased and trimmed on both sides.
            Select Case config.StartMode
                Case StartType.Form
                    ' Form mode removes a registered service before opening the window, so the
                    ' service and the window are not both serving at once.
                    For Each val As ServiceController In ServiceController.GetServices()
                        If val.ServiceName.ToUpper().Trim() = My.Settings.ServiceName.ToUpper().Trim() Then
                            Dim fi As New System.IO.FileInfo(Application.ExecutablePath)
                            Dim path As String = fi.Directory.ToString & "/MQPrintClientService.exe"
                            Dim pc = New Process
                            pc.StartInfo.Arguments = "Uninstall"
                            pc.StartInfo.FileName = path
                            pc.Start()
                            ' WaitForExit makes the uninstall finish before the form starts.
                            pc.WaitForExit()
                            Exit For
                        End If
                    Next
                    AddHandler Application.ThreadException, AddressOf Application_ThreadException
                    Application.EnableVisualStyles()
                    Application.Run(New frm_WinForm)
                Case StartType.Service
                    Dim serviceExist As Boolean = False
                    ' Checks whether the service is already registered so Install runs only when
                    ' it is missing.
                    For Each val As ServiceController In ServiceController.GetServices()
                        If val.ServiceName.ToUpper().Trim() = My.Settings.ServiceName.ToUpper().Trim() Then
                            serviceExist = True
                            Exit For
                        End If
                    Next
                    '如果服务不存在自动安装
                    If Not serviceExist Then
                        Dim fi As New System.IO.FileInfo(Application.ExecutablePath)
                        Dim path As String = fi.Directory.ToString & "/MQPrintClientService.exe"
                        Dim pc = New Process
                        pc.StartInfo.Arguments = "Install"
                        pc.StartInfo.FileName = path
                        pc.Start()
                        ' Waiting here matters because the next loop fetches a fresh service list
                        ' to find the newly installed service.
                        pc.WaitForExit()
                    End If
                    '更改启动模式
                    For Each val As ServiceController In ServiceController.GetServices()
                        If val.ServiceName.ToUpper().Trim() = My.Settings.ServiceName.ToUpper().Trim() Then
                            '更改启动模式为自动
                            ChangAutoMode(config.AutoStart)

                            If val.Status = ServiceControllerStatus.Stopped Then
                                val.Start()
                            End If
                            ' Returns with no message loop, so Main ends; the timer's thread-pool
                            ' threads are background threads and do not keep the process alive.
                            Return
                        End If
                    Next
                Case Else
                    ' Any other StartMode works like Form mode, removing the service, but then
                    ' runs the tray form instead of the window.
                    For Each val As ServiceController In ServiceController.GetServices()
                        If val.ServiceName.ToUpper().Trim() = My.Settings.ServiceName.ToUpper().Trim() Then
                            Dim fi As New System.IO.FileInfo(Application.ExecutablePath)
                            Dim path As String = fi.Directory.ToString & "/MQPrintClientService.exe"
                            Dim pc = New Process
                            pc.StartInfo.Arguments = "Uninstall"
                            pc.StartInfo.FileName = path
                            pc.Start()
                            pc.WaitForExit()
                            Exit For
                        End If
                    Next
                    AddHandler Application.ThreadException, AddressOf Application_ThreadException
                    Application.EnableVisualStyles()
                    Application.Run(New frm_Tray)
            End Select
        End If
    End Sub

End Module
