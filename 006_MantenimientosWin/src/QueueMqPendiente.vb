''' <summary>
''' One pending row of QUEUE_MQ as the sender of sales and guides reads it before posting it to the
''' central API.
''' </summary>
Public Class QueueMqPendiente
    Public Property IdQueue As Long
    Public Property Queue As String
    Public Property IdMessage As String
    Public Property IdOrder As Long
    Public Property IdEcomerce As Long
    Public Property Fecha As Date
    Public Property Destination As String
    Public Property Group As String
    Public Property Tipo As String
    Public Property Txt As String
    Public Property IdPersona As Integer
    Public Property Maquina As String
    Public Property IdHash As String
End Class
