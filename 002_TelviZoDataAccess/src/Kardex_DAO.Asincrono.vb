Imports System.Data.SqlClient
Imports System.Configuration
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class Kardex_DAO

    ''' <summary>
    ''' Nuevo_POS for a sale received through the asynchronous queue: each header of
    ''' BE.CabeceraKardex is posted with the lines of BE.DetalleKardex inside the caller's
    ''' transaction, the lines keeping their own cost, manual-cost flag and person. Returns the
    ''' idkardex of the last header, or 0 after rolling back when a step affects fewer rows.
    ''' </summary>
    Public Shared Function Nuevo_POS_Asincrono(ByVal BE As DocumentoVentaAsincrono_BE, ByVal IdTransaccion As Integer, ByVal transaction As DbTransaction) As Integer
        Dim db As New SqlDatabase(General.Conexion())
        Dim oDbCommand As DbCommand
        Dim n_lin As Integer = 0
        Try
            For Each cab As DocumentoVentaAsincrono_BE.CabeceraKardexBE In BE.CabeceraKardex
                ' A company id of 0 on the header is replaced by the idempresa app setting, so the
                ' same value is used for numbering and for the insert.
                Dim idempresa As Object = IIf(cab.idempresa = 0, ConfigurationManager.AppSettings("idempresa"), cab.idempresa)

                ' Exits (008) and entries (007) are numbered per warehouse, document and company.
                oDbCommand = db.GetSqlStringCommand("SELECT ISNULL(MAX(numero_documento),0)+1 FROM cabecera_kardex WITH (updlock, holdlock) " &
                                                    "WHERE idalmacen=@idalmacen AND codigo_documento=@codigo_documento AND idempresa=@idempresa")
                AgregarParametro(oDbCommand, "@idalmacen", cab.IdAlmacen)
                AgregarParametro(oDbCommand, "@codigo_documento", cab.Codigo_Documento)
                AgregarParametro(oDbCommand, "@idempresa", idempresa)
                oDbCommand.CommandTimeout = 100000000
                ' The next number is the highest existing one plus 1, for example 120 gives 121,
                ' and an empty set gives 1. The updlock and holdlock hints keep the read range
                ' locked until the caller's transaction ends, so concurrent posts for the same
                ' warehouse, document and company wait instead of reading the same maximum.
                Dim Numero_documento As Integer = db.ExecuteScalar(oDbCommand, transaction)

                ' The header is always written with status '10', flag_pos 'S' and idauditoria 0,
                ' and the creation date comes from the server clock.
                oDbCommand = db.GetSqlStringCommand("INSERT INTO cabecera_kardex " &
                    "(codigo_documento,numero_serie,numero_documento,fecha,tipo_cambio_almacen,tipo_persona,idpersona,nombre,codigo_estado," &
                    "codigo_moneda,flag_pos,idmovimiento,idauditoria,idempresa,idalmacen,idalmacen_destino,idtransaccion,fecha_creacion,usuario_creacion,maquina_creacion,flag_consignacion,glosa) " &
                    "VALUES (@codigo_documento,@numero_serie,@numero_documento,@fecha,@tipo_cambio_almacen,@tipo_persona,@idpersona,@nombre,'10'," &
                    "@codigo_moneda,'S',@idmovimiento,0,@idempresa,@idalmacen,@idalmacen_destino,@idtransaccion,GETDATE(),@usuario_creacion,@maquina_creacion,@flag_consignacion,@glosa)")
                AgregarParametro(oDbCommand, "@codigo_documento", cab.Codigo_Documento)
                AgregarParametro(oDbCommand, "@numero_serie", cab.Numero_Serie)
                AgregarParametro(oDbCommand, "@numero_documento", Numero_documento)
                AgregarParametro(oDbCommand, "@fecha", Definiciones.MiFecha(cab.Fecha.Date))
                AgregarParametro(oDbCommand, "@tipo_cambio_almacen", cab.Tipo_Cambio_Almacen)
                ' Zero values for tipo_persona, idpersona, idalmacen_destino and IdTransaccion are
                ' stored as NULL rather than 0.
                AgregarParametro(oDbCommand, "@tipo_persona", IIf(cab.Tipo_Persona = 0, DBNull.Value, cab.Tipo_Persona))
                AgregarParametro(oDbCommand, "@idpersona", IIf(cab.IdPersona = 0, DBNull.Value, cab.IdPersona))
                AgregarParametro(oDbCommand, "@nombre", cab.Nombre)
                AgregarParametro(oDbCommand, "@codigo_moneda", cab.Codigo_Moneda)
                AgregarParametro(oDbCommand, "@idmovimiento", cab.IdMovimiento)
                AgregarParametro(oDbCommand, "@idempresa", idempresa)
                AgregarParametro(oDbCommand, "@idalmacen", cab.IdAlmacen)
                AgregarParametro(oDbCommand, "@idalmacen_destino", IIf(cab.Idalmacen_destino = 0, DBNull.Value, cab.Idalmacen_destino))
                AgregarParametro(oDbCommand, "@idtransaccion", IIf(IdTransaccion = 0, DBNull.Value, IdTransaccion))
                AgregarParametro(oDbCommand, "@usuario_creacion", ConfigurationManager.AppSettings("usuario_id"))
                AgregarParametro(oDbCommand, "@maquina_creacion", Definiciones.Maquina)
                AgregarParametro(oDbCommand, "@flag_consignacion", IIf(cab.Flag_consignacion = "", "N", cab.Flag_consignacion))
                AgregarParametro(oDbCommand, "@glosa", cab.Glosa)
                oDbCommand.CommandTimeout = 100000000
                ' On failure the caller's transaction is rolled back here and 0 is returned, so
                ' the caller receives a finished transaction and must not commit it.
                If db.ExecuteNonQuery(oDbCommand, transaction) < 1 Then
                    transaction.Rollback()
                    Return 0
                End If

                ' The identity generated in this session is taken as the new header's idkardex. It
                ' is both the id that the detail rows point to and the value this method returns.
                oDbCommand = db.GetSqlStringCommand("SELECT @@IDENTITY")
                oDbCommand.CommandTimeout = 100000000
                n_lin = db.ExecuteScalar(oDbCommand, transaction)

                Dim n_det As Integer = 0
                Dim strSqlDetalle As String = ""
                ' One command collects numbered parameters for every line, building a single
                ' multi-row VALUES insert. For example, two lines give
                ' "(@secuencia1,…),(@secuencia2,…)". Each line adds 10 parameters and 5 shared
                ' ones are added later, so the total is 10 × lines + 5, which must stay within SQL
                ' Server's limit of 2,100 per command.
                oDbCommand = db.GetSqlStringCommand("")
                ' The whole BE.DetalleKardex list is inserted under each header, since nothing
                ' here matches lines to a particular header.
                For Each det As DocumentoVentaAsincrono_BE.DetalleKardexBE In BE.DetalleKardex
                    n_det += 1
                    strSqlDetalle &= IIf(strSqlDetalle = "", "", ",") &
                        "(@secuencia" & n_det & ",@idmovimiento,@fecha,'01',@cantidad" & n_det & ",@precio_unitario" & n_det & ",@codigo_producto" & n_det &
                        ",@valor_manual" & n_det & ",@codigo_unimed" & n_det & ",@tipo_cambio,@costo_movimiento" & n_det & ",@costo_movimientod" & n_det &
                        ",@tipo_persona,@idpersona" & n_det & ",@idkardex,@flag_consignacion" & n_det & ")"
                    ' A sequence of 0 is replaced by the line's position, so a third line with
                    ' Secuencia 0 gets 3.
                    AgregarParametro(oDbCommand, "@secuencia" & n_det, IIf(det.Secuencia = 0, n_det, det.Secuencia))
                    AgregarParametro(oDbCommand, "@cantidad" & n_det, det.Cantidad)
                    AgregarParametro(oDbCommand, "@precio_unitario" & n_det, det.Precio_Unitario)
                    AgregarParametro(oDbCommand, "@codigo_producto" & n_det, det.Codigo_Producto)
                    ' An empty manual-cost or consignment flag is stored as 'N', and an empty unit
                    ' code as NULL.
                    AgregarParametro(oDbCommand, "@valor_manual" & n_det, IIf(det.Valor_manual = "", "N", det.Valor_manual))
                    AgregarParametro(oDbCommand, "@codigo_unimed" & n_det, IIf(det.Codigo_UniMed = "", DBNull.Value, det.Codigo_UniMed))
                    AgregarParametro(oDbCommand, "@costo_movimiento" & n_det, det.Costo_Movimiento)
                    AgregarParametro(oDbCommand, "@costo_movimientod" & n_det, det.Costo_MovimientoD)
                    AgregarParametro(oDbCommand, "@idpersona" & n_det, IIf(det.IdPersona = 0, DBNull.Value, det.IdPersona))
                    AgregarParametro(oDbCommand, "@flag_consignacion" & n_det, IIf(det.flag_consignacion = "", "N", det.flag_consignacion))
                Next
                ' With no lines the insert is skipped and the header stays without detail rows.
                ' Because the list is the same for every header, this happens to all headers or to
                ' none.
                If n_det = 0 Then Continue For

                oDbCommand.CommandText = "INSERT INTO detalle_kardex (secuencia,idmovimiento,fecha,codigo_estado,cantidad,precio_unitario,codigo_producto,valor_manual," &
                    "codigo_unimed,tipo_cambio,costo_movimiento,costo_movimientod,tipo_persona,idpersona,idkardex,flag_consignacion) VALUES " & strSqlDetalle
                ' These parameters are shared by all rows and come from the header, so every line
                ' takes the header's movement, date, exchange rate, person type and the new
                ' idkardex.
                AgregarParametro(oDbCommand, "@idmovimiento", cab.IdMovimiento)
                AgregarParametro(oDbCommand, "@fecha", Definiciones.MiFecha(cab.Fecha.Date))
                AgregarParametro(oDbCommand, "@tipo_cambio", cab.Tipo_Cambio_Almacen)
                AgregarParametro(oDbCommand, "@tipo_persona", IIf(cab.Tipo_Persona = 0, DBNull.Value, cab.Tipo_Persona))
                AgregarParametro(oDbCommand, "@idkardex", n_lin)
                oDbCommand.CommandTimeout = 100000000
                ' Each line must add one row. If fewer rows are affected, the transaction is
                ' rolled back and 0 is returned.
                If db.ExecuteNonQuery(oDbCommand, transaction) < n_det Then
                    transaction.Rollback()
                    Return 0
                End If
            Next
            ' With several headers only the last idkardex is returned. With an empty header list
            ' the result is 0 and nothing is rolled back.
            Return n_lin
        Catch ex As Exception
            ' Any exception rolls back the caller's transaction, and only the message is rethrown.
            transaction.Rollback()
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
