''' <summary>
''' Holds a product category with its abbreviation, its status, five accounting account fields and a
''' chart-of-accounts id. Idcategoria and IdSegmento_Sunat are Strings while Idplancontable and
''' Codigo_Ubicacion are Integers, so lookups must use matching types.
''' </summary>
Public Class Familia_Categoria_BE

    Public Property Abreviado As String
    Public Property Categoria As String
    Public Property Codigo_Categoria As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Ubicacion As Integer
    Public Property Cuenta_activo As String
    Public Property Cuenta_compra As String
    Public Property Cuenta_costo As String
    Public Property Cuenta_gasto As String
    Public Property Cuenta_venta As String
    Public Property Flag_Existencia As String
    Public Property Flag_Predeterminado As String
    Public Property IdAuditoria As Integer
    Public Property Idcategoria As String
    Public Property Idplancontable As Integer
    Public Property IdSegmento_Sunat As String
    Public Property Secuencia_categoria As Integer
    Public Property Usuario_comprador As String
End Class
