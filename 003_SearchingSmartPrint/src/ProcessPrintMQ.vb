Imports System.Text
Imports RabbitMQ.Client
Imports Beflam.Core
Imports RabbitMQ.Client.Events

Partial Public Class ProcessPrint

    ''' <summary>
    ''' Prints one task of a printer's queue. The body is the task as JSON with the QUEUE_* keys
    ''' that Print reads. After Print the task is acknowledged and its confirmation (QUEUE_ID,
    ''' CLIENT, HOSTNAME) goes to the printer's confirm queue; a task that Print rethrows stays
    ''' unacknowledged and is delivered again once this consumer's connection ends.
    ''' </summary>
    Private Sub MQPrintReceived(sender As Object, e As BasicDeliverEventArgs)
        Try
            Dim channel = DirectCast(sender, EventingBasicConsumer).Model
            Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
            Dim data = serializer.Deserialize(Of Dictionary(Of String, Object))(Encoding.UTF8.GetString(e.Body))
            Print(data)
            channel.BasicAck(e.DeliveryTag, False)
            Dim confirm As New Dictionary(Of String, Object) From {{"QUEUE_ID", data("QUEUE_ID")}, {"CLIENT", HostIPStr}, {"HOSTNAME", HostNameStr}}
            channel.BasicPublish(ExchangeQueueConfirmName, String.Format("{0}-confirm", data("QUEUE_PRINTER")), Nothing, Encoding.UTF8.GetBytes(serializer.Serialize(confirm)))
        Catch ex As Exception
            FileWrite.SaveFile(String.Format("MQPrint Received Exception with {0}", ex.Message), True, True, True)
        End Try
    End Sub

End Class
