''' <summary>
''' Holds a header of scalar fields and a Detalles list of DetalleBE lines, each with quantity, unit
''' price, unit and sequence; the class runs no code.
''' </summary>
Public Class Kardex_POS_BE

    Public Property Alm_Pos As String
    Public Property Almacen As String
    Public Property Almacen_Pos As String
    Public Property Codigo_Almacen As String
    Public Property Codigo_Almacen_Transferencia As String
    Public Property Codigo_Auxiliar As Integer
    Public Property Codigo_Documento As String
    Public Property Codigo_Documento_Tranferencia As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Guia_Almacen As Integer
    Public Property Codigo_Inventario As Integer
    Public Property Codigo_Movimiento As String
    Public Property Codigo_Movimiento_Caja As String
    ''' <summary>
    ''' Nothing until a list is assigned. Each DetalleBE line has its own Codigo_Movimiento, which
    ''' nothing here keeps equal to the header's.
    ''' </summary>
    Public Property Detalles As List(Of Kardex_POS_BE.DetalleBE)
    Public Property Documento_Pos As String
    Public Property Fecha As Date
    Public Property Fecha_Pos As Date
    Public Property Glosa As String
    Public Property Id_Pos As Integer
    Public Property Nombre As String
    Public Property Numero_Documento As Integer
    ''' <summary>
    ''' Numero_Serie and Numero_Documento are Integers here, so a value such as "001" is held as 1.
    ''' </summary>
    Public Property Numero_Serie As Integer
    Public Property Sucursal_Pos As String
    Public Property Tipo_Mov_I_S As String

    Public Class DetalleBE

        Public Property Cantidad As Decimal
        Public Property Codigo_Movimiento As String
        Public Property Codigo_Producto As String
        Public Property Codigo_UniMed As String
        Public Property Precio_Unitario As Decimal
        Public Property Secuencia As Integer
    End Class
End Class
