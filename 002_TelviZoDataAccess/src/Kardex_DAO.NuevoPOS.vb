' Records a point-of-sale stock movement as one cabecera_kardex header row plus its detail_kardex
' lines, all inside a transaction the caller supplies. Nuevo_POS picks the document number by
' document code, inserts the header, reads back its identity and sends every detail line in one
' multi-row INSERT that references that identity. For codes "005" and "035" it also advances the
' series counter after the details succeed. On any path that does not return the header id, the
' caller's transaction is rolled back. AgregarParametro and CrearParametro build every
' SqlParameter the method uses.
Imports System.Data.SqlClient
Imports System.Configuration
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data

Partial Public Class Kardex_DAO


#Region "POS Kardex"

    ''' <summary>
    ''' Returns the new header id. Any outcome short of full success rolls back the caller's
    ''' transaction and returns Nothing, which an Integer result turns into 0. It can also throw
    ''' after rolling back.
    ''' </summary>
    Public Shared Function Nuevo_POS(ByVal BE As BusinessEntities.Kardex_BE, ByVal IdTransaccion As Integer, ByVal transaction As DbTransaction) As Integer
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim oDbCommand As DbCommand
        Dim oDbCommandDetalle As DbCommand
        Dim n_lin As Integer = 0
        Dim n_det As Integer = 0
        Dim Numero_documento As Integer = 0
        Dim strSql As String
        Dim strSqlDetalle As String
        Try
            Using oConnection As DbConnection = db.CreateConnection()
                oConnection.Open()
                Try
                    ' The audit id is always reset here, so the header is always stored with
                    ' idauditoria 0.
                    BE.IdAuditoria = 0
                    strSql = ""
                    ' Series-based documents: a caller-supplied number greater than zero is kept;
                    ' otherwise the series' numero_actual is incremented, e.g. 41 gives 42.
                    ' Rows(0) needs the lookup to return at least one row, or the outer Catch
                    ' rolls back.
                    If BE.Codigo_Documento = "005" Or BE.Codigo_Documento = "035" Then
                        Dim DT_C = New DataTable
                        DT_C = SeriesDocumento_DAO.buscaCorrelativoPorDocumentoPorSerie(BE.Codigo_Documento, BE.Numero_Serie, BE.idempresa, transaction)
                        If BE.Numero_Documento > 0 Then
                            Numero_documento = BE.Numero_Documento
                        Else
                            Numero_documento = DT_C.Rows(0)("numero_actual") + 1
                        End If

                    ElseIf BE.Codigo_Documento = "008" Or BE.Codigo_Documento = "007" Then
                        ' UPDLOCK with HOLDLOCK keeps the matching range locked until the
                        ' transaction ends, so another transaction numbering the same warehouse,
                        ' document and company waits instead of reading the same MAX. IsNull makes
                        ' the first document 1; an existing max of 17 gives 18.
                        strSql = "Select IsNull(MAX(NUMERO_DOCUMENTO),0) + 1 As numero_documento From cabecera_kardex with (updlock, holdlock) " &
                  "WHERE idalmacen=@idalmacen " &
                  "AND CODIGO_DOCUMENTO = @codigo_documento " &
                  "AND idempresa=@idempresa"
                        oDbCommand = db.GetSqlStringCommand(strSql)
                        AgregarParametro(oDbCommand, "@idalmacen", BE.IdAlmacen)
                        AgregarParametro(oDbCommand, "@codigo_documento", BE.Codigo_Documento)
                        ' A company id of 0 falls back to the "idempresa" application setting; the
                        ' header insert repeats this rule so both statements use the same company.
                        AgregarParametro(oDbCommand, "@idempresa", IIf(BE.idempresa = 0, ConfigurationManager.AppSettings("idempresa"), BE.idempresa))
                        oDbCommand.CommandTimeout = 100000000
                        Numero_documento = db.ExecuteScalar(oDbCommand, transaction)
                    Else
                        ' Any other document code takes its number from the warehouse numbering
                        ' kept by Almacen_DAO.
                        Numero_documento = Almacen_DAO.Obtener_Numero_Documento(IIf(BE.Codigo_Documento = "008", "S", "I"), BE.IdAlmacen, BE.idempresa)
                    End If


                    ' Status '10' and flag_pos 'S' are fixed in the text. The two origin kardex
                    ' ids are concatenated into the statement rather than passed as parameters.
                    strSql = "INSERT INTO cabecera_kardex " &
              "(codigo_documento,numero_serie,numero_documento,fecha,tipo_cambio_almacen,tipo_persona,idpersona,nombre," &
                 "codigo_estado,codigo_moneda,flag_pos,idmovimiento,idauditoria,idempresa,idalmacen,idtransaccion,fecha_creacion, usuario_creacion,maquina_creacion,flag_consignacion ,glosa,IDKARDEX_ORIGEN_TRANSITO_IDKARDEXORIGEN,idkardex_origen ) " &
              "VALUES " &
              "(@codigo_documento" &
              ",@numero_serie" &
              ",@numero_documento" &
              ",@fecha" &
              ",@tipo_cambio_almacen" &
              ",@tipo_persona" &
              ",@idpersona" &
              ",@nombre" &
              ",'10'" &
              ",@codigo_moneda" &
              ",'S'" &
              ",@idmovimiento" &
              ",@idauditoria" &
              ",@idempresa" &
              ",@idalmacen" &
              ",@idtransaccion" &
              ",GETDATE(),@usuario_creacion,@maquina_creacion" &
              ",@flag_consignacion " &
              ",@glosa," & BE.idkardex_origen_transito_idkardex_origen & "," & BE.Idkardex_origen & ")"



                    oDbCommand = db.GetSqlStringCommand(strSql)
                    AgregarParametro(oDbCommand, "@codigo_documento", BE.Codigo_Documento)
                    AgregarParametro(oDbCommand, "@numero_serie", BE.Numero_Serie)
                    AgregarParametro(oDbCommand, "@numero_documento", Numero_documento)
                    ' Only the date part of BE.Fecha is passed to MiFecha, so the stored fecha
                    ' carries no time of day.
                    AgregarParametro(oDbCommand, "@fecha", TelviZo.BusinessEntities.Definiciones.MiFecha(BE.Fecha.Date))
                    AgregarParametro(oDbCommand, "@tipo_cambio_almacen", BE.Tipo_Cambio_Almacen)
                    ' A zero person type or person id is stored as NULL rather than 0; the detail
                    ' command repeats this mapping.
                    AgregarParametro(oDbCommand, "@tipo_persona", IIf(BE.Tipo_Persona = 0, DBNull.Value, BE.Tipo_Persona))
                    AgregarParametro(oDbCommand, "@idpersona", IIf(BE.IdPersona = 0, DBNull.Value, BE.IdPersona))
                    AgregarParametro(oDbCommand, "@nombre", BE.Nombre)
                    AgregarParametro(oDbCommand, "@codigo_moneda", BE.Codigo_Moneda)
                    AgregarParametro(oDbCommand, "@idmovimiento", BE.IdMovimiento)
                    AgregarParametro(oDbCommand, "@idauditoria", BE.IdAuditoria)
                    AgregarParametro(oDbCommand, "@idempresa", IIf(BE.idempresa = 0, ConfigurationManager.AppSettings("idempresa"), BE.idempresa))
                    AgregarParametro(oDbCommand, "@idalmacen", BE.IdAlmacen)
                    ' A zero IdTransaccion also becomes NULL, so the header is left unlinked to
                    ' any transaction record.
                    AgregarParametro(oDbCommand, "@idtransaccion", IIf(IdTransaccion = 0, DBNull.Value, IdTransaccion))
                    ' The creating user comes from configuration, not from the entity.
                    AgregarParametro(oDbCommand, "@usuario_creacion", ConfigurationManager.AppSettings("usuario_id"))
                    AgregarParametro(oDbCommand, "@maquina_creacion", TelviZo.BusinessEntities.Definiciones.Maquina)
                    AgregarParametro(oDbCommand, "@flag_consignacion", BE.Flag_consignacion)
                    AgregarParametro(oDbCommand, "@glosa", BE.Glosa)
                    oDbCommand.CommandTimeout = 100000000
                    ' Continues only when the header row was written; otherwise control drops
                    ' through to the rollback below.
                    If db.ExecuteNonQuery(oDbCommand, transaction) >= 1 Then
                        oDbCommand.Dispose()
                        strSql = ""
                        ' This reads the identity this insert generated for cabecera_kardex. It becomes
                        ' the idkardex that links every detail line to this header.
                        strSql = "SELECT @@IDENTITY"


                        oDbCommand = db.GetSqlStringCommand(strSql)
                        oDbCommand.CommandTimeout = 100000000
                        ' @@IDENTITY comes back as a numeric object, and assigning it to n_lin
                        ' converts it to Integer.
                        n_lin = db.ExecuteScalar(oDbCommand, transaction)
                        ' With no detail lines the header id is returned at once, before the
                        ' detail insert and before the series update further down.
                        If IsNothing(BE.Detalles) = True OrElse BE.Detalles.Count = 0 Then
                            Return n_lin
                        End If

                        strSqlDetalle = ""
                        ' All lines go into one INSERT ... VALUES (...),(...) statement. Values
                        ' shared by the whole document are bound once, and per-line values get
                        ' parameters suffixed with the line counter.
                        strSqlDetalle = "INSERT INTO detalle_kardex " &
                    "(secuencia,idmovimiento,fecha,codigo_estado,cantidad,precio_unitario,codigo_producto,valor_manual," &
                        "codigo_unimed,tipo_cambio,costo_movimiento,costo_movimientod,tipo_persona," &
                        "idpersona,idkardex,flag_consignacion) " &
                    "VALUES "
                        ' Per-line parameters are collected here and attached only after the
                        ' shared ones, once the statement text is complete.
                        Dim parametrosDetalle As New List(Of SqlParameter)

                        For Each det As Kardex_BE.DetalleBE In BE.Detalles
                            n_det += 1

                            strSqlDetalle += " (@secuencia" & n_det & ",@idmovimiento," &
                                      "@fecha,'01'," &
                                      "@cantidad" & n_det & ",@precio_unitario" & n_det & "," &
                                      "@codigo_producto" & n_det & ",'N'," &
                                      "@codigo_unimed" & n_det & "," &
                                      "@tipo_cambio," &
                                      "@costo_movimiento" & n_det & "," &
                                      "@costo_movimientod" & n_det & "," &
                                      "@tipo_persona," &
                                      "@idpersona," &
                                      "@idkardex," &
                                      "@flag_consignacion" & n_det &
                                      "),"
                            parametrosDetalle.Add(CrearParametro("@secuencia" & n_det, det.Secuencia))
                            parametrosDetalle.Add(CrearParametro("@cantidad" & n_det, det.Cantidad))
                            parametrosDetalle.Add(CrearParametro("@precio_unitario" & n_det, det.Precio_Unitario))
                            parametrosDetalle.Add(CrearParametro("@codigo_producto" & n_det, det.Codigo_Producto))
                            ' An empty unit-of-measure code is stored as NULL.
                            parametrosDetalle.Add(CrearParametro("@codigo_unimed" & n_det, IIf(det.Codigo_UniMed = "", DBNull.Value, det.Codigo_UniMed)))
                            parametrosDetalle.Add(CrearParametro("@flag_consignacion" & n_det, det.flag_consignacion))
                            parametrosDetalle.Add(CrearParametro("@costo_movimiento" & n_det, det.Costo_Movimiento))
                            parametrosDetalle.Add(CrearParametro("@costo_movimientod" & n_det, det.Costo_MovimientoD))
                        Next

                        ' Removes the comma left after the last VALUES tuple.
                        strSqlDetalle = strSqlDetalle.Substring(0, strSqlDetalle.Length - 1)
                        oDbCommandDetalle = db.GetSqlStringCommand(strSqlDetalle)
                        AgregarParametro(oDbCommandDetalle, "@idmovimiento", BE.IdMovimiento)
                        AgregarParametro(oDbCommandDetalle, "@fecha", TelviZo.BusinessEntities.Definiciones.MiFecha(BE.Fecha.Date))
                        AgregarParametro(oDbCommandDetalle, "@tipo_cambio", BE.Tipo_Cambio_Almacen)
                        AgregarParametro(oDbCommandDetalle, "@tipo_persona", IIf(BE.Tipo_Persona = 0, DBNull.Value, BE.Tipo_Persona))
                        AgregarParametro(oDbCommandDetalle, "@idpersona", IIf(BE.IdPersona = 0, DBNull.Value, BE.IdPersona))
                        ' Ties every detail line to the header identity read above.
                        AgregarParametro(oDbCommandDetalle, "@idkardex", n_lin)
                        For Each parametro As SqlParameter In parametrosDetalle
                            oDbCommandDetalle.Parameters.Add(parametro)
                        Next
                        oDbCommandDetalle.CommandTimeout = 100000000
                        ' Each tuple inserts one row, so three lines must report at least three
                        ' affected rows before the movement counts as complete.
                        If db.ExecuteNonQuery(oDbCommandDetalle, transaction) >= n_det Then
                            If BE.Codigo_Documento = "005" Or BE.Codigo_Documento = "035" Then
                                ' The series counter is advanced to the number actually used. A
                                ' False result falls through to the rollback instead of returning.
                                If TelviZo.DataAccess.Documento_Serie_DAO.Actualiza_Numero_Actual(BE.Numero_Serie, BE.Codigo_Documento, Numero_documento, transaction, BE.idempresa, "", 0) Then
                                    Return n_lin
                                End If
                            Else
                                Return n_lin
                            End If
                        End If
                    End If

                    ' Reached when the header insert, the detail insert or the series update did
                    ' not succeed.
                    transaction.Rollback()
                    Return Nothing

                Catch ex As Exception
                    ' The caller's transaction is rolled back before rethrowing. Only the message
                    ' is carried into the new exception, so the original type and stack trace are
                    ' not passed on.
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Also wraps failures that happen while creating or opening the connection, outside
            ' the inner handler, so those do not roll back.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a parameter built by CrearParametro, so Nothing handling is the same for every command.
    ''' </summary>
    Private Shared Sub AgregarParametro(ByVal comando As DbCommand, ByVal nombre As String, ByVal valor As Object)
        comando.Parameters.Add(CrearParametro(nombre, valor))
    End Sub

    ''' <summary>
    ''' A Nothing value is sent as an empty string, while DBNull.Value passes through unchanged and
    ''' gives NULL. The SqlParameter constructor infers the SQL type from the runtime type of the
    ''' value.
    ''' </summary>
    Private Shared Function CrearParametro(ByVal nombre As String, ByVal valor As Object) As SqlParameter
        If valor Is Nothing Then
            valor = String.Empty
        End If
        Return New SqlParameter(nombre, valor)
    End Function

#End Region


End Class
