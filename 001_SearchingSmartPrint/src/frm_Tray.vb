''' <summary>
''' Runs a server object from a tray icon: loading the form starts it, and the Start, Stop and Exit
''' menu items and form closing route through the shared StartServer and StopServer pair. The
''' m_Server field holds the running instance. StartServer builds a new one from a fresh
''' ApplicationConfig, and StopServer stops it and clears the field so a later start creates
''' another. The menu items track whether a server is running, and exceptions from either step are
''' logged, not rethrown.
''' </summary>
Public Class frm_Tray

    Private m_Server As StandartService

    Private Sub itmManager_Click(sender As Object, e As EventArgs) Handles itmManager.Click
        ' Launches the manager executable found next to this application, joining the startup
        ' folder and file name with a forward slash.
        System.Diagnostics.Process.Start(Application.StartupPath + "/MQPrintClientManager.exe")
    End Sub

    Private Sub itmStart_Click(sender As Object, e As EventArgs) Handles itmStart.Click
        StartServer()
    End Sub

    Private Sub itmStop_Click(sender As Object, e As EventArgs) Handles itmStop.Click
        StopServer()
    End Sub

    Private Sub frm_Tray_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        StopServer()
    End Sub

    Private Sub frm_Tray_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Me.mainNotify.Text = My.Settings.TrayName & " ver:" & Application.ProductVersion

        ' Start is enabled before StartServer runs, so if starting throws, the menu still lets the
        ' user retry.
        Me.itmStart.Enabled = True
        Me.itmStop.Enabled = False

        StartServer()

    End Sub

    Private Sub StartServer()

        Try

            MQLogger.LogMessage("MQPrintClientService TrayService Starting...")

            Application.DoEvents()

            Me.Text = "MQPrintClientService"

            Dim objSetup As New ApplicationConfig

            ' Passes the listen value and hidden flag from a newly built ApplicationConfig into
            ' the server on every start.
            m_Server = New StandartService(objSetup.ProcessListenVal, objSetup.IsProcessHidden)

            m_Server.StartServer()
            ' Menu items change only after StartServer returns, so an exception leaves Start
            ' enabled and Stop disabled.
            itmStart.Enabled = False
            itmStop.Enabled = True

            MQLogger.LogMessage("MQPrintClientService TrayService Started...")

        Catch ex As Exception
            MQLogger.LogMessage(ex.ToString)
        End Try

    End Sub

    Private Sub StopServer()

        Try

            ' With no running server the whole body is skipped, so repeated calls from Exit, Stop
            ' and FormClosed do nothing after the first.
            If Not m_Server Is Nothing Then

                MQLogger.LogMessage("MQPrintClientService TrayService Stopping...")
                Application.DoEvents()

                If Not m_Server Is Nothing Then
                    m_Server.StopServer()
                    ' Clearing the field is what later calls use to tell that the server is
                    ' stopped.
                    m_Server = Nothing
                End If
                itmStart.Enabled = True
                itmStop.Enabled = False

                MQLogger.LogMessage("MQPrintClientService TrayService Stopped...")

            End If

        Catch ex As Exception
            MQLogger.LogMessage(ex.ToString)
        End Try

    End Sub

    Private Sub itmExit_Click(sender As Object, e As EventArgs) Handles itmExit.Click
        ' Stopping comes first; Close then raises FormClosed, whose StopServer call finds m_Server
        ' already cleared.
        StopServer()
        Me.Close()
        Application.Exit()
    End Sub

End Class
