Imports System.ServiceProcess

Module mduMain
    ''' <summary>
    ''' "Install" registers this program as the service with Windows' sc.exe, with automatic start;
    ''' "Uninstall" stops the service and removes it; with no argument the service runs.
    ''' </summary>
    Public Sub Main(ByVal args() As String)
        Dim command As String = If(args.Length > 0, args(0).ToUpper().Trim(), "")
        If command = "INSTALL" Then
            RunSc(String.Format("create {0} binPath= ""{1}"" start= auto", My.Settings.ServiceName, Reflection.Assembly.GetExecutingAssembly().Location))
        ElseIf command = "UNINSTALL" Then
            RunSc("stop " & My.Settings.ServiceName)
            RunSc("delete " & My.Settings.ServiceName)
        Else
            ServiceBase.Run(New MQPrintClientService)
        End If
    End Sub

    Private Sub RunSc(ByVal arguments As String)
        Process.Start("sc.exe", arguments).WaitForExit()
    End Sub
End Module
