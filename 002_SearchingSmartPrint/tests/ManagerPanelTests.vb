Imports System.IO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ManagerPanelTests
    ''' <summary>
    ''' Tests that save settings write this file's earlier text back in their Finally.
    ''' </summary>
    Private ReadOnly ConfigFile As String

    Public Sub New()
        ' The base directory, and with it the config path and the Log folder, becomes the test
        ' assembly's folder.
        UseProgramFolder()
        ConfigFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Application.config")
    End Sub

    Private Shared Sub ShowPanel(ByVal panel As Control, ByVal body As Action)
        ' The panel sits on a plain host form on a new STA thread. There is no message loop apart
        ' from the ones that modal dialogs and message boxes run, so WhileModal's timer ticks only
        ' while one of those is open. The host, and the panel with it, is disposed after body.
        OnUiThread(Sub()
                       Using host As New Form
                           host.Controls.Add(panel)
                           host.Show()
                           body()
                       End Using
                   End Sub)
    End Sub

    ''' <summary>
    ''' Clicks the button and closes each message box that it shows.
    ''' </summary>
    Private Shared Sub ClickAndClose(ByVal button As Button)
        ' Every window opened by the click is closed, which ends its modal loop, so PerformClick
        ' returns.
        WhileModal(Sub() button.PerformClick(), Sub(f) f.Close())
    End Sub

    <Fact>
    Public Sub TreeNodesOpenTheirPanelsAndTheyShowPrintersLogsAndVersion()
        ' A known log file is written first, so the log panel has an entry to select and its text
        ' can be compared.
        Dim logFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log", "Process_test.log")
        Directory.CreateDirectory(Path.GetDirectoryName(logFile))
        File.WriteAllText(logFile, "worker started")
        OnUiThread(Sub()
                       Using main As New frm_Main
                           main.Show()
                           Dim tree As TreeView = Find(Of TreeView)(main, "treeMain")
                           Dim panels As Control.ControlCollection = Find(Of SplitContainer)(main, "conMain").Panel2.Controls
                           Dim expected As New Dictionary(Of String, Type) From {
                               {"nodeStartSetting", GetType(ctrlStartSetting)}, {"nodeDateBaseSetting", GetType(ctrlSetting)},
                               {"notePrintSetting", GetType(ctrlPrintSetting)}, {"nodeDailySetting", GetType(ctrlDailySetting)}, {"noteAbout", GetType(ctrlAbout)}}
                           For Each node As KeyValuePair(Of String, Type) In expected
                               ' Setting SelectedNode raises the tree's selection event. That must
                               ' leave exactly one panel, of the listed type, in Panel2.
                               tree.SelectedNode = tree.Nodes(node.Key)
                               Assert.IsType(node.Value, panels.Cast(Of Control).Single())
                               Select Case node.Key
                                   Case "notePrintSetting"
                                       ' The test expects a printer named PDF1 among the installed
                                       ' printers.
                                       Assert.Contains("PDF1", Find(Of ListBox)(main, "lstPrinter").Items.Cast(Of String))
                                   Case "nodeDailySetting"
                                       ' Setting SelectedItem raises SelectedIndexChanged, which
                                       ' reads the whole file into txtLog.
                                       Find(Of ListBox)(main, "lstLog").SelectedItem = "Process_test.log"
                                       Assert.Equal("worker started", Find(Of TextBox)(main, "txtLog").Text)
                                   Case "noteAbout"
                                       Assert.Equal("Version " & Application.ProductVersion, Find(Of Label)(main, "lblVersion").Text)
                               End Select
                           Next
                           ' Exit asks first; an answer other than Yes keeps the manager open.
                           WhileModal(Sub() tree.SelectedNode = tree.Nodes("nodeExit"), Sub(f) f.Close())
                           ' Closing the exit question without Yes must leave the manager shown.
                           Assert.True(main.Visible)
                       End Using
                   End Sub)
    End Sub

    <Fact>
    Public Sub SettingsSaveIsRefusedOnWrongPasswordAndDoneOnRightOne()
        Dim original As String = File.ReadAllText(ConfigFile)
        Dim panel As New ctrlSetting
        Try
            ShowPanel(panel, Sub()
                                 ' The grid's SelectedObject is the panel's own ApplicationConfig,
                                 ' so changes made to config are what Save writes.
                                 Dim config As ApplicationConfig = Find(Of PropertyGrid)(panel, "pgSetting").SelectedObject
                                 ' save types the password into frmUpdatePwd and presses Enter
                                 ' (character 13) through OnKeyPress. Every window that opens,
                                 ' dialog or message box, is then closed, so ShowDialog returns in
                                 ' either case.
                                 Dim save As Action(Of String) = Sub(password) WhileModal(Sub() Find(Of Button)(panel, "btnSave").PerformClick(),
                                                                                          Sub(f)
                                                                                              If TypeOf f Is frmUpdatePwd Then
                                                                                                  Find(Of TextBox)(f, "txtPassword").Text = password
                                                                                                  PressKey(Find(Of TextBox)(f, "txtPassword"), ChrW(13))
                                                                                              End If
                                                                                              f.Close()
                                                                                          End Sub)
                                 config.MQServer = "changed-host"
                                 save("wrong")
                                 ' A new ApplicationConfig reads the file, so this checks what was
                                 ' written and not the object in memory.
                                 Assert.Equal("localhost", New ApplicationConfig().MQServer)
                                 save("fabrikam")
                                 Assert.Equal("changed-host", New ApplicationConfig().MQServer)

                                 ' The password is a setting: once it is changed, the old one is refused.
                                 config.SettingPassword = BitConverter.ToString(Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes("OTHER"))).Replace("-", "").ToLower()
                                 ' This is saved directly, without the password dialog. Then the
                                 ' old password must be refused and the new one accepted.
                                 config.SaveData()
                                 config.MQServer = "other-host"
                                 save("fabrikam")
                                 Assert.Equal("changed-host", New ApplicationConfig().MQServer)
                                 save(" other ")
                                 Assert.Equal("other-host", New ApplicationConfig().MQServer)
                             End Sub)
        Finally
            File.WriteAllText(ConfigFile, original)
        End Try
    End Sub

    <Fact>
    Public Sub StartSettingsSaveWritesModeAndAutoStartAndTheStartupShortcut()
        Dim original As String = File.ReadAllText(ConfigFile)
        Dim shortcut As String = Environment.GetFolderPath(Environment.SpecialFolder.Startup) + "\MQPrintClientApp.lnk"
        Dim panel As New ctrlStartSetting
        Try
            ShowPanel(panel, Sub()
                                 Find(Of RadioButton)(panel, "rbtForm").Checked = True
                                 Find(Of CheckBox)(panel, "chbStart").Checked = True
                                 ' Save shows a message, which ClickAndClose closes.
                                 ClickAndClose(Find(Of Button)(panel, "btnSave"))
                                 Assert.Equal(StartType.Form, New ApplicationConfig().StartMode)
                                 Assert.True(New ApplicationConfig().AutoStart)
                                 ' The Startup shortcut is read as text. Its TargetPath line must
                                 ' name the app executable in the folder of the running
                                 ' executable.
                                 Assert.Contains("TargetPath=" & New FileInfo(Application.ExecutablePath).Directory.ToString() & "\MQPrintClientApp.exe", File.ReadAllText(shortcut))

                                 Find(Of RadioButton)(panel, "rbtTray").Checked = True
                                 Find(Of CheckBox)(panel, "chbStart").Checked = False
                                 ClickAndClose(Find(Of Button)(panel, "btnSave"))
                                 Assert.Equal(StartType.Tray, New ApplicationConfig().StartMode)
                                 Assert.False(New ApplicationConfig().AutoStart)
                                 ' Turning auto-start off must delete the shortcut.
                                 Assert.False(File.Exists(shortcut))
                             End Sub)
        Finally
            File.WriteAllText(ConfigFile, original)
        End Try
    End Sub
End Class
