''' <summary>
''' Holds a product line under a category, with the same five account fields as Familia_Categoria_BE
''' plus a SUNAT family id. Codigo_Categoria and Idcategoria are separate Strings, and nothing here
''' keeps them equal.
''' </summary>
Public Class Familia_Linea_BE

    Public Property Abreviado As String
    Public Property Codigo_Categoria As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Linea As String
    Public Property Cuenta_activo As String
    Public Property Cuenta_compra As String
    Public Property Cuenta_costo As String
    Public Property Cuenta_gasto As String
    Public Property Cuenta_venta As String
    Public Property IdAuditoria As Integer
    Public Property Idcategoria As String
    Public Property IdFamilia_SUNAT As String
    Public Property Idlinea As String
    Public Property Idplancontable As Integer
    Public Property Linea As String
    Public Property Secuencia_linea As Integer
    Public Property Usuario_comprador As String
End Class
