''' <summary>
''' Holds one Codigo_Detraccion entry with Decimal Porcentaje and Tope_Detraccion, plus two string
''' edit flags that nothing here enforces.
''' </summary>
Public Class Detraccion_Tipo_Bien_Servicio_BE

    Public Property Codigo_Detraccion As String
    Public Property Codigo_Estado As String
    Public Property Descripcion As String
    Public Property Flag_Editar_Importe As String
    Public Property Flag_Editar_Porcentaje As String
    Public Property IdAuditoria As Integer
    Public Property Porcentaje As Decimal
    Public Property Tope_Detraccion As Decimal
End Class
