''' <summary>
''' Holds a header spanning FECHA_INICIO to FECHA_FINAL and a Detalles list of DetalleBE rows that
''' is Nothing until assigned. Rows keep the _TORTEVEX fields as text beside CODIGO_PRODUCTO, SKU
''' and Idlocal values. DSCTO_TOTAL_TORTEVEX is stored, not derived: with item and ticket discounts
''' of 3 and 2 it stays 0 until a caller sets 5. GLOSA is an Integer and MARKUP a String.
''' </summary>
Public Class ConsignacionTortevex_BE

    Public Property Detalles As List(Of ConsignacionTortevex_BE.DetalleBE)
    Public Property FECHA_FINAL As Date
    Public Property FECHA_INICIO As Date
    Public Property GLOSA As Integer
    Public Property IDAUDITORIA As Integer
    Public Property IDLIQCONRIPLEY As Integer
    Public Property NUMERO As String

    Public Class DetalleBE

        Public Property CAJA_TORTEVEX As String
        Public Property CANTIDAD As Decimal
        Public Property CODIGO_MARCA As String
        Public Property CODIGO_PRODUCTO As String
        Public Property DESCRIPCION_TORTEVEX As String
        Public Property DSCTO_ITEM_TORTEVEX As Decimal
        Public Property DSCTO_TICKET_TORTEVEX As Decimal
        Public Property DSCTO_TOTAL_TORTEVEX As Decimal
        Public Property FECHA As Date
        Public Property Idlocal As Integer
        Public Property MARKUP As String
        Public Property SKU As String
        Public Property SUCURSAL_TORTEVEX As String
        Public Property TICKET_TORTEVEX As String
        Public Property TIPODOC_TORTEVEX As String
        Public Property VALOR_VENTA As Decimal
        Public Property VENDEDOR_TORTEVEX As String
        Public Property VENTA_TORTEVEX As String
    End Class
End Class
