Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class AppStartTests
    Private ReadOnly ConfigFile As String
    Private ReadOnly OriginalConfig As String
    ''' <summary>
    ''' mduMain is looked up by name in the assembly that holds frm_Tray. Its methods used here are
    ''' then fetched with NonPublic binding flags.
    ''' </summary>
    Private Shared ReadOnly MainModule As Type = GetType(frm_Tray).Assembly.GetType("Searching.SmartPrint.mduMain")

    ''' <summary>
    ''' UseProgramFolder must run first. It points the base directory at the test assembly's folder,
    ''' and ConfigFile is built from that directory.
    ''' </summary>
    Public Sub New()
        UseProgramFolder()
        ConfigFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Application.config")
        OriginalConfig = File.ReadAllText(ConfigFile)
        Dim config As New ApplicationConfig()
        ' This is written on every construction, so each test starts with ProcessListenVal 1
        ' whatever the file held before. Tests with a Finally write OriginalConfig back.
        config.ProcessListenVal = 1
        config.SaveData()
    End Sub

    ''' <summary>
    ''' The print workers started from this folder, as their command lines show them.
    ''' </summary>
    Private Shared Function Workers() As List(Of Integer)
        Dim found As New List(Of Integer)
        ' Each numeric directory under the Linux /proc folder is a process id. Its cmdline file
        ' holds the arguments separated by NUL, so Contains counts a process when any argument has
        ' the worker's full path, whether it runs directly or under a runtime.
        For Each proc As String In Directory.GetDirectories("/proc")
            Dim id As Integer
            If Integer.TryParse(Path.GetFileName(proc), id) Then
                ' An IOException means the process ended between the listing and the read. That
                ' process is then simply not counted.
                Try
                    If File.ReadAllText(Path.Combine(proc, "cmdline")).Contains(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MQPrintClientProcess.exe")) Then found.Add(id)
                Catch ex As IOException
                End Try
            End If
        Next
        Return found
    End Function

    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal what As String)
        ' The condition is polled up to 100 times at 200 ms, about 20 seconds, and then the test
        ' fails with the description. If the condition throws, the wait ends with that exception.
        For i As Integer = 1 To 100
            If condition() Then Return
            Thread.Sleep(200)
        Next
        Assert.Fail("timed out waiting until " & what)
    End Sub

    Private Shared Function Member(Of T)(ByVal owner As Object, ByVal name As String) As T
        ' A WithEvents control is a property in VB, not a field, so it is read with GetProperty.
        ' GetValue's result is converted to T by late binding.
        Return owner.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner)
    End Function

    ''' <summary>
    ''' Runs mduMain's start with these arguments; each window it opens goes to answer.
    ''' </summary>
    Private Shared Sub Run(ByVal args() As String, ByVal answer As Action(Of Form))
        ' AppRunning is invoked on a new STA thread inside WhileModal, whose timer is already
        ' started. Every window it opens, including one run by Application.Run, is therefore
        ' handed to answer on that thread. Run returns when AppRunning does, or fails with the
        ' first failure of answer.
        OnUiThread(Sub() WhileModal(Sub() MainModule.GetMethod("AppRunning", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {args}), answer))
    End Sub

    <Fact>
    Public Sub WindowRunsTheWorkerRestartsItAfterItExitsAndStopEndsIt()
        Try
            Dim opened As New List(Of Form)
            Run({"Winform"}, Sub(f)
                                 opened.Add(f)
                                 ' Only the WinForm window is driven. Other windows, such as the
                                 ' manager that Option opens, are recorded and left alone.
                                 If TypeOf f IsNot frm_WinForm Then Return
                                 WaitFor(Function() Workers().Count = 1, "the worker runs")
                                 Assert.Contains("Service Started.", Find(Of TextBox)(f, "txtLog").Text)
                                 ' The killed worker's id is kept, so the next wait needs a
                                 ' different process and not the same one still listed.
                                 Dim first As Integer = Workers().Single()
                                 Process.GetProcessById(first).Kill()
                                 WaitFor(Function() Workers().Count = 1 AndAlso Workers().Single() <> first, "the worker runs again")

                                 Find(Of Button)(f, "btnStop").PerformClick()
                                 WaitFor(Function() Workers().Count = 0, "the worker ends")
                                 ' After Stop the buttons swap: Start is enabled and Stop is
                                 ' disabled.
                                 Assert.True(Find(Of Button)(f, "btnStart").Enabled)
                                 Assert.False(Find(Of Button)(f, "btnStop").Enabled)
                                 Find(Of Button)(f, "btnStart").PerformClick()
                                 WaitFor(Function() Workers().Count = 1, "the worker runs after Start")

                                 Find(Of Button)(f, "btnOption").PerformClick()
                                 ' Single fails if Option opened no manager window or more than
                                 ' one.
                                 Assert.Single(Application.OpenForms.OfType(Of frm_Main))
                                 Find(Of Button)(f, "btnExit").PerformClick()
                             End Sub)
            ' The first window AppRunning showed must be the WinForm window, and Exit must have
            ' ended the worker too.
            Assert.IsType(Of frm_WinForm)(opened.First())
            Assert.Empty(Workers())
        Finally
            File.WriteAllText(ConfigFile, OriginalConfig)
        End Try
    End Sub

    <Fact>
    Public Sub TrayShowsNameAndVersionAndItsMenuStopsStartsAndExits()
        Try
            Dim opened As New List(Of Form)
            Run({"Trayapp"}, Sub(f)
                                 opened.Add(f)
                                 WaitFor(Function() Workers().Count = 1, "the worker runs")
                                 ' The notify icon's text is the product name and the product
                                 ' version. Its menu then stops, starts and exits like the
                                 ' window's buttons.
                                 Assert.Equal("Searching打印服务 ver:" & Application.ProductVersion, Member(Of NotifyIcon)(f, "mainNotify").Text)
                                 Member(Of ToolStripMenuItem)(f, "itmStop").PerformClick()
                                 WaitFor(Function() Workers().Count = 0, "the worker ends")
                                 Member(Of ToolStripMenuItem)(f, "itmStart").PerformClick()
                                 WaitFor(Function() Workers().Count = 1, "the worker runs after Start")
                                 Member(Of ToolStripMenuItem)(f, "itmExit").PerformClick()
                             End Sub)
            ' Single also shows that tray mode opens no other window.
            Assert.IsType(Of frm_Tray)(opened.Single())
            Assert.Empty(Workers())
        Finally
            File.WriteAllText(ConfigFile, OriginalConfig)
        End Try
    End Sub

    <Fact>
    Public Sub ServiceModeInstallsAndStartsTheServiceAndTrayModeStopsAndRemovesIt()
        ' Service names are compared upper-cased. The result is Nothing while the service is not
        ' installed.
        Dim installed As Func(Of ServiceProcess.ServiceController) = Function() ServiceProcess.ServiceController.GetServices().SingleOrDefault(Function(s) s.ServiceName.ToUpper() = "MQPRINTCLIENTSERVICE")
        ' A new controller is made on each call, so Status is read anew instead of from an earlier
        ' controller's cached value.
        Dim status As Func(Of ServiceProcess.ServiceControllerStatus) = Function() New ServiceProcess.ServiceController("MQPrintClientService").Status
        ' The app finds the service program beside its own executable, so it runs as a program here.
        Dim app As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MQPrintClientApp.exe")
        Try
            Dim config As New ApplicationConfig()
            config.StartMode = StartType.Service
            config.SaveData()
            ' Service mode is expected to install and start the service and then end on its own,
            ' within 60 seconds.
            Assert.True(Process.Start(app).WaitForExit(60000), "service mode did not end")
            Assert.NotNull(installed())
            ' The single worker is now the one the service runs, not one the app runs.
            WaitFor(Function() status() = ServiceProcess.ServiceControllerStatus.Running AndAlso Workers().Count = 1, "the service runs the worker")

            config.StartMode = StartType.Tray
            config.SaveData()
            Dim tray As Process = Process.Start(app)
            ' Tray mode must stop and remove the service and then run its own worker, so exactly
            ' one worker remains.
            WaitFor(Function() installed() Is Nothing AndAlso status() = ServiceProcess.ServiceControllerStatus.Stopped AndAlso Workers().Count = 1, "the service is removed and the tray runs the worker")
            tray.Kill()
        Finally
            ' Any worker left over, from the service or the tray, is killed so later tests start
            ' with none.
            Workers().ForEach(Sub(id) Process.GetProcessById(id).Kill())
            File.WriteAllText(ConfigFile, OriginalConfig)
        End Try
    End Sub

    <Fact>
    Public Sub HelpKeyShowsTheKeysAndAnUnknownKeyShowsTheError()
        ' "?" must show exactly one window titled Info:, and an unknown argument exactly one
        ' titled Error:. Comparing the whole list checks the count as well.
        For Each key As KeyValuePair(Of String, String) In {New KeyValuePair(Of String, String)("?", "Info:"), New KeyValuePair(Of String, String)("bogus", "Error:")}
            Dim titles As New List(Of String)
            Run({key.Key}, Sub(f)
                               titles.Add(f.Text)
                               ' Closing the window lets AppRunning return, so Run ends.
                               f.Close()
                           End Sub)
            Assert.Equal({key.Value}, titles)
        Next
    End Sub

    <Fact>
    Public Sub WithoutArgumentTheStartModeChoosesTrayOrWindowAndTheShortcutsAreWritten()
        Try
            MainModule.GetMethod("AddStartMenu", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
            Dim menu As String = Environment.GetFolderPath(Environment.SpecialFolder.StartMenu) & "\MQPrintClient"
            ' The shortcut files are read as text, and the target program's name must appear in
            ' each.
            Assert.Contains("MQPrintClientApp.exe", File.ReadAllText(menu & "\MQPrintClientApp.lnk"))
            Assert.Contains("MQPrintClientManager.exe", File.ReadAllText(menu & "\MQPrintClientManager.lnk"))

            ' With no argument, Tray must open frm_Tray and Form must open frm_WinForm. Each is
            ' closed through its own Exit, so the worker ends as well.
            For Each mode As StartType In {StartType.Tray, StartType.Form}
                Dim config As New ApplicationConfig()
                config.StartMode = mode
                config.SaveData()
                Dim opened As New List(Of Form)
                Run({}, Sub(f)
                            opened.Add(f)
                            If TypeOf f Is frm_WinForm Then Find(Of Button)(f, "btnExit").PerformClick() Else Member(Of ToolStripMenuItem)(f, "itmExit").PerformClick()
                        End Sub)
                Assert.IsType(If(mode = StartType.Tray, GetType(frm_Tray), GetType(frm_WinForm)), opened.Single())
            Next
        Finally
            File.WriteAllText(ConfigFile, OriginalConfig)
        End Try
    End Sub
End Class
