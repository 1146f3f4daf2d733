''' <summary>
''' Holds one product record with codes, flags and weights, six List properties typed with nested
''' classes of this type, and a single FichaTecnica object. Every list and FichaTecnica is Nothing
''' until assigned, so callers check or create them first. Flags are Strings, and Idproducto is a
''' String while Idlinea, Idsublinea and Idcategoria are Integers.
''' </summary>
Public Class Producto_BE

    Public Property Caracteristicas As List(Of Producto_BE.CaracteristicasBE)
    Public Property codigo_amarre As String
    Public Property Codigo_Barras As String
    Public Property Codigo_botella As String
    Public Property Codigo_caja As String
    Public Property Codigo_Categoria As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Linea As String
    ''' <summary>
    ''' Codigo_Linea and Idlinea, Codigo_SubLinea and Idsublinea, and Codigo_Categoria and
    ''' Idcategoria are separate pairs; nothing here keeps each pair in step.
    ''' </summary>
    Public Property Codigo_Marca As Integer
    Public Property Codigo_Padre As String
    Public Property Codigo_Producto As String
    Public Property Codigo_SubLinea As String
    Public Property Codigo_UniMed As String
    Public Property Coleccion As String
    Public Property Comision As Decimal
    Public Property Compras As List(Of Producto_BE.CompraBE)
    Public Property Factor As Decimal
    Public Property FichaTecnica As Producto_BE.FichaTecnicaBE
    Public Property flag_automatico As String
    Public Property flag_donacion As String
    Public Property flag_gratuita As String
    Public Property flag_icbper As String
    Public Property Flag_Inafecto As String
    Public Property Flag_maquinaria As String
    Public Property Flag_No_Kardex As String
    Public Property Flag_Padre As String
    Public Property Flag_Percepcion As String
    Public Property Flag_planificacion As String
    Public Property flag_requiere_lote As String
    Public Property Flag_retornable As String
    Public Property Flag_Solo_Padre As String
    Public Property Hijos As List(Of Producto_BE.HijosBE)
    Public Property IdAuditoria As Integer
    Public Property Idcategoria As Integer
    ''' <summary>
    ''' Idgrupo is a Long, the only 64-bit id here, so converting it to an Integer overflows above
    ''' 2147483647.
    ''' </summary>
    Public Property Idgrupo As Long
    Public Property Idlinea As Integer
    Public Property Idpersona As Integer
    Public Property Idproducto As String
    Public Property Idsublinea As Integer
    Public Property listaImagenes As List(Of Producto_BE.GaleriaBE)
    Public Property ListaPrecios As List(Of Producto_BE.ListaPreciosBE)
    Public Property nombre_producto As String
    ''' <summary>
    ''' peso_bruto and peso_neto are independent Decimals; nothing here requires peso_neto to stay
    ''' at or below peso_bruto.
    ''' </summary>
    Public Property peso_bruto As Decimal
    Public Property peso_neto As Decimal
    Public Property Producto As String
    Public Property Producto2 As String
    Public Property Receta As List(Of Producto_BE.RecetaBE)
    ''' <summary>
    ''' secuencia is a String and Secuencia_Producto an Integer; they are separate values.
    ''' </summary>
    Public Property secuencia As String
    Public Property Secuencia_Producto As Integer
    Public Property Tipo_Producto As Integer
    Public Property Tolerancia_ingreso As Decimal

    Public Class CaracteristicasBE

        Public Property Iditem As Integer
    End Class

    Public Class CompraBE

        Public Property Codigo_Compra As String
    End Class

    Public Class FichaTecnicaBE

        Public Property Ancho As String
        Public Property Codigo_generico As String
        Public Property Codigo_insumos_linea_proveedor As String
        Public Property Densidad As String
        Public Property Observacion As String
        Public Property Rendimiento As String
        Public Property Tubular_abierta As String
    End Class

    ''' <summary>
    ''' imagen holds a Byte array reference, so assigning it shares the same array, and later
    ''' changes to the array show through every holder.
    ''' </summary>
    Public Class GaleriaBE

        Public Property imagen As Byte()
    End Class

    ''' <summary>
    ''' Colores and Tallas are free Strings kept beside the Integer ids Iditem_color and
    ''' Iditem_talla; nothing keeps them consistent.
    ''' </summary>
    Public Class HijosBE

        Public Property Codigo_hijo As String
        Public Property Colores As String
        Public Property Descripcion As String
        Public Property Iditem_color As Integer
        Public Property Iditem_talla As Integer
        Public Property Tallas As String
    End Class

    Public Class ListaPreciosBE

        Public Property Descuento As Decimal
        Public Property Idlista As Integer
        Public Property Idprecio As Integer
        Public Property Precio As Decimal
    End Class

    ''' <summary>
    ''' Each row gives a codigo_producto with a Decimal cantidad in codigo_unimed, so fractional
    ''' quantities such as 0.25 are kept exactly.
    ''' </summary>
    Public Class RecetaBE

        Public Property cantidad As Decimal
        Public Property codigo_producto As String
        Public Property codigo_unimed As String
    End Class
End Class
