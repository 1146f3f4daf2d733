''' <summary>
''' Wide record of thirty-four properties with four nested types. Only MarcasPorLocalBE is reachable
''' from the outer class, through the marcas list. That list is Nothing until a caller assigns it,
''' so a new instance has no list to add to. CategoriasBE, LineasBE and TemporadasBE stand alone and
''' share Integer CodigoMarca, IdItem and IdLocal keys. LineasBE adds IdLinea, a text
''' OutlineMaxLinea and a Decimal SafetyStock. The outer Codigo_Marca is a String while the nested
''' brand codes are Integer, so matching them needs a conversion. Spellings also differ:
''' codigo_marca, CodigoMarca and Codigo_Marca. The flag fields are all strings.
''' </summary>
Public Class ReposicionesLocal_BE

    Public Property Abreviado As String
    Public Property Almacen As String
    Public Property Codigo As String
    Public Property Codigo_Marca As String
    Public Property Cubicaje As Integer
    Public Property Curva_Maxima As Integer
    Public Property Curva_Minima As Integer
    Public Property Empresa As String
    Public Property flag_CD As String
    Public Property Flag_Corner As String
    Public Property Flag_Outlet As String
    Public Property flag_reposicion As String
    Public Property forma_venta As Integer
    Public Property IdAlmacen As Integer
    Public Property idcanal As Integer
    Public Property IdEmpresa As Integer
    Public Property IdLocal As Integer
    Public Property IdPersona As Integer
    Public Property idpersona_comprador As Integer
    Public Property idpersona_supervisor As Integer
    Public Property IdSucursal As Integer
    Public Property lead_time As Integer
    Public Property listaprecio As String
    Public Property Local As String
    Public Property marca As String
    Public Property marcas As List(Of ReposicionesLocal_BE.MarcasPorLocalBE)
    Public Property metros_cuadrados As Decimal
    Public Property order_cycle As String
    Public Property Persona As String
    Public Property Prioridad As String
    Public Property RolDespacho As String
    Public Property RolPedido As String
    Public Property Sucursal As String
    Public Property ubicacion As String

    Public Class CategoriasBE

        Public Property CodigoMarca As Integer
        Public Property IdCategoria As Integer
        Public Property IdItem As Integer
        Public Property IdLocal As Integer
    End Class

    Public Class LineasBE

        Public Property CodigoMarca As Integer
        Public Property IdCategoria As Integer
        Public Property IdItem As Integer
        Public Property IdLinea As Integer
        Public Property IdLocal As Integer
        Public Property OutlineMaxLinea As String
        Public Property SafetyStock As Decimal
    End Class

    Public Class MarcasPorLocalBE

        Public Property codigo_marca As Integer
    End Class

    Public Class TemporadasBE

        Public Property CodigoMarca As Integer
        Public Property IdItem As Integer
        Public Property IdLocal As Integer
    End Class
End Class
