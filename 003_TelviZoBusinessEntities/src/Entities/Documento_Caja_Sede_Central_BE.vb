''' <summary>
''' Holds a sales document in the shape used for central-office records: customer contact data,
''' header totals, a list of lines and a list of payments. Compared with Documento_Caja_BE, it names
''' tax and discount fields Importe_IGV, Porc_Impuesto and Porc_Descuento, and it adds creation
''' audit fields such as Maquina_Creacion. All members are auto-implemented with no validation. Both
''' lists are Nothing until the caller creates them.
''' </summary>
Public Class Documento_Caja_Sede_Central_BE

    Public Property Codigo_Auxiliar As String
    Public Property Codigo_Documento As String
    Public Property Codigo_Documento_Pos As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Moneda As String
    Public Property Codigo_Movimiento_Caja As Integer
    Public Property Codigo_Punto_Emision As String
    ''' <summary>
    ''' Integer here, as is Codigo_Transaccion_Origen, unlike the String Codigo_Transaccion of
    ''' Documento_Caja_BE.
    ''' </summary>
    Public Property Codigo_Transaccion As Integer
    Public Property Codigo_Transaccion_Origen As Integer
    Public Property Codigo_Vendedor As Integer
    Public Property Correo_Electronico As String
    Public Property Detalles As List(Of Documento_Caja_Sede_Central_BE.DetalleBE)
    Public Property Direccion As String
    Public Property Documento_Referencia As String
    Public Property Fecha_Creacion As Date
    Public Property Fecha_Documento As Date
    Public Property Flag_Pos_Manual As String
    Public Property Flag_Venta_Personal As String
    Public Property Glosa As String
    Public Property Identidad As String
    Public Property Importe_ACuenta As Decimal
    Public Property Importe_Descuento As Decimal
    Public Property Importe_IGV As Decimal
    Public Property Importe_Inafecto As Decimal
    Public Property Importe_SubTotal As Decimal
    Public Property Importe_Total As Decimal
    Public Property Maquina_Creacion As String
    Public Property Movimientos As List(Of Documento_Caja_Sede_Central_BE.MovimientoBE)
    Public Property Nombre As String
    Public Property Numero_Documento As Integer
    Public Property Numero_Serie As Integer
    Public Property Porc_Descuento As Decimal
    Public Property Porc_Impuesto As Decimal
    Public Property Saldo As Decimal
    Public Property Telefono As String
    Public Property Tipo_Auxiliar As String
    Public Property Tipo_Cambio As Decimal
    Public Property Usuario_Creacion As String

    ''' <summary>
    ''' Line item. Unlike Documento_Caja_BE.DetalleBE, it carries a warehouse, a unit of measure,
    ''' its own Codigo_Estado, a Secuencia position and per-line creation fields. Flag_Inafecto is a
    ''' String flag.
    ''' </summary>
    Public Class DetalleBE

        Public Property Cantidad As Decimal
        Public Property Cantidad_Regalo As Decimal
        Public Property Cantidad_Reporte As Decimal
        Public Property Codigo_Almacen As String
        Public Property Codigo_Estado As String
        Public Property Codigo_Producto As String
        Public Property Codigo_UniMed As String
        Public Property Codigo_Vendedor As Integer
        Public Property Descuento As Decimal
        Public Property Fecha_Creacion As Date
        Public Property Flag_Inafecto As String
        Public Property Importe_Impuesto As Decimal
        Public Property Importe_SubTotal As Decimal
        Public Property Importe_Total As Decimal
        Public Property Maquina_Creacion As String
        Public Property Porc_Descuento As Decimal
        Public Property Porc_Impuesto As Decimal
        Public Property Precio_Unitario As Decimal
        Public Property Secuencia As Integer
        Public Property Usuario_Creacion As String
    End Class

    ''' <summary>
    ''' Payment entry holding Importe plus separate Importe_MN and Importe_ME alongside a
    ''' Tipo_Cambio. Nothing in this class keeps those three amounts consistent with each other.
    ''' </summary>
    Public Class MovimientoBE

        Public Property Codigo_Forma_PagoVenta As String
        Public Property Codigo_Moneda As String
        Public Property Codigo_Movimiento_Caja_Ref As Integer
        Public Property Codigo_Transaccion_Ref As Integer
        Public Property Fecha As Date
        Public Property Glosa As String
        Public Property Importe As Decimal
        Public Property Importe_ME As Decimal
        Public Property Importe_MN As Decimal
        Public Property Tipo_Cambio As Decimal
    End Class
End Class
