''' <summary>
''' Holds five text fields. Ingreso_Egreso is a String, not a Boolean, so its values depend on
''' whoever fills it.
''' </summary>
Public Class Tipo_Movimiento_Caja_BE

    Public Property Abreviado As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Tipo_MovimientoCaja As String
    Public Property Ingreso_Egreso As String
    Public Property Tipo_MovimientoCaja As String
End Class
