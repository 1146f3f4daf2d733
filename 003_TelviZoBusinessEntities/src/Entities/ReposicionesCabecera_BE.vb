''' <summary>
''' Header record of twenty-five properties with a nested DetalleBE line type. The detalle list is
''' not created here and is Nothing until a caller assigns one, so adding lines to a new instance
''' needs a list first. Each DetalleBE repeats IdReposicion, but nothing keeps it equal to the
''' header's IdReposicion. Whoever fills the lines must set it. NroItem is a String, while the
''' header's other identifiers are Integers.
''' </summary>
Public Class ReposicionesCabecera_BE

    Public Property Codigo_Estado As String
    Public Property detalle As List(Of ReposicionesCabecera_BE.DetalleBE)
    Public Property Fecha_Creacion As Date
    Public Property Fecha_Emision As Date
    Public Property Fecha_Vence As Date
    Public Property Flag_Automatico As String
    Public Property Glosa As String
    Public Property IdAlmacen_Destino As Integer
    Public Property IdAlmacen_Origen As Integer
    Public Property IdAuditoria As Integer
    Public Property IdEmpresa As Integer
    Public Property IdInterface As Integer
    Public Property IdKardex_Origen As Integer
    Public Property IdLocal As Integer
    Public Property IdPedido As Integer
    Public Property IdReposicion As Integer
    Public Property idreposicion_origen As Integer
    Public Property IdRequerimiento As Integer
    Public Property IdTipo As Integer
    Public Property Local As String
    Public Property NroItem As String
    Public Property Secuencia As Integer
    Public Property Ubigeo_Dinet As String
    Public Property Usuario_Creacion As String
    Public Property Usuario_Maquina As String

    Public Class DetalleBE

        Public Property Cantidad_Entregada As Decimal
        Public Property Codigo_Producto As String
        Public Property IdReposicion As Integer
    End Class
End Class
