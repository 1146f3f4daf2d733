''' <summary>
''' Holds a header with a Detalles list of DetalleBE lines. The header carries bank, document and
''' amount data, and each line carries account, currency and amounts. Every member is an
''' auto-implemented property, so nothing balances lines, converts currencies or ties line ids to
''' the header. Detalles is Nothing until a list is assigned.
''' </summary>
Public Class Movimiento_Cuenta_Banco_BE

    Public Property Anticipo_regularizacion As String
    Public Property Automatico As String
    Public Property Codigo_Banco As String
    ''' <summary>
    ''' Codigo_Banco_Ref and Cuenta_Banco_Ref sit beside Codigo_Banco and Cuenta_Banco as separate
    ''' Strings; nothing requires them to differ or to be filled.
    ''' </summary>
    Public Property Codigo_Banco_Ref As String
    Public Property Codigo_Concepto_Movimiento As Integer
    Public Property Codigo_Documento As String
    Public Property Codigo_Moneda As String
    Public Property Cuenta_Banco As String
    Public Property Cuenta_Banco_Ref As String
    Public Property Descripcion As String
    Public Property Detalles As List(Of Movimiento_Cuenta_Banco_BE.DetalleBE)
    Public Property Documento As String
    Public Property Fecha As Date
    Public Property Fecha_Documento_Caja As Date
    ''' <summary>
    ''' Flag_Inicial, like Automatico, Anticipo_regularizacion and Ingreso_Egreso, is a String, so
    ''' any text is accepted.
    ''' </summary>
    Public Property Flag_Inicial As String
    Public Property IdAuditoria As Integer
    Public Property IdPersona As Integer
    Public Property IdProyecto As Integer
    Public Property Idtransaccion As Integer
    Public Property IdVoucher As Integer
    Public Property Importe As Decimal
    Public Property Ingreso_Egreso As String
    Public Property Movimiento As Integer
    Public Property Responsable As String
    Public Property Secuencia As Integer
    Public Property Tipo_Cambio As Decimal
    Public Property tipo_nc As Integer
    Public Property Tipo_Persona As Integer

    ''' <summary>
    ''' Line type; its IdPersona, Tipo_Persona and Codigo_Moneda are set separately from the
    ''' header's.
    ''' </summary>
    Public Class DetalleBE

        Public Property Analitico_Contable As String
        Public Property Centro_Costo As String
        Public Property Codigo_Concepto As Integer
        Public Property Codigo_Documento As String
        Public Property Codigo_Moneda As String
        Public Property Cuenta As String
        ''' <summary>
        ''' DH is a String taking any text; the class does not use it to sign Importe.
        ''' </summary>
        Public Property DH As String
        Public Property Documento As String
        Public Property Fecha_Emision As Date
        Public Property Fecha_Vence As Date
        Public Property Glosa As String
        Public Property IdAnexo As Integer
        Public Property IdPersona As Integer
        ''' <summary>
        ''' Importe, Importe_Dolares and Importe_Soles are independent Decimals. With Importe 100
        ''' and a header Tipo_Cambio of 3.5, Importe_Soles is not set to 350 here.
        ''' </summary>
        Public Property Importe As Decimal
        Public Property Importe_Dolares As Decimal
        Public Property Importe_Soles As Decimal
        Public Property Partida As String
        Public Property Secuencia As Integer
        Public Property Tipo_Persona As Integer
    End Class
End Class
