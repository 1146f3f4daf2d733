Namespace RabbitMQ

    ''' <summary>
    ''' Created as a field of Main_Inicio; none of its members is called.
    ''' </summary>
    Public Class DescargarColaValidarTda
    End Class

End Namespace
