''' <summary>
''' Holds one row; PRODUCTO is an Integer while CODIGO_PRODUCTO1 is a String, and nothing links the
''' two.
''' </summary>
Public Class MotorPromocionesCombo_BE

    Public Property CODIGO_PRODUCTO1 As String
    Public Property IDMOTOR As Integer
    Public Property PRECIO_OFERTA As Decimal
    Public Property PRODUCTO As Integer
    Public Property SECUENCIA As Integer
End Class
