Namespace RabbitMQ

    ''' <summary>
    ''' Created by Main_Inicio.EnviarColasValidacion; none of its members is called.
    ''' </summary>
    Public Class ColaReceiverMQ
    End Class

End Namespace
