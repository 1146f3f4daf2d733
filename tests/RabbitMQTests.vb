Imports System.Text
Imports RabbitMQ.Client
Imports Xunit

''' <summary>
''' The RabbitMQ senders against the real server on this machine (.ci/run starts rabbitmq-server).
''' </summary>
Public Class RabbitMQTests

    ''' <summary>
    ''' ReenvioColasAsincronas hands each stored sale to sendQueueReenviov2: the text must reach the
    ''' server as it is, through the exchange of the stored queue name, routed by the brand code.
    ''' </summary>
    <Fact>
    Public Sub ReenvioPublicaLaVentaGuardadaEnElServidor()
        Dim cola As String = "venta_asincrona_slx_prueba_" & Guid.NewGuid().ToString("N")
        Dim txt As String = "{""Codigo_Documento"":""03"",""Numero_Serie"":""B001"",""Numero_Documento"":""123""}"

        Dim MQAsincrono As Object = New RabbitMQ.EnviarColaExchange
        MQAsincrono.sendQueueReenviov2(cola, txt, "7")

        Using cn As IConnection = New ConnectionFactory().CreateConnection()
            Using canal As IModel = cn.CreateModel()
                Dim mensaje As BasicGetResult = canal.BasicGet(cola, True)
                canal.QueueDelete(cola)
                canal.ExchangeDelete(cola)

                Assert.NotNull(mensaje)
                Assert.Equal(txt, Encoding.UTF8.GetString(mensaje.Body.ToArray()))
                Assert.Equal(cola, mensaje.Exchange)
                Assert.Equal("7", mensaje.RoutingKey)
            End Using
        End Using
    End Sub

End Class
