''' <summary>
''' Has the fields of MotorPromocionesCategoriasLineas_BE plus PRECIO_OFERTA; MotorPromociones_BE
''' keeps each kind in its own list.
''' </summary>
Public Class MotorPromocionesCategoriasLineas2_BE

    Public Property DESCUENTO As Decimal
    Public Property IDCATEGORIA As Integer
    Public Property IDLINEA As Integer
    Public Property PRECIO_OFERTA As Decimal
    Public Property SECUENCIA As Integer
End Class
