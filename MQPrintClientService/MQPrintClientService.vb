Imports System.ServiceProcess

''' <summary>
''' The print client as a service: it keeps the print worker running through StandartService, as
''' the tray and the window do.
''' </summary>
Public Class MQPrintClientService
    Inherits ServiceBase

    Private m_Server As StandartService

    Public Sub New()
        ServiceName = My.Settings.ServiceName
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        MQLogger.LogMessage("MQPrintClientService Service Starting...")
        Dim objSetup As New ApplicationConfig
        m_Server = New StandartService(objSetup.ProcessListenVal, objSetup.IsProcessHidden)
        m_Server.StartServer()
        MQLogger.LogMessage("MQPrintClientService Service Started...")
    End Sub

    Protected Overrides Sub OnStop()
        MQLogger.LogMessage("MQPrintClientService Service Stopping...")
        m_Server.StopServer()
        m_Server = Nothing
        MQLogger.LogMessage("MQPrintClientService Service Stopped...")
    End Sub
End Class
