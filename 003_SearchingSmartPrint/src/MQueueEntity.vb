' Bundles a queue name with its RabbitMQ connection and channel, and reports whether both are
' currently open.
Imports RabbitMQ.Client

Friend Class MQueueEntity
    Friend Name As String
    Friend Connection As IConnection
    Friend Channel As IModel

    Public Sub New(name As String, connection As IConnection, channel As IModel)
        Me.Name = name
        Me.Connection = connection
        Me.Channel = channel
    End Sub


    ''' <summary>
    ''' 判断队列是否已建立连接
    ''' </summary>
    Public Function CheckStatus() As Boolean
        If Connection IsNot Nothing AndAlso Channel IsNot Nothing Then
            ' Both must be open, so an open channel on a closed connection still counts as down.
            Return Channel.IsOpen And Connection.IsOpen
        Else
            Return False
        End If
    End Function


End Class
