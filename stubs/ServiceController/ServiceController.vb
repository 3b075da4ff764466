Imports Microsoft.Win32

Namespace System.ServiceProcess
    Public Enum ServiceControllerStatus
        Stopped = 1
        Running = 4
    End Enum

    ''' <summary>
    ''' Stand-in for Windows' service control manager. The services are the keys under
    ''' HKLM\SYSTEM\CurrentControlSet\Services that hold an ImagePath. Start runs that program
    ''' under Mono's mono-service, from its own folder, with a lock file in the temp folder named
    ''' after the service in lower case (Mono's registry keeps key names in lower case); the
    ''' service is Running while the process named in the lock file lives, and Stop sends it
    ''' SIGTERM, which runs its OnStop.
    ''' </summary>
    Public Class ServiceController
        Private Const ServicesKey As String = "SYSTEM\CurrentControlSet\Services"

        Public ReadOnly Property ServiceName As String

        Public Sub New(ByVal name As String)
            ServiceName = name
        End Sub

        Public Shared Function GetServices() As ServiceController()
            Dim services As RegistryKey = Registry.LocalMachine.OpenSubKey(ServicesKey)
            If services Is Nothing Then
                Return New ServiceController() {}
            End If
            Return services.GetSubKeyNames().Where(Function(name) services.OpenSubKey(name).GetValue("ImagePath") IsNot Nothing).Select(Function(name) New ServiceController(name)).ToArray()
        End Function

        Private ReadOnly Property LockFile As String
            Get
                Return IO.Path.Combine(IO.Path.GetTempPath(), ServiceName.ToLowerInvariant() & ".lock")
            End Get
        End Property

        Private Function ProcessId() As Integer
            Dim id As Integer = 0
            If IO.File.Exists(LockFile) AndAlso Integer.TryParse(IO.File.ReadAllText(LockFile).Trim(), id) AndAlso IO.Directory.Exists("/proc/" & id) Then
                Return id
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Read from the lock file each time it is asked for.
        ''' </summary>
        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Return If(ProcessId() > 0, ServiceControllerStatus.Running, ServiceControllerStatus.Stopped)
            End Get
        End Property

        ''' <summary>
        ''' Status is read when it is asked for, so there is nothing to refresh.
        ''' </summary>
        Public Sub Refresh()
        End Sub

        Public Sub Start()
            Dim imagePath As Object = Nothing
            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(ServicesKey & "\" & ServiceName)
            If key IsNot Nothing Then imagePath = key.GetValue("ImagePath")
            If imagePath Is Nothing Then
                Throw New InvalidOperationException("Service " & ServiceName & " was not found.")
            End If
            Dim program As String = CStr(imagePath).Trim(""""c)
            Process.Start("mono-service", String.Format("-d:""{0}"" -l:""{1}"" ""{2}""", IO.Path.GetDirectoryName(program), LockFile, program)).WaitForExit()
        End Sub

        Public Sub [Stop]()
            Dim id As Integer = ProcessId()
            If id > 0 Then
                Process.Start("kill", "-TERM " & id).WaitForExit()
            End If
        End Sub

        Public Sub WaitForStatus(ByVal desiredStatus As ServiceControllerStatus, ByVal timeout As TimeSpan)
            Dim until As DateTime = DateTime.Now.Add(timeout)
            While Status <> desiredStatus
                If DateTime.Now > until Then
                    Throw New TimeoutException("Service " & ServiceName & " did not reach " & desiredStatus.ToString())
                End If
                Threading.Thread.Sleep(250)
            End While
        End Sub
    End Class
End Namespace
