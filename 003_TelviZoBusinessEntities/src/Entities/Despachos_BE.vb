''' <summary>
''' Groups a header keyed by Codigo_despacho with its DetelleBE lines in Detalles, which is Nothing
''' until assigned. Each line carries its own idempresa and Secuencia because the header has no
''' company field.
''' </summary>
Public Class Despachos_BE

    Public Property Codigo_despacho As Integer
    Public Property Detalles As List(Of Despachos_BE.DetelleBE)
    Public Property Fecha As Date
    Public Property Glosa As String
    Public Property Idauditoria As Integer

    Public Class DetelleBE

        Public Property Cantidad As Decimal
        Public Property Codigo_producto As String
        Public Property glosa_detalle As String
        Public Property idempresa As Integer
        Public Property Secuencia As Integer
    End Class
End Class
