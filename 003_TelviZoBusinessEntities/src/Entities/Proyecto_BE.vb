''' <summary>
''' Carries twelve auto-implemented properties with no logic: strings start as Nothing, the Integer
''' fields as 0, and Fecha_Inicio as Date.MinValue until a caller assigns them.
''' </summary>
Public Class Proyecto_BE

    Public Property Aprueba_Programacion_Pagos As String
    Public Property Centro_Costo As String
    Public Property Codigo_Estado As String
    Public Property Direccion As String
    Public Property Entrega_Programacion_Pagos As String
    Public Property Fecha_Inicio As Date
    Public Property IdAuditoria As Integer
    Public Property IdProyecto As Integer
    Public Property Obs As String
    Public Property Proyecto As String
    Public Property Recibe_Programacion_Pagos As String
    Public Property Responsable_Proyecto As String
End Class
