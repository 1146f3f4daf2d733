''' <summary>
''' Describes a closing with two independent child lists, Detalles of DetalleBE rows and
''' Detalles_Cambio_Moneda of Detalle_CambioMoneda_BE rows, both Nothing until assigned. Each child
''' row has its own Secuencia, but nothing here assigns or checks it, so numbering and uniqueness
''' are up to the caller. DetalleBE marks a transfer through Flag_Transferencia_Banco plus the two
''' Transferencia_ bank fields, and it holds its own Codigo_Moneda and Tipo_Cambio; all flags are
''' free strings.
''' </summary>
Public Class Cierre_Caja_BE

    Public Property Codigo_Cierre_Caja As Integer
    Public Property Codigo_Punto_Emision As Integer
    Public Property Detalles As List(Of Cierre_Caja_BE.DetalleBE)
    Public Property Detalles_Cambio_Moneda As List(Of Cierre_Caja_BE.Detalle_CambioMoneda_BE)
    Public Property Fecha As Date
    Public Property Flag_Contabilizado As String

    Public Class Detalle_CambioMoneda_BE

        Public Property Codigo_Cambio_Pos As String
        Public Property Glosa_Pos As String
        Public Property Importe_Cambio As Decimal
        Public Property Importe_Origen As Decimal
        Public Property Moneda_Cambio As String
        Public Property Moneda_Origen As String
        Public Property Secuencia As Integer
        Public Property Tipo_Cambio As Decimal
    End Class

    Public Class DetalleBE

        Public Property Codigo_Moneda As String
        Public Property Codigo_Tipo_MovimientoCaja As String
        Public Property Codigo_Transaccion As Integer
        Public Property Flag_Automatico As String
        Public Property Flag_Transferencia_Banco As String
        Public Property Glosa As String
        Public Property Importe As Decimal
        Public Property Indicador As String
        Public Property Secuencia As Integer
        Public Property Tipo_Cambio As Decimal
        Public Property Transferencia_Codigo_Banco As String
        Public Property Transferencia_Cuenta_Banco As String
    End Class
End Class
