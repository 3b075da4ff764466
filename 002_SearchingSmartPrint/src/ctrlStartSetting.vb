' Settings page that chooses how the print client starts (tray, form or Windows service) and
' whether it starts at boot. Load copies ApplicationConfig values into the controls, and Save
' writes them back. When the mode changes, a running client process or installed service is closed
' or uninstalled after a Yes/No prompt. The settings are then saved, and the service is installed
' and restarted, or uninstalled, to match. With the mode unchanged, Save stores the settings,
' installs the service if it is missing and updates its start type. Both paths end by updating the
' Startup-folder shortcut.
Imports Microsoft.Win32
Imports System.ServiceProcess
Imports System.IO
Imports IWshRuntimeLibrary
Public Class ctrlStartSetting

    ''' <summary>
    ''' Holds the edited values. Load fills the controls from it, and Save writes it back.
    ''' </summary>
    Private objSystem As New ApplicationConfig()
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        objSystem.AutoStart = chbStart.Checked
        Cursor = Cursors.WaitCursor

        ' When neither Tray nor Service is selected, the mode falls back to Form.
        If rbtTray.Checked Then
            objSystem.StartMode = StartType.Tray
        ElseIf rbtService.Checked Then
            objSystem.StartMode = StartType.Service
        Else
            objSystem.StartMode = StartType.Form
        End If

        ' A separate fresh instance compared with the edited one. Only a StartMode difference
        ' takes the mode-change path.
        Dim objold As New ApplicationConfig()
        If objold.StartMode <> objSystem.StartMode Then
            Dim ps As Process() = System.Diagnostics.Process.GetProcesses()
            For Each p As Process In ps
                ' Only the first matching process is handled. No leaves everything as it was and
                ' saves nothing.
                If p.ProcessName.ToUpper().Trim() = My.Settings.ProcessName.ToUpper().Trim() Then

                    ' On Yes, the main window is asked to close, and the process is killed only if
                    ' that request fails.
                    Dim res As DialogResult = MessageBox.Show("现在打印程序正在运行,是否要关闭程序更新配置", "提示", MessageBoxButtons.YesNo)
                    If res = DialogResult.Yes Then
                        If Not p.CloseMainWindow() Then
                            p.Kill()
                        End If
                    Else
                        Cursor = Cursors.Default
                        Return
                    End If
                    Exit For
                End If
            Next

            ' Here a registered service counts as running. On Yes, MQPrintClientService.exe beside
            ' this executable uninstalls it, and WaitForExit blocks the UI until that ends. No
            ' saves nothing.
            Dim sc As ServiceController() = ServiceController.GetServices()
            For Each s As ServiceController In sc
                If s.ServiceName.ToUpper().Trim() = My.Settings.ServiceName.ToUpper().Trim() Then

                    Dim res As DialogResult = MessageBox.Show("现在打印程序正在运行,是否要关闭程序更新配置", "提示", MessageBoxButtons.YesNo)
                    If res = DialogResult.Yes Then
                        Dim fil As New FileInfo(Application.ExecutablePath)
                        Dim filePath As String = fil.Directory.ToString() + "/MQPrintClientService.exe"
                        Dim inProc As New Process()
                        inProc.StartInfo.Arguments = "Uninstall"
                        inProc.StartInfo.FileName = filePath
                        inProc.Start()
                        inProc.WaitForExit()
                    Else
                        Cursor = Cursors.Default
                        Return
                    End If
                    Exit For
                End If
            Next

            ' Reached only when neither prompt was answered No, so settings are never saved while
            ' the old mode is still running.
            objSystem.SaveData()

            If objSystem.StartMode = StartType.Service Then
                '安装服务
                Dim fil As New FileInfo(Application.ExecutablePath)
                Dim filePath As String = fil.Directory.ToString() + "/MQPrintClientService.exe"
                Dim inProc As New Process()
                ' Runs MQPrintClientService.exe from this executable's folder with "Install" and
                ' blocks the UI until it exits.
                inProc.StartInfo.Arguments = "Install"
                inProc.StartInfo.FileName = filePath
                inProc.Start()
                inProc.WaitForExit()

                ' Services are listed again so the newly installed one can be found. If it is not
                ' listed, the start type and restart are skipped.
                Dim sc1 As ServiceController() = ServiceController.GetServices()
                For Each s As ServiceController In sc1
                    If s.ServiceName.ToUpper().Trim() = My.Settings.ServiceName.ToUpper().Trim() Then
                        ' Start type is written before the restart below.
                        ChangAutoMode(objSystem.AutoStart)

                        '启动服务
                        Dim iCount As Integer = 0
                        ' Polls once a second, at most 60 times (iCount 0 to 59). A Running
                        ' service is stopped and waited on for up to another 60 polls. The loop
                        ' ends once Stopped is seen, and the service is then started, so that it
                        ' runs with the saved settings.
                        While iCount <= 59
                            s.Refresh()
                            System.Threading.Thread.Sleep(1000)
                            If s.Status = ServiceControllerStatus.Running Then '启动成功
                                s.Stop()

                                Dim IsStopped As Boolean = False
                                Dim iStopCount As Integer = 0
                                While iStopCount <= 59
                                    s.Refresh()
                                    System.Threading.Thread.Sleep(1000)
                                    If s.Status = ServiceControllerStatus.Stopped Then
                                        IsStopped = True
                                        Exit While
                                    End If
                                    iStopCount = iStopCount + 1
                                End While
                                If IsStopped Then
                                    Exit While
                                End If
                            ElseIf s.Status = ServiceControllerStatus.Stopped Then
                                Exit While
                            End If
                            iCount = iCount + 1
                        End While
                        ' Called after the polling loop ends, including when 60 polls pass without
                        ' Stopped being seen.
                        s.Start()
                        Exit For
                    End If

                Next
            Else  '启动模式非服务模式时. 卸载服务
                ' In a non-service mode, the service is uninstalled only if it is registered.
                Dim sc2 As ServiceController() = ServiceController.GetServices()
                For Each s As ServiceController In sc2
                    If s.ServiceName.ToUpper().Trim() = My.Settings.ServiceName.ToUpper().Trim() Then
                        Dim fil As New FileInfo(Application.ExecutablePath)
                        Dim filePath As String = fil.Directory.ToString() + "/MQPrintClientService.exe"
                        Dim inProc As New Process()
                        inProc.StartInfo.Arguments = "Uninstall"
                        inProc.StartInfo.FileName = filePath
                        inProc.Start()
                        inProc.WaitForExit()
                        Exit For
                    End If
                Next
            End If


        Else
            ' With the mode unchanged, settings are saved at once with no prompts or process
            ' shutdowns.
            objSystem.SaveData()
            If objSystem.StartMode = StartType.Service Then
                '标识是否安装过服务.. 如果没有的话则安装..
                Dim bl As Boolean = False
                Dim sc As ServiceController() = ServiceController.GetServices()
                For Each s As ServiceController In sc
                    If s.ServiceName.ToUpper().Trim() = My.Settings.ServiceName.ToUpper().Trim() Then
                        bl = True
                        Exit For
                    End If
                Next
                ' bl records whether the service was found, so Install runs only when it is not
                ' registered.
                If Not bl Then
                    '安装服务
                    Dim fil As New FileInfo(Application.ExecutablePath)
                    Dim filePath As String = fil.Directory.ToString() + "/MQPrintClientService.exe"
                    Dim inProc As New Process()
                    inProc.StartInfo.Arguments = "Install"
                    inProc.StartInfo.FileName = filePath
                    inProc.Start()
                    inProc.WaitForExit()
                End If
                ' Checks the service is present, possibly after the install above, before writing
                ' its registry start type.
                Dim sc1 As ServiceController() = ServiceController.GetServices()
                For Each s As ServiceController In sc1
                    If s.ServiceName.ToUpper().Trim() = My.Settings.ServiceName.ToUpper().Trim() Then
                        ChangAutoMode(objSystem.AutoStart)
                        Exit For
                    End If
                Next

            End If
        End If

        ' Runs on both paths, so the Startup shortcut always follows the final StartMode and
        ' AutoStart.
        AddStartMenu()
        Cursor = Cursors.Default
        MessageBox.Show("保存成功.")
    End Sub
    Private Sub ctrlStartSetting_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        chbStart.Checked = objSystem.AutoStart
        If objSystem.StartMode = StartType.Form Then
            rbtForm.Checked = True
        ElseIf objSystem.StartMode = StartType.Service Then
            rbtService.Checked = True
        Else
            rbtTray.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' A Startup-folder shortcut exists only for tray or form mode with AutoStart on. In every
    ''' other case it is deleted, so service mode never also starts the app through the shortcut.
    ''' </summary>
    Private Sub AddStartMenu()
        Dim fil As New FileInfo(Application.ExecutablePath)
        ' The shortcut targets MQPrintClientApp.exe beside this executable, with that folder as
        ' its working directory.
        Dim filePath As String = fil.Directory.ToString() + "\MQPrintClientApp.exe"
        Dim wsh As IWshShell_Class, sc As IWshShortcut
        wsh = New IWshShell_ClassClass()
        If objSystem.StartMode <> StartType.Service Then
            If objSystem.AutoStart Then
                '开机自动启动
                Dim startUpFile As String = System.Environment.GetFolderPath(Environment.SpecialFolder.Startup) + "\MQPrintClientApp.lnk" '其中Startup就是开机启动的意思
                ' CreateShortcut followed by Save writes the .lnk file, replacing any shortcut
                ' already at that path.
                sc = DirectCast(wsh.CreateShortcut(startUpFile), IWshShortcut)
                sc.WorkingDirectory = fil.Directory.ToString()
                sc.TargetPath = filePath
                sc.Description = "Contoso打印程序"
                sc.Save()
            Else
                Dim startUpFile As String = System.Environment.GetFolderPath(Environment.SpecialFolder.Startup) + "\MQPrintClientApp.lnk" '其中Startup就是开机启动的意思
                Dim filestart As New FileInfo(startUpFile)
                If filestart.Exists Then
                    filestart.Delete()

                End If
                '不让开机自动启动
            End If
        Else
            Dim startUpFile As String = System.Environment.GetFolderPath(Environment.SpecialFolder.Startup) + "\MQPrintClientApp.lnk" '其中Startup就是开机启动的意思
            Dim filestart As New FileInfo(startUpFile)
            If filestart.Exists Then
                filestart.Delete()

            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the service's Start DWORD under HKLM\SYSTEM\CurrentControlSet\Services. In the
    ''' Windows service convention, 2 means automatic start and 3 means manual start. The Services
    ''' key is opened writable, so this needs write access to HKLM.
    ''' </summary>
    Private Sub ChangAutoMode(bl As Boolean)
        Dim regLM As RegistryKey = Registry.LocalMachine
        ' CreateSubKey opens the service key if it exists or creates it. Windows registry key
        ' names are case-insensitive, so the upper-cased name matches the service's key.
        Using services As RegistryKey = regLM.OpenSubKey("SYSTEM\CurrentControlSet\Services", True), service As RegistryKey = services.CreateSubKey(My.Settings.ServiceName.ToUpper().Trim())
            If bl Then
                service.SetValue("Start", 2, RegistryValueKind.DWord)

            Else
                service.SetValue("Start", 3, RegistryValueKind.DWord)
            End If
        End Using
    End Sub


End Class
