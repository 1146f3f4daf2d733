''' <summary>
''' Holds a header with a detalles list of DetalleBE lines, each a product with cantidad,
''' costo_unitario and unimed. No member runs code, so no cost is totalled. The detalles list is
''' Nothing until assigned.
''' </summary>
Public Class OrdenDesarrollo_BE

    Public Property ANCHO_TELA As Decimal
    Public Property codigo As String
    Public Property codigo_estado As String
    ''' <summary>
    ''' CODIGO_MARCA is a String here but an Integer in Marca_BE, so matching the two needs a
    ''' conversion.
    ''' </summary>
    Public Property CODIGO_MARCA As String
    Public Property CODIGO_PATRONISTA As String
    Public Property CODIGO_TELA As String
    Public Property COMPOSICION As String
    Public Property descripcion As String
    Public Property detalles As List(Of OrdenDesarrollo_BE.DetalleBE)
    ''' <summary>
    ''' DIAS_FASE and FECHA_INICIO_FASE are stored separately. The class derives no end date from
    ''' them, so a start plus 10 days yields no stored end.
    ''' </summary>
    Public Property DIAS_FASE As Integer
    Public Property EMPAQUE As String
    Public Property FECHA_CREACION As Date
    Public Property FECHA_INICIO_FASE As Date
    Public Property IDAUDITOR As Integer
    Public Property idauditoria As Integer
    Public Property IDCOLECCION As Integer
    Public Property IDEMPRESA As Integer
    Public Property IdFase As Integer
    Public Property IDFOTO As Integer
    Public Property idod As Integer
    Public Property IDPERSONA As Integer
    Public Property Idresponsable As Integer
    Public Property PROCESO As String
    Public Property PROVEEDOR As String
    Public Property unidades As Integer
    Public Property USUARIO_CREACION As String

    ''' <summary>
    ''' Line type; no total field exists, so cantidad 3 at costo_unitario 2.50 gives 7.50 only if a
    ''' caller multiplies them.
    ''' </summary>
    Public Class DetalleBE

        Public Property cantidad As Decimal
        Public Property codigo_producto As String
        Public Property costo_unitario As Decimal
        Public Property descripcion As String
        Public Property idcategoria As Integer
        Public Property unimed As String
    End Class
End Class
