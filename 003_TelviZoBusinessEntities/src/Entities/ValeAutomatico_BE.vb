''' <summary>
''' Carries scalar settings plus three lists of nested single-property classes: CategoriasBE holds
''' an integer id, MarcasBE a string code and TemporadasBE an integer id. Each list is Nothing until
''' assigned, so code must create it before calling Add, and an unfilled list reads Nothing rather
''' than empty. The four Date properties read Date.MinValue when unset.
''' </summary>
Public Class ValeAutomatico_BE

    Public Property abreviado As String
    Public Property cant_min_redencion As Decimal
    Public Property cant_min_siembra As Decimal
    Public Property categorias As List(Of ValeAutomatico_BE.CategoriasBE)
    Public Property codigo_estado As String
    Public Property descripcion As String
    Public Property fecha_caducidad_vale As Date
    Public Property fecha_emision_vale As Date
    Public Property fecha_fin As Date
    Public Property fecha_inicio As Date
    Public Property idauditoria As Integer
    Public Property idmotivo As Integer
    Public Property idvaleauto As Integer
    Public Property importe_consumo As Decimal
    Public Property importe_redencion As Decimal
    Public Property importe_vale As Decimal
    Public Property marcas As List(Of ValeAutomatico_BE.MarcasBE)
    Public Property temporadas As List(Of ValeAutomatico_BE.TemporadasBE)

    Public Class CategoriasBE

        Public Property idcategoria As Integer
    End Class

    Public Class MarcasBE

        Public Property codigo_marca As String
    End Class

    Public Class TemporadasBE

        Public Property idtemporada As Integer
    End Class
End Class
