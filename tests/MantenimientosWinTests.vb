Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports Mantenimientos.Win
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessLogic
Imports Xunit

<Collection("Programa")>
Public Class MantenimientosWinTests

    ''' <summary>
    ''' Job 7: a sale of the local store not yet queued becomes one pending QUEUE_MQ row of
    ''' venta_asincrona_slx, and a second run does not queue it again.
    ''' </summary>
    <Fact>
    Public Sub ColasVentasLocal_EncolaUnaVezLasVentasNoEncoladas()
        ' SqlServerStandIn.Iniciar must run before General.Conexion is read and before any SQL, so
        ' that the connection string resolves to a reachable database.
        SqlServerStandIn.Iniciar()
        Dim cn As String = General.Conexion("ASINCRONO")
        ' A random number in 100000–999998 keeps this sale's document number apart from rows left
        ' by other runs, because every lookup below filters on it.
        Dim numero As Integer = New Random().Next(100000, 999999)
        ' FLAG_GENERACION_COLAS starts as 'NO' so the service sees the sale as not yet queued;
        ' after a run the test expects 'OK'.
        Ejecutar(cn, "INSERT INTO CABECERA_DOCUMENTO (idempresa,fecha_documento,codigo_documento,numero_serie,numero_documento,idsucursal,identidad,idpersona,codigo_estado,FLAG_GENERACION_COLAS) " &
                     "VALUES (1,GETDATE(),'002',1,@numero,1,'12345678',0,'03','NO')", numero)
        ' The header's generated IDTRANSACCION is the key that QUEUE_MQ stores in IDORDER, so the
        ' checks below search by it rather than by the document number.
        Dim idTransaccion As Integer = Ejecutar(cn, "SELECT IDTRANSACCION FROM CABECERA_DOCUMENTO WHERE numero_documento=@numero", numero)

        Dim BLAsincrono As New DocumentoVentaAsincrono_BL
        ' The service receives the lister and serializer as delegates; MaxJsonLength is raised
        ' well above the serializer's default so a large sale does not fail to serialize.
        Dim servicio As New ColasVentasLocal(cn, "", "CAJA01",
                                             Function(id) BLAsincrono.ListarVentasLocalesDetalladas(id),
                                             Function(be) New JavaScriptSerializer With {.MaxJsonLength = 500000000}.Serialize(be))
        servicio.Iniciar()
        ' The second call must find the flag already set and add no second queue row.
        servicio.Iniciar()

        Assert.Equal(1, CInt(Ejecutar(cn, "SELECT COUNT(*) FROM QUEUE_MQ WHERE [queue]='venta_asincrona_slx' AND validado='NO' AND IDORDER=@numero", idTransaccion)))
        Dim txt As String = Ejecutar(cn, "SELECT txt FROM QUEUE_MQ WHERE [queue]='venta_asincrona_slx' AND IDORDER=@numero", idTransaccion)
        ' The queued text must deserialize back into a DocumentoVentaAsincrono_BE that carries
        ' this sale's number.
        Assert.Equal(numero, CInt(New JavaScriptSerializer().Deserialize(Of DocumentoVentaAsincrono_BE)(txt).Numero_Documento))
        Assert.Equal("OK", CStr(Ejecutar(cn, "SELECT FLAG_GENERACION_COLAS FROM CABECERA_DOCUMENTO WHERE IDTRANSACCION=@numero", idTransaccion)))
    End Sub

    Private Shared Function Ejecutar(ByVal cn As String, ByVal sql As String, ByVal numero As Integer) As Object
        Using conexion As New SqlConnection(cn)
            conexion.Open()
            Using cmd As New SqlCommand(sql, conexion)
                cmd.Parameters.AddWithValue("@numero", numero)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

End Class
