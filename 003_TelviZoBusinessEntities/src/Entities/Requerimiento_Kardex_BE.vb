''' <summary>
''' Header of thirty properties plus a nested DetalleBE line type. Detalles is Nothing until a
''' caller assigns a list. NroItems is a separate Integer, not computed from that list, so the
''' filler must keep the two in step. Origin and destination appear as paired almacen and local
''' identifiers. Numero_Serie and Numero_Documento are Integers, so any leading zeros are lost. Each
''' line keeps Cantidad as text but Cantidad_Atendida as Decimal, so comparing them needs parsing.
''' </summary>
Public Class Requerimiento_Kardex_BE

    Public Property Area_Trabajo As String
    Public Property Centro_Costo As String
    Public Property Codigo_Documento As String
    Public Property Codigo_Estado As String
    Public Property Detalles As List(Of Requerimiento_Kardex_BE.DetalleBE)
    Public Property Fecha_Entrega As Date
    Public Property Fecha_Requerimiento As Date
    Public Property Flag_Aprobado As String
    Public Property Flag_Recepcionado As String
    Public Property Flag_Rechazado As String
    Public Property IdAlmacen As Integer
    Public Property IdAlmacen_destino As Integer
    Public Property IdAlmacen_origen As Integer
    Public Property IdAuditoria As Integer
    Public Property Idinterface As Integer
    Public Property Idlocal_destino As Integer
    Public Property Idlocal_origen As Integer
    Public Property IdPersona As Integer
    Public Property IdPersona_cliente As Integer
    Public Property IdProveedor As Integer
    Public Property IdProyecto As Integer
    Public Property IdRequerimiento As Integer
    Public Property Idtipo_reposicion As Integer
    Public Property IdTipo_Transferencia As Integer
    Public Property Nombre_Solicitante As String
    Public Property NroItems As Integer
    Public Property Numero_Documento As Integer
    Public Property Numero_Serie As Integer
    Public Property Obs As String
    Public Property Tipo_Persona As Integer

    Public Class DetalleBE

        Public Property Cantidad As String
        Public Property Cantidad_Atendida As Decimal
        Public Property Codigo_Producto As String
        Public Property Idmaquinaria As Integer
        Public Property Partida As String
    End Class
End Class
