''' <summary>
''' Describes preferential discounts for one idpersona at three levels: a header porc_descuento, a
''' percentage per codigo_marca, and a percentage per codigo_marca plus idcategoria, together with
''' an item list that holds only ids. None of the three lists has an initializer, so each is Nothing
''' until a caller assigns one.
''' </summary>
Public Class DescuentosPreferenciales_BE

    Public Property codigo_estado As String
    Public Property flag_por_tienda As String
    Public Property idauditoria As Integer
    Public Property idpersona As Integer
    Public Property marca_categoria As List(Of DescuentosPreferenciales_BE.MarcaCategoriaBE)
    Public Property marca_categoria_item As List(Of DescuentosPreferenciales_BE.MarcasCategoriaItemBE)
    Public Property marcas As List(Of DescuentosPreferenciales_BE.MarcasBE)
    Public Property porc_descuento As Decimal

    Public Class MarcaCategoriaBE

        Public Property codigo_marca As String
        Public Property idcategoria As Integer
        Public Property porc_descuento As Decimal
    End Class

    Public Class MarcasBE

        Public Property codigo_marca As String
        Public Property porc_descuento As Decimal
    End Class

    Public Class MarcasCategoriaItemBE

        ''' <summary>
        ''' Holds only Integer keys and no percentage, unlike the two sibling classes.
        ''' </summary>
        Public Property IDCARACTERISTICA As Integer
        Public Property IDITEM As Integer
    End Class
End Class
