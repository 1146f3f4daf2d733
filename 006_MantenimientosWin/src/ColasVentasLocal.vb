Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessLogic

''' <summary>
''' Turns the local sales not yet queued into pending rows of QUEUE_MQ, the queue that the timer of
''' the point-of-sale window posts to the central API. Each sale is flagged once its row is written,
''' so it is queued only once.
''' </summary>
Public Class ColasVentasLocal

    Private Const COLA_VENTAS As String = "venta_asincrona_slx"

    Private ReadOnly conexion As String
    Private ReadOnly prefijoColas As String
    Private ReadOnly maquina As String
    Private ReadOnly obtenerVenta As Func(Of Integer, DocumentoVentaAsincrono_BE)
    Private ReadOnly serializar As Func(Of DocumentoVentaAsincrono_BE, String)
    Private ReadOnly BLAsincrono As New DocumentoVentaAsincrono_BL

    Public Sub New(ByVal conexion As String, ByVal prefijoColas As String, ByVal maquina As String,
                   ByVal obtenerVenta As Func(Of Integer, DocumentoVentaAsincrono_BE),
                   ByVal serializar As Func(Of DocumentoVentaAsincrono_BE, String))
        Me.conexion = conexion
        Me.prefijoColas = prefijoColas
        Me.maquina = maquina
        Me.obtenerVenta = obtenerVenta
        Me.serializar = serializar
    End Sub

    ''' <summary>
    ''' A failure stops the run; the sales already written keep their flag and the failed one is
    ''' picked up on a later run.
    ''' </summary>
    Public Sub Iniciar()
        Dim dt As DataTable = BLAsincrono.ListarVentasCabecera()

        For Each dr As DataRow In dt.Rows
            Dim idTransaccion As Integer = CInt(dr("IDTRANSACCION"))
            Dim BEAsincrono As DocumentoVentaAsincrono_BE = obtenerVenta(idTransaccion)
            Dim txt As String = serializar(BEAsincrono)

            GrabarColaPendiente(idTransaccion, BEAsincrono, txt)
            BLAsincrono.ActualizaFlagGeneracionCola(idTransaccion)
        Next
    End Sub

    Private Sub GrabarColaPendiente(ByVal idTransaccion As Integer, ByVal BE As DocumentoVentaAsincrono_BE, ByVal txt As String)
        Dim cola As String = COLA_VENTAS & prefijoColas
        ' The sender reads idqueue, IDORDER and fecha as numbers and a date, so none may be NULL;
        ' idqueue and group take 1, the values the guide sender posts.
        Dim sql As String = "INSERT INTO QUEUE_MQ ([queue],idqueue,idmessage,IDORDER,[group],fecha,destination,txt,idpersona,MAQUINA,IDHASH,validado) " &
                            "VALUES (@queue,1,@idmessage,@IDORDER,'1',@fecha,@destination,@txt,@idpersona,@MAQUINA,@IDHASH,'NO')"

        Using cn As New SqlConnection(conexion)
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@queue", cola)
                cmd.Parameters.AddWithValue("@idmessage", CStr(BE.idSucursal))
                cmd.Parameters.AddWithValue("@IDORDER", idTransaccion)
                cmd.Parameters.AddWithValue("@fecha", DateTime.Now)
                cmd.Parameters.AddWithValue("@destination", If(BE.Identidad, ""))
                cmd.Parameters.AddWithValue("@txt", txt)
                cmd.Parameters.AddWithValue("@idpersona", BE.Idpersona)
                cmd.Parameters.AddWithValue("@MAQUINA", If(maquina, ""))
                cmd.Parameters.AddWithValue("@IDHASH", Hash(maquina & "-" & cola & "-" & idTransaccion & "-" & txt))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Shared Function Hash(ByVal texto As String) As String
        Using md5 As MD5 = MD5.Create()
            Return BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(texto))).Replace("-", "")
        End Using
    End Function

End Class
