''' <summary>
''' Holds one rule's scalar settings, eleven child lists and a parameters object. Unlike the other
''' entity types here, each list and PARAMETROS is created by an As New initializer. Every new
''' instance therefore starts with empty lists and a fresh MotorPromocionesParametros_BE, and
''' callers can Add at once. A caller can still set any of them to Nothing afterwards.
''' </summary>
Public Class MotorPromociones_BE

    Public Property CANTIDAD_COMPRA As Integer
    Public Property CANTIDAD_MINIMA_UNIDADES As Integer
    Public Property CANTIDAD_PAGO As Integer
    ''' <summary>
    ''' CANTIDAD_TICKET and CANTIDAD_TICKET_MAXIMO also appear in each GLOBALMAXIMO entry; the two
    ''' sets are stored independently.
    ''' </summary>
    Public Property CANTIDAD_TICKET As Integer
    Public Property CANTIDAD_TICKET_MAXIMO As Integer
    Public Property CARACTERISTICAS As New List(Of MotorPromocionesParametrosCaracteristicas_BE)
    Public Property CATEGORIASLINEAS As New List(Of MotorPromocionesCategoriasLineas_BE)
    Public Property CATEGORIASLINEAS2 As New List(Of MotorPromocionesCategoriasLineas2_BE)
    Public Property CODIGO_ESTADO As String
    Public Property COMBO As New List(Of MotorPromocionesCombo_BE)
    Public Property CONVENIO As New List(Of MotorPromocionesConvenio_BE)
    Public Property DESCRIPCION As String
    Public Property DNI As New List(Of MotorPromocionesDNI_BE)
    ''' <summary>
    ''' FECHA_INICIO and FECHA_FIN are not compared here; an unset one reads as Date.MinValue.
    ''' </summary>
    Public Property FECHA_FIN As Date
    Public Property FECHA_INICIO As Date
    Public Property GLOBALMAXIMO As New List(Of MotorPromocionesGlobalCantidadTicket_BE)
    Public Property GLOSA As String
    Public Property IDAUDITORIA As Integer
    Public Property IDMOTOR As Integer
    ''' <summary>
    ''' IDMOTOR2 is a separate Integer from IDMOTOR, and nothing here relates them.
    ''' </summary>
    Public Property IDMOTOR2 As Integer
    Public Property IDTIPO_PROMOCION As Integer
    Public Property MANUALES As New List(Of MotorPromocionesManuales_BE)
    Public Property MARCAS As New List(Of MotorPromocionesMarcas_BE)
    Public Property ONOMASTICO_CANTIDAD_ITEMS_MAXIMO As Integer
    Public Property PARAMETROS As New MotorPromocionesParametros_BE
    Public Property PORC_DESCUENTO_MINIMO As Decimal
    Public Property PRECIO_OFERTA As Decimal
    Public Property PRODUCTO As New List(Of MotorPromocionesProductos_BE)
    Public Property PRODUCTO2 As New List(Of MotorPromocionesProductos2_BE)
    Public Property TIPO_PROMOCION As String
End Class
