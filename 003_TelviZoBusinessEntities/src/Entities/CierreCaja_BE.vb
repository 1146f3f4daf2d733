''' <summary>
''' Flat record with upper-case members that keeps soles and dolares figures side by side: a bank
''' code, account, operation number, cash sales and IMPORTES total for each currency, plus non-cash
''' sales split into tarjetas and otros. Nothing here sums or converts these figures, and
''' TIPO_CAMBIO_COMERCIAL is stored alongside them but applied by no code in this class. Unset
''' Decimal amounts read as 0 and unset dates as 1/1/0001.
''' </summary>
Public Class CierreCaja_BE

    Public Property CODIGO_BANCO As String
    Public Property CODIGO_BANCO_DOLARES As String
    Public Property CODIGO_BANCO_SOLES As String
    Public Property CODIGO_ESTADO As String
    Public Property CODIGO_MONEDA_DOLARES As String
    Public Property CODIGO_MONEDA_SOLES As String
    Public Property CUENTA_BANCO As String
    Public Property CUENTA_BANCO_DOLARES As String
    Public Property CUENTA_BANCO_SOLES As String
    Public Property FECHA_CIERRE As Date
    Public Property FECHA_DEPOSITO As Date
    Public Property FONDO_CAJA As Decimal
    Public Property IDEMPRESA As Integer
    Public Property IDSUCURSAL As Integer
    Public Property IMPORTES_DOLARES As Decimal
    Public Property IMPORTES_SOLES As Decimal
    Public Property MAQUINA_CREACION As String
    Public Property NUMERO_OPERACION_DOLARES As String
    Public Property NUMERO_OPERACION_SOLES As String
    Public Property OBSERVACION As String
    Public Property SALDO_CAJA_CHICA As Decimal
    Public Property TIPO_CAMBIO_COMERCIAL As Decimal
    Public Property USUARIO_CREACION As String
    Public Property VENTA_EFECTIVO_DOLARES As Decimal
    Public Property VENTA_EFECTIVO_SOLES As Decimal
    Public Property VENTA_NOEFECTIVO_OTROS As Decimal
    Public Property VENTA_NOEFECTIVO_TARJETAS As Decimal
End Class
