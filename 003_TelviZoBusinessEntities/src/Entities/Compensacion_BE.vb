''' <summary>
''' Holds a header with a Detalles list of DetalleBE lines; the list is Nothing until a caller
''' assigns it. The header Importe is a stored value, and nothing here adds up the lines, so the
''' caller must keep each line's DH string and Decimal Importe consistent with it. Each line has
''' both Tipo_Cambio and Tipo_Cambio_Original, plus references through Cheque, Cheque_Item,
''' IdProvision and IdAnexo that read 0 when unset. Tipo_Persona is an Integer on the header but a
''' String on each line, so copying it down needs a conversion.
''' </summary>
Public Class Compensacion_BE

    Public Property Codigo_Estado As String
    Public Property Codigo_Moneda As String
    Public Property Detalles As List(Of Compensacion_BE.DetalleBE)
    Public Property Fecha As Date
    Public Property Glosa As String
    Public Property IdAuditoria As Integer
    Public Property IdCompensacion As Integer
    Public Property IdPersona As Integer
    Public Property IdProyecto As Integer
    Public Property IdVoucher As Integer
    Public Property Importe As Decimal
    Public Property Por_Cobrar As String
    Public Property Por_Pagar As String
    Public Property Tipo_Cambio As Decimal
    Public Property Tipo_Persona As Integer

    Public Class DetalleBE

        Public Property Adelanto As String
        Public Property Analitico_Contable As String
        Public Property Centro_Costo As String
        Public Property Cheque As Integer
        Public Property Cheque_Item As Integer
        Public Property Codigo_Banco As String
        Public Property Codigo_Concepto As Integer
        Public Property Codigo_Documento As String
        Public Property Codigo_Moneda As String
        Public Property Cuenta As String
        Public Property Cuenta_Banco As String
        Public Property DH As String
        Public Property Documento As String
        Public Property DTC As String
        Public Property Glosa As String
        Public Property IdAnexo As Integer
        Public Property IdAuditoria_Cheque_Recibo As Integer
        Public Property IdPersona As Integer
        Public Property IdProvision As Integer
        Public Property IdTransaccion As Integer
        Public Property Importe As Decimal
        Public Property Item As Integer
        Public Property No_Registrado As String
        Public Property Partida As String
        Public Property Secuencia As Integer
        Public Property Tipo_Cambio As Decimal
        Public Property Tipo_Cambio_Original As Decimal
        Public Property Tipo_Persona As String
    End Class
End Class
