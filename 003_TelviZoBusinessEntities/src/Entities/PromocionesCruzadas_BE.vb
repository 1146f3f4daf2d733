''' <summary>
''' Holds one idpromocion_cruzada record with two date ranges (fecha_inicio to fecha_fin and
''' vigencia_inicio to vigencia_fin), amounts and percentages, and lists of CategoriasBE and
''' SucursalesBE that are Nothing until assigned. Nothing here checks that a start date comes before
''' its end or relates the two ranges.
''' </summary>
Public Class PromocionesCruzadas_BE

    Public Property categorias As List(Of PromocionesCruzadas_BE.CategoriasBE)
    Public Property cliente_opciones As String
    Public Property condiciones As String
    Public Property Consumo_Actual As String
    Public Property Fecha_Compra As Date
    Public Property fecha_fin As Date
    Public Property fecha_inicio As Date
    Public Property flag_entre_empresas As String
    Public Property flag_genera_vale As String
    Public Property flag_stock_max As String
    Public Property idmotivo_vale As Integer
    Public Property idPersona As Integer
    Public Property idpromocion_cruzada As Integer
    Public Property idSucursal As Integer
    Public Property idTransaccion As Integer
    Public Property Importe As Decimal
    Public Property importe_minimo As Decimal
    Public Property importe_vale As Decimal
    Public Property nom_promocion As String
    Public Property porc_vale As Decimal
    ''' <summary>
    ''' stock_max and the consumo_actual values exist both on the header and on each SucursalesBE
    ''' row, and the two levels are set independently.
    ''' </summary>
    Public Property stock_max As Decimal
    Public Property sucursales As List(Of PromocionesCruzadas_BE.SucursalesBE)
    Public Property titulo As String
    Public Property vigencia_fin As Date
    Public Property vigencia_inicio As Date

    Public Class CategoriasBE

        Public Property idcategoria As Integer
    End Class

    Public Class SucursalesBE

        Public Property consumo_actual As String
        Public Property idsucursal As Integer
        Public Property stock_max As Decimal
    End Class
End Class
