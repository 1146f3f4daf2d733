''' <summary>
''' Holds one PRODUCCION header with a DETALLES list of DetalleBE rows and a Servicios list of
''' DetalleOS rows, and both lists are Nothing until assigned. Costs appear as a base value plus _MN
''' and _ME variants that are set independently, because nothing here applies TIPO_CAMBIO to derive
''' one from another. Audit data comes as USUARIO_, MAQUINA_ and FECHA_ groups for creation, update,
''' close and reversal.
''' </summary>
Public Class Produccion_BE

    Public Property ANIO As Integer
    Public Property Auxiliar As String
    Public Property CODIGO_AUXILIAR As String
    Public Property CODIGO_EMPRESA As String
    Public Property CODIGO_ESTADO As String
    Public Property CODIGO_MARCA As String
    Public Property CODIGO_PLANTA As String
    Public Property CODIGO_PRODUCCION As String
    Public Property CODIGO_TIPO_PRODUCCION As String
    Public Property COSTO_DIRECTO As Decimal
    Public Property COSTO_DIRECTO_ME As Decimal
    Public Property COSTO_DIRECTO_MN As Decimal
    Public Property COSTO_INDIRECTO As Decimal
    Public Property COSTO_INDIRECTO_ME As Decimal
    Public Property COSTO_INDIRECTO_MN As Decimal
    Public Property DETALLES As List(Of Produccion_BE.DetalleBE)
    ''' <summary>
    ''' Only FECHA_INICIO and FECHA_CIERRE are Date; the other FECHA_ properties and
    ''' Fecha_Inicio_Fase are Strings, so they need parsing before date arithmetic.
    ''' </summary>
    Public Property FECHA_ACTUALIZA As String
    Public Property FECHA_CIERRE As Date
    Public Property FECHA_CIERRE_USER As String
    Public Property FECHA_CREACION As String
    Public Property FECHA_EXTORNO As String
    Public Property FECHA_INICIO As Date
    Public Property Fecha_Inicio_Fase As String
    Public Property FECHA_TERMINO_PROYECTADO As String
    Public Property FLAG_GASTOFABRIL As String
    Public Property GASTOS_MENSUALES_ME As Decimal
    Public Property GASTOS_MENSUALES_MN As Decimal
    Public Property GLOSA As String
    Public Property IDAUDITORIA As Integer
    Public Property IDEMPRESA As Integer
    Public Property IdFase As Integer
    Public Property IDOT As Integer
    Public Property IDPERSONA As Integer
    Public Property IMPRESION As String
    Public Property MAQUINA_ACTUALIZA As String
    Public Property MAQUINA_CIERRE As String
    Public Property MAQUINA_CREACION As String
    Public Property MAQUINA_EXTORNO As String
    ''' <summary>
    ''' NUMERO_LOTES is a String, so a value such as "5" must be parsed before arithmetic.
    ''' </summary>
    Public Property NUMERO_LOTES As String
    Public Property OBS As String
    Public Property ORDEN As Integer
    Public Property PRODUCCION As String
    Public Property Servicios As List(Of Produccion_BE.DetalleOS)
    Public Property TIPO_AUXILIAR As String
    Public Property TIPO_CAMBIO As Decimal
    Public Property USUARIO_ACTUALIZA As String
    Public Property USUARIO_CIERRE As String
    Public Property USUARIO_CREACION As String
    Public Property USUARIO_EXTORNO As String

    Public Class DetalleBE

        Public Property CODIGO_PRODUCTO As String
        Public Property PRODUCCION As String
    End Class

    ''' <summary>
    ''' Each DetalleOS row carries its own fecha and tipo_Cambio, separate from the header's
    ''' TIPO_CAMBIO; idorden is a String.
    ''' </summary>
    Public Class DetalleOS

        Public Property cantidad As Decimal
        Public Property codigo_producto As String
        Public Property fecha As Date
        Public Property idorden As String
        Public Property precio_unitario As Decimal
        Public Property tipo_Cambio As Decimal
    End Class
End Class
