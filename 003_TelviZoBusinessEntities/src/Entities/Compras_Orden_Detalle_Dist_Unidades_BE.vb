''' <summary>
''' Flat record holding idorden, idempresa, secuencia, codigo_producto, codigo_marca, and line and
''' category ids, with a Decimal cantidad and porcentaje; nothing relates the two.
''' </summary>
Public Class Compras_Orden_Detalle_Dist_Unidades_BE

    Public Property cantidad As Decimal
    Public Property codigo_marca As String
    Public Property codigo_producto As String
    Public Property IDCATEGORIA As Integer
    Public Property idempresa As Integer
    Public Property idlinea As Integer
    Public Property idorden As Integer
    Public Property porcentaje As Decimal
    Public Property responsable As String
    Public Property secuencia As Integer
End Class
