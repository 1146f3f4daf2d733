''' <summary>
''' Holds one row; IDPERSONA is a String here, though it is an Integer in Kardex_BE and
''' OrdenDesarrollo_BE.
''' </summary>
Public Class MotorPromocionesDNI_BE

    Public Property DESCUENTO As Decimal
    Public Property IDPERSONA As String
    Public Property NUMERO_IDENTIDAD As String
    Public Property SECUENCIA As Integer
End Class
