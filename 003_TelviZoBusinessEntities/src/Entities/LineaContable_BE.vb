''' <summary>
''' Holds a header with a detalles list of DetalleBE rows; each row names accounts as Strings next
''' to an Integer idplancontable.
''' </summary>
Public Class LineaContable_BE

    Public Property abreviado As String
    Public Property codigo_estado As String
    Public Property codigo_tributario As String
    Public Property descripcion As String
    ''' <summary>
    ''' Nothing until assigned; callers must create the List before adding rows.
    ''' </summary>
    Public Property detalles As List(Of LineaContable_BE.DetalleBE)
    Public Property flag_contable As String
    Public Property flag_predeterminado As String
    Public Property flag_requiere_proveedor As String
    Public Property idauditoria As Integer
    Public Property tipo_producto As String

    ''' <summary>
    ''' The eight cuenta_ fields are independent Strings, with no check that any is filled or well
    ''' formed.
    ''' </summary>
    Public Class DetalleBE

        Public Property cuenta_activo As String
        Public Property cuenta_compra As String
        Public Property cuenta_consumo As String
        Public Property cuenta_costo As String
        Public Property cuenta_dscto As String
        Public Property cuenta_dvta As String
        Public Property cuenta_gasto As String
        Public Property cuenta_vta As String
        Public Property idplancontable As Integer
    End Class
End Class
