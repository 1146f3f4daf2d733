''' <summary>
''' Holds a Comodato header and a Detalles list of detalleBE rows, which stays Nothing until
''' assigned. Serie and Numero_documento are Integers while Codigo_documento is text. Each row
''' carries only a product code, a unit, a description and a Decimal Cantidad, with no price and no
''' reference back to its header.
''' </summary>
Public Class Comodato_BE

    Public Property Codigo_documento As String
    Public Property Detalles As List(Of Comodato_BE.detalleBE)
    Public Property Fecha_emision As Date
    Public Property Idauditoria As Integer
    Public Property Idcomodato As Integer
    Public Property Idempresa As Integer
    Public Property IdOrdenDistribucion As Integer
    Public Property Idpersona As Integer
    Public Property Idtransaccion As Integer
    Public Property Idvendedor As Integer
    Public Property Numero_documento As Integer
    Public Property Observacion As String
    Public Property Referencia As String
    Public Property Serie As Integer

    Public Class detalleBE

        Public Property Cantidad As Decimal
        Public Property codigo_producto As String
        Public Property Codigo_unimed As String
        Public Property Descripcion As String
    End Class
End Class
