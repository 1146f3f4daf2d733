''' <summary>
''' Models a three-level tree with no behaviour: the Chequera_BE header holds Detalles, a list of
''' DetalleBE rows, and each row holds Items, a list of DetalleItemBE lines. The class creates
''' neither list, so both are Nothing until a caller assigns one, and adding to them first needs a
''' New List. Codigo_Banco, Cuenta_Banco and Es_Diferido repeat at header and row level, and nothing
''' keeps the copies equal. Cheque_Inicio and Cheque_Fin are Strings while each row's Cheque is an
''' Integer, so range checks need a conversion. Unset Date members such as Pago_Diferido read as
''' 1/1/0001.
''' </summary>
Public Class Chequera_BE

    Public Property Cheque_Fin As String
    Public Property Cheque_Inicio As String
    Public Property Codigo_Banco As String
    Public Property Cuenta_Banco As String
    Public Property Detalles As List(Of Chequera_BE.DetalleBE)
    Public Property Es_Diferido As String
    Public Property Flag_Predeterminado As String
    Public Property IdAuditoria As Integer

    Public Class DetalleBE

        Public Property Aplicar_Retencion_IGV As String
        Public Property Cheque As Integer
        Public Property Codigo_Banco As String
        Public Property Codigo_Estado As String
        Public Property Concepto As String
        Public Property Cuenta_Banco As String
        Public Property Entregado As String
        Public Property Es_Diferido As String
        Public Property Fecha_Emision As Date
        Public Property Flag_Anulado As String
        Public Property Flag_Conciliado As String
        Public Property Flag_Emitido As String
        Public Property Flag_Firmado As String
        Public Property IdAuditoria As Integer
        Public Property IdPersona As Integer
        Public Property IdProyecto As Integer
        Public Property IdVoucher As Integer
        Public Property Importe As Decimal
        Public Property Importe_Retencion As Decimal
        Public Property Items As List(Of Chequera_BE.DetalleBE.DetalleItemBE)
        Public Property Movimiento As Integer
        Public Property Pago_Diferido As Date
        Public Property Recibo As String
        Public Property Responsable As String
        Public Property Secuencia As Integer
        Public Property Tipo_Cambio As Decimal
        Public Property Tipo_Persona As Integer

        Public Class DetalleItemBE

            Public Property Adelanto As String
            Public Property Analitico_Contable As String
            Public Property Centro_Costo As String
            Public Property Codigo_Banco_Ref As String
            Public Property Codigo_Concepto As Integer
            Public Property Codigo_Documento As String
            Public Property Codigo_Moneda As String
            Public Property Cuenta As String
            Public Property Cuenta_Banco_Ref As String
            Public Property DH As String
            Public Property Documento As String
            Public Property DTC As String
            Public Property Es_Detraccion As String
            Public Property Flag_Fondo_Garantia As String
            Public Property Glosa As String
            Public Property IdAnexo As Integer
            Public Property IdAuditoria_Provision As Integer
            Public Property IdPersona As Integer
            Public Property IdProvision As Integer
            Public Property IdTransaccion As Integer
            Public Property Importe As Decimal
            Public Property Item As Integer
            Public Property No_Registrado As String
            Public Property Partida As String
            Public Property Redondeo_Dolares As Decimal
            Public Property Redondeo_Soles As Decimal
            Public Property Retencion As String
            Public Property Retencion_Dolares As Decimal
            Public Property Retencion_Soles As Decimal
            Public Property Tipo_Cambio As Decimal
            Public Property Tipo_Cambio_Original As Decimal
            Public Property Tipo_Persona As String
            Public Property Transferencia As String
        End Class
    End Class
End Class
