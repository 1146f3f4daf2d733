Namespace RabbitMQ

    ''' <summary>
    ''' Asks the central to validate a sale it was sent (Main_Inicio.EnviarColasValidacion).
    ''' </summary>
    Public Class EnviarColaRespuestaMQ

        ''' <summary>
        ''' Publishes the VALIDA_DOC_VTA_UPBE as JSON to the queue and records it in the QUEUE_MQ of
        ''' conexion under the sale's IDORDER, with the brand code as group. The request itself
        ''' awaits no validation, so it is recorded as 'OK': as 'NO' it would be read back by
        ''' TraerDataSqlExpress("NO") as one more sale to validate.
        ''' </summary>
        Public Sub sendQueueTda(ByVal queue As String, ByVal codigo_marca As String, ByVal entidad As Object, ByVal maquina As String, ByVal conexion As String)
            ColaMQ.Enviar("", queue, "", ColaMQ.Json(entidad), entidad.IDORDER & "," & codigo_marca, conexion, maquina, "OK")
        End Sub

    End Class

End Namespace
