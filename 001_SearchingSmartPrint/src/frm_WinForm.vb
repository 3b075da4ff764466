' A window version of the same server lifecycle: loading starts the server, the Start and Stop
' buttons toggle it, and Exit and disposal stop it. StartServer and StopServer share the m_Server
' field. They create the server from a fresh ApplicationConfig and clear the field after stopping,
' so the next start builds a new instance. Each step is written both to MQLogger and, with a
' timestamp, to the top of txtLog. Exceptions are only logged, which leaves the buttons as they
' were.
Imports MQPrintClientProcess

Public Class frm_WinForm

    Private objSystem As New ApplicationConfig
    Private m_Server As StandartService

    Private Const AppTitle As String = "MQPrintClientService"

    Private Sub frm_WinForm_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed

        StopServer()

    End Sub

    Private Sub frm_WinForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Me.Text = My.Settings.AppName & " ver:" & Application.ProductVersion

        ' The log box starts with the name and version line, which moves down as timestamped
        ' entries are added above it.
        Me.txtLog.Text = My.Settings.AppName & " ver:" & Application.ProductVersion

        StartServer()

    End Sub

    Private Sub StartServer()

        Try

            ' New text is placed before the old, so the newest entry is on top; after a start the
            ' box reads the Started line, then Starting, then the version line.
            Me.txtLog.Text = DateTime.Now.ToString & " --- " & "Service Starting..." & vbCrLf & txtLog.Text

            MQLogger.LogMessage("MQPrintClientService WinFormService Starting...")

            ' Lets the window repaint the new log line before the server start call runs on the UI
            ' thread.
            Application.DoEvents()

            Me.Text = AppTitle

            Dim objSetup As New ApplicationConfig
            m_Server = New StandartService(objSetup.ProcessListenVal, objSetup.IsProcessHidden)

            m_Server.StartServer()
            ' Buttons change only on success; if starting throws, Start stays usable for another
            ' try.
            btnStart.Enabled = False
            btnStop.Enabled = True

            Me.txtLog.Text = DateTime.Now.ToString & " --- " & "Service Started." & vbCrLf & txtLog.Text

            MQLogger.LogMessage("MQPrintClientService WinFormService Started...")

        Catch ex As Exception
            MQLogger.LogMessage(ex.ToString)
        End Try

    End Sub

    Private Sub StopServer()

        Try

            ' With no running server nothing happens, so the call from Exit and the later one from
            ' disposal do not stop twice.
            If m_Server IsNot Nothing Then

                Me.txtLog.Text = DateTime.Now.ToString & " --- " & "Service Stopping..." & vbCrLf & txtLog.Text

                MQLogger.LogMessage("MQPrintClientService WinFormService Stopping...")
                Application.DoEvents()

                If Not m_Server Is Nothing Then
                    m_Server.StopServer()
                    ' Clearing the field marks the server as stopped for the null checks in later
                    ' calls.
                    m_Server = Nothing
                End If
                btnStart.Enabled = True
                btnStop.Enabled = False

                Me.txtLog.Text = DateTime.Now.ToString & " --- " & "Service Stopped..." & vbCrLf & txtLog.Text

                MQLogger.LogMessage("MQPrintClientService WinFormService Stopped...")

            End If

        Catch ex As Exception
            MQLogger.LogMessage(ex.ToString)
        End Try

    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click

        StopServer()

        Me.Close()

        Application.Exit()

    End Sub

    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        StartServer()
    End Sub

    Private Sub btnStop_Click(sender As Object, e As EventArgs) Handles btnStop.Click
        StopServer()
    End Sub

    Private Sub btnOption_Click(sender As Object, e As EventArgs) Handles btnOption.Click

        ' Each click opens a new modeless frm_Main window, and this form keeps no reference to it.
        Dim objSetup As New frm_Main
        objSetup.Show()

    End Sub

End Class
