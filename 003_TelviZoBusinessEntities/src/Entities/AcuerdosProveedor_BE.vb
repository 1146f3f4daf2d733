''' <summary>
''' A supplier agreement: a header with currency, start, expiry and registration dates and ids, plus
''' product lines in Detalles. Each DetalleBE holds a product, unit, amount and discount percentage.
''' </summary>
Public Class AcuerdosProveedor_BE

    Public Property Codigo_moneda As String
    ''' <summary>
    ''' This list starts as Nothing, so assign a list before adding lines.
    ''' </summary>
    Public Property Detalles As List(Of AcuerdosProveedor_BE.DetalleBE)
    Public Property Fecha_caducidad As Date
    Public Property Fecha_inicio As Date
    Public Property Fecha_registro As Date
    Public Property idacuerdo As Integer
    Public Property IdAuditoria As Integer
    Public Property IdEmpresa As Integer
    Public Property IdProveedor As Integer
    Public Property Observacion As String
    Public Property Titulo As String

    Public Class DetalleBE

        Public Property Codigo_producto As String
        Public Property Codigo_unimed As String
        Public Property Importe As Decimal
        Public Property Let_time As String
        Public Property Porc_descuento As Decimal
        Public Property Producto As String
    End Class
End Class
