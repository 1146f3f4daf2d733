Namespace RabbitMQ

    ''' <summary>
    ''' Resends to its queue a message kept in the local store (Main_Inicio.ValidarColas).
    ''' </summary>
    Public Class EnviarColaMQ

        ''' <summary>
        ''' Publishes txt as it is to the queue and records it, with detalle "IDORDER,group", in the
        ''' QUEUE_MQ of conexion, where Reposiciones_DAO.VerificarCola later finds it.
        ''' </summary>
        Public Sub sendQueueReenvioTransferencias(ByVal queue As String, ByVal txt As String, ByVal detalle As String, ByVal conexion As String, ByVal maquina As String)
            ColaMQ.Enviar("", queue, "", txt, detalle, conexion, maquina, "NO")
        End Sub

    End Class

End Namespace
