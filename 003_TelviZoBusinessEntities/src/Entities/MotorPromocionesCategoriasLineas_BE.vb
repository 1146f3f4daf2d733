''' <summary>
''' Holds one row of IDCATEGORIA and IDLINEA with a Decimal DESCUENTO and its SECUENCIA.
''' </summary>
Public Class MotorPromocionesCategoriasLineas_BE

    Public Property DESCUENTO As Decimal
    Public Property IDCATEGORIA As Integer
    Public Property IDLINEA As Integer
    Public Property SECUENCIA As Integer
End Class
