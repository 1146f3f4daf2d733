''' <summary>
''' Holds a header with totals, voucher ids and a Cheques list of ChequesBE items. It has two bank
''' pairs, Codigo_banco with Cuenta_banco and Codigo_banco_cheques with Cuenta_banco_cheques, each
''' beside its own Idmovimiento field.
''' </summary>
Public Class OrdenDistribucion_BE

    Public Property Caja As String
    ''' <summary>
    ''' Nothing until assigned; the class does not check that cheque Importe values match
    ''' Total_noefectivo.
    ''' </summary>
    Public Property Cheques As List(Of OrdenDistribucion_BE.ChequesBE)
    Public Property Codigo_banco As String
    Public Property Codigo_banco_cheques As String
    Public Property Cuenta_banco As String
    Public Property Cuenta_banco_cheques As String
    Public Property Fecha_cierre As Date
    Public Property Fecha_emision As Date
    Public Property Fecha_liquidacion As Date
    Public Property Idauditoria As Integer
    Public Property Iddistribucion As Integer
    Public Property Idempresa As Integer
    Public Property Idmovimiento As Integer
    Public Property Idmovimiento_cheques As Integer
    Public Property Idpersona As Integer
    Public Property Idvendedor As Integer
    Public Property Idvoucher_cierreventa As Integer
    Public Property Idvoucher_liquidacion As Integer
    Public Property Idzona As Integer
    Public Property Importe_anticipo As Decimal
    Public Property Observacion As String
    ''' <summary>
    ''' Por_rendir is an Integer, while the totals beside it are Decimals.
    ''' </summary>
    Public Property Por_rendir As Integer
    Public Property Total_efectivo As Decimal
    Public Property Total_noefectivo As Decimal

    ''' <summary>
    ''' Each cheque carries its own Codigo_moneda and a String Flag_diferido, both set independently
    ''' of the header.
    ''' </summary>
    Public Class ChequesBE

        Public Property Banco As String
        Public Property Codigo_moneda As String
        Public Property Fecha_pago As Date
        Public Property Flag_diferido As String
        Public Property Idpersona As Integer
        Public Property Importe As Decimal
    End Class
End Class
