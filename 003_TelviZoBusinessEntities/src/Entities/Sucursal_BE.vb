''' <summary>
''' Wide record of thirty-three properties with mixed casing, plus two nested types that no outer
''' property references. codigo_punto_emision is an Integer here, while Serie_Documento_POS_BE keeps
''' Codigo_Punto_Emision as text, so copying between them needs conversion. LATITUD_Y and LONGITUD_X
''' are strings and must be parsed before any numeric use. The flag fields are strings.
''' Sucursales_Ubicacion_BE holds idDepartamento, idDistrito, idPais and idprovincias as text, but
''' idcentro_comercial, idoperador and idZona as Integers. SucursalesTipo_BE holds a single text
''' flag.
''' </summary>
Public Class Sucursal_BE

    Public Property abreviado As String
    Public Property centro_costo As String
    Public Property codigo_anexo As String
    Public Property codigo_estado As String
    Public Property codigo_marca As Integer
    Public Property codigo_punto_emision As Integer
    Public Property direccion1 As String
    Public Property direccion2 As String
    Public Property FECHA_INICIO As Date
    Public Property FLAG_CONSIGNACION As String
    Public Property FLAG_DOC_ASINCRONO As String
    Public Property flag_factura_electronica As String
    Public Property flag_filtro_marca As String
    Public Property flag_matricial As String
    Public Property giro_rubro As String
    Public Property idalmacen As Integer
    Public Property IDALMACEN_CONSIGNACION As Integer
    Public Property idauditoria As Integer
    Public Property idcanal As Integer
    Public Property idempresa As Integer
    Public Property idlista As Integer
    Public Property idprecio As Integer
    Public Property idsucursal As Integer
    Public Property idtipo_sucursal As Integer
    Public Property LATITUD_Y As String
    Public Property LONGITUD_X As String
    Public Property METROS_CUADRADOS As Decimal
    Public Property nombre_tienda As String
    Public Property puerto_ticketera As String
    Public Property sucursal As String
    Public Property telefono As String
    Public Property tipo_negocio As String
    Public Property tipo_sucursal As Integer

    Public Class Sucursales_Ubicacion_BE

        Public Property codigo As String
        Public Property flag_centro_comercial As String
        Public Property idcentro_comercial As Integer
        Public Property idDepartamento As String
        Public Property idDistrito As String
        Public Property idoperador As Integer
        Public Property idPais As String
        Public Property idprovincias As String
        Public Property idZona As Integer
        Public Property ubigeo As String
    End Class

    Public Class SucursalesTipo_BE

        Public Property flag_predomina_zona As String
    End Class
End Class
