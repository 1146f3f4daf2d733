''' <summary>
''' The central API's JSON answer to insert_queue_mq and insert_queue_mq_guias.
''' </summary>
Public Class QueueApiResponse
    Public Property success As Boolean
    Public Property mensaje As String
    Public Property secuencial As Long?
End Class
