''' <summary>
''' Holds one payment scheduling record for a project, with separate delivery and payment dates and
''' String status, approval and sent flags, with no validation.
''' </summary>
Public Class Documento_Recepcion_Programacion_BE

    Public Property Codigo_Estado As String
    Public Property Codigo_Programacion As Integer
    Public Property Fecha_Entrega As Date
    Public Property Fecha_Pago As Date
    Public Property Flag_Aprobado As String
    Public Property Flag_Enviado As String
    Public Property Glosa As String
    Public Property IdAuditoria As Integer
    Public Property IdProyecto As Integer
    Public Property Numeracion_Proyecto As String
End Class
