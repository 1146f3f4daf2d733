Namespace RabbitMQ

    ''' <summary>
    ''' Publishes asynchronous sales to their exchange (Main_Inicio.ColasAsincronas and
    ''' ReenvioColasAsincronas).
    ''' </summary>
    Public Class EnviarColaExchange

        ''' <summary>
        ''' Publishes the entity as JSON to the exchange and records it as pending (validado 'NO')
        ''' in the QUEUE_MQ of conexion under the exchange's name, where ListarColasFaltante and
        ''' TraerDataSqlExpress read it back.
        ''' </summary>
        Public Sub sendQueueExchange(ByVal exchange As String, ByVal entidad As Object, ByVal detalle As String, ByVal routing As String, ByVal conexion As String, ByVal maquina As String)
            ColaMQ.Enviar(exchange, exchange, routing, ColaMQ.Json(entidad), detalle, conexion, maquina, "NO")
        End Sub

        ''' <summary>
        ''' Publishes again a stored message (txt as it is) to the exchange named queue, with the
        ''' brand code as routing key. Nothing is recorded: the stored row stays as it is.
        ''' </summary>
        Public Sub sendQueueReenviov2(ByVal queue As String, ByVal txt As String, ByVal codigo_marca As String)
            ColaMQ.Enviar(queue, queue, codigo_marca, txt, "", Nothing, "", "NO")
        End Sub

    End Class

End Namespace
