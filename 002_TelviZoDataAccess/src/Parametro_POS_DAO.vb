' Reads and updates the point-of-sale parameter row in m_parametros for the company named by the
' codigo_empresa app setting. Obtener maps that row into a Parametro_POS_BE and replaces database
' nulls with defaults. Actualiza writes the same object back in one transaction, after adding an
' audit entry through Auditoria_DAO. Both methods use an Enterprise Library SqlDatabase built from
' General.Conexion, and both turn any failure into a new Exception that carries only the original
' message. Obtener's null defaults for codes, list and block date match Actualiza's rules for
' writing NULL, so those values round-trip.
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

''' <summary>
''' Both members are Shared and each call builds its own SqlDatabase, so the class holds no state
''' and needs no instance.
''' </summary>
Public Class Parametro_POS_DAO
    ''' <summary>
    ''' Loads the parameters for the configured company. A missing row or a null column still yields
    ''' a usable object instead of Nothing.
    ''' </summary>
    Public Shared Function Obtener() As Parametro_POS_BE
        Dim sSql As String
        ' The column names here must match the reader.Item names below. A column added to one
        ' place but not the other fails at read time with an IndexOutOfRangeException from the
        ' reader.
        sSql = "SELECT porc_igv,redondea_igv,porc_retencion,base_retencion,codigo_almacen,movimiento_venta,movimiento_devolucion,movimiento_consignaciones," & _
               "movimiento_devolucion_consignacion,codigo_almacen_consignaciones,porc_percepcion_normal,porc_percepcion_agente,flag_stockcero,flag_generanumero_impresion," & _
               "base_percepcion,codigo_banco,cuenta_banco,flag_mostrar_cantidad,flag_asientoautocxc,flag_salidas_sin_stock,codigo_lista,fecha_bloqueo_almacen,flag_noeditar_almacenes," & _
               "flag_stock_cero_consultas,flag_requiere_proyecto,flag_mostrar_fondo_garantia,flag_utilizar_partida,flag_utilizar_concepto,flag_utilizar_cuenta," & _
               "idauditoria,flag_replicar_clientes_sedecentral " & _
               "FROM m_parametros WHERE codigo_empresa=@codigo_empresa"
        Dim ssqlConnectionString As String = General.Conexion
        Dim db As New SqlDatabase(ssqlConnectionString)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(sSql)
        ' A missing codigo_empresa setting is sent as an empty string, so the query then matches
        ' only a row whose codigo_empresa is empty.
        db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"), ""))
        ' The entity is created before the query so the no-rows path further down can still return
        ' it.
        Dim Lstr As New Parametro_POS_BE
        Try
            ' CommandTimeout is measured in seconds, so this large value stops slow reads from
            ' timing out.
            dbCommand.CommandTimeout = 100000000
            Using reader As System.Data.Common.DbDataReader = db.ExecuteReader(dbCommand)
                If reader.HasRows Then
                    ' Every row overwrites the same Lstr. If several rows share the company code,
                    ' the last row read wins.
                    While reader.Read
                        ' IIf evaluates both branches, so each column is read twice. The Object
                        ' result is converted to the property type at assignment. Percentages and
                        ' bases default to 0 on NULL, and flags default to "N".
                        Lstr.Porc_IGV = IIf(IsDBNull(reader.Item("porc_igv")) = True, 0, reader.Item("porc_igv"))
                        Lstr.Redondea_IGV = IIf(IsDBNull(reader.Item("redondea_igv")) = True, "N", reader.Item("redondea_igv"))
                        Lstr.Porc_Retencion = IIf(IsDBNull(reader.Item("porc_retencion")) = True, 0, reader.Item("porc_retencion"))
                        Lstr.Base_Retencion = IIf(IsDBNull(reader.Item("base_retencion")) = True, 0, reader.Item("base_retencion"))
                        Lstr.Codigo_Almacen = IIf(IsDBNull(reader.Item("codigo_almacen")) = True, "", reader.Item("codigo_almacen"))
                        ' Only the movement codes, the consignment warehouse and the bank fields
                        ' are trimmed. codigo_almacen and the flags keep any padding the column
                        ' returns.
                        Lstr.Movimiento_Venta = Trim(IIf(IsDBNull(reader.Item("movimiento_venta")) = True, "", reader.Item("movimiento_venta")))
                        Lstr.Movimiento_Devolucion = Trim(IIf(IsDBNull(reader.Item("movimiento_devolucion")) = True, "", reader.Item("movimiento_devolucion")))
                        Lstr.Movimiento_Consignaciones = Trim(IIf(IsDBNull(reader.Item("movimiento_consignaciones")) = True, "", reader.Item("movimiento_consignaciones")))
                        Lstr.Movimiento_Devolucion_Consignacion = Trim(IIf(IsDBNull(reader.Item("movimiento_devolucion_consignacion")) = True, "", reader.Item("movimiento_devolucion_consignacion")))
                        Lstr.Codigo_Almacen_Consignaciones = Trim(IIf(IsDBNull(reader.Item("codigo_almacen_consignaciones")) = True, "", reader.Item("codigo_almacen_consignaciones")))
                        Lstr.Porc_Percepcion_Normal = IIf(IsDBNull(reader.Item("porc_percepcion_normal")) = True, 0, reader.Item("porc_percepcion_normal"))
                        Lstr.Porc_Percepcion_Agente = IIf(IsDBNull(reader.Item("porc_percepcion_agente")) = True, 0, reader.Item("porc_percepcion_agente"))
                        Lstr.Flag_StockCero = IIf(IsDBNull(reader.Item("flag_stockcero")) = True, "N", reader.Item("flag_stockcero"))
                        Lstr.Flag_GeneraNumero_Impresion = IIf(IsDBNull(reader.Item("flag_generanumero_impresion")) = True, "N", reader.Item("flag_generanumero_impresion"))
                        Lstr.Base_Percepcion = IIf(IsDBNull(reader.Item("base_percepcion")) = True, 0, reader.Item("base_percepcion"))
                        Lstr.Codigo_Banco = Trim(IIf(IsDBNull(reader.Item("codigo_banco")) = True, "", reader.Item("codigo_banco")))
                        Lstr.Cuenta_Banco = Trim(IIf(IsDBNull(reader.Item("cuenta_banco")) = True, "", reader.Item("cuenta_banco")))
                        Lstr.Flag_Mostrar_Cantidad = IIf(IsDBNull(reader.Item("flag_mostrar_cantidad")) = True, "N", reader.Item("flag_mostrar_cantidad"))
                        Lstr.Flag_AsientoAutoCxC = IIf(IsDBNull(reader.Item("flag_asientoautocxc")) = True, "N", reader.Item("flag_asientoautocxc"))
                        Lstr.Flag_Salidas_Sin_Stock = IIf(IsDBNull(reader.Item("flag_salidas_sin_stock")) = True, "N", reader.Item("flag_salidas_sin_stock"))
                        ' A NULL list code becomes 0, and Actualiza writes 0 back as NULL. For
                        ' example, NULL is read as 0 and stored again as NULL.
                        Lstr.Codigo_Lista = IIf(IsDBNull(reader.Item("codigo_lista")) = True, 0, reader.Item("codigo_lista"))
                        ' A NULL block date becomes Nothing, the value Actualiza checks to send
                        ' DBNull.
                        Lstr.Fecha_Bloqueo_Almacen = IIf(IsDBNull(reader.Item("fecha_bloqueo_almacen")) = True, Nothing, reader.Item("fecha_bloqueo_almacen"))
                        Lstr.Flag_NoEditar_Almacenes = IIf(IsDBNull(reader.Item("flag_noeditar_almacenes")) = True, "N", reader.Item("flag_noeditar_almacenes"))
                        Lstr.Flag_Stock_Cero_Consultas = IIf(IsDBNull(reader.Item("flag_stock_cero_consultas")) = True, "N", reader.Item("flag_stock_cero_consultas"))
                        Lstr.Flag_Requiere_Proyecto = IIf(IsDBNull(reader.Item("flag_requiere_proyecto")) = True, "N", reader.Item("flag_requiere_proyecto"))
                        Lstr.Flag_Mostrar_Fondo_Garantia = IIf(IsDBNull(reader.Item("flag_mostrar_fondo_garantia")) = True, "N", reader.Item("flag_mostrar_fondo_garantia"))
                        Lstr.Flag_Utilizar_Partida = IIf(IsDBNull(reader.Item("flag_utilizar_partida")) = True, "N", reader.Item("flag_utilizar_partida"))
                        Lstr.Flag_Utilizar_Concepto = IIf(IsDBNull(reader.Item("flag_utilizar_concepto")) = True, "N", reader.Item("flag_utilizar_concepto"))
                        Lstr.Flag_Utilizar_Cuenta = IIf(IsDBNull(reader.Item("flag_utilizar_cuenta")) = True, "N", reader.Item("flag_utilizar_cuenta"))
                        Lstr.IdAuditoria = IIf(IsDBNull(reader.Item("idauditoria")) = True, 0, reader.Item("idauditoria"))
                        Lstr.Flag_replicar_clientes_sedecentral = IIf(IsDBNull(reader.Item("flag_replicar_clientes_sedecentral")) = True, "N", reader.Item("flag_replicar_clientes_sedecentral"))
                    End While
                    ' Returning inside the Using block still disposes the reader before control
                    ' leaves the method.
                    Return Lstr
                End If
            End Using
            ' This is reached only when the query returned no rows. Codigo_Almacen is forced to an
            ' empty string and every other property keeps its initial value.
            Lstr.Codigo_Almacen = ""
            Return Lstr
        Catch ex As Exception
            ' Only the message survives. The original exception type and stack trace are not
            ' attached as an inner exception.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the audit record, the audit movement and the UPDATE all succeed and
    ''' commit together. It returns False or throws after a rollback.
    ''' </summary>
    Public Shared Function Actualiza(BE As Parametro_POS_BE) As Boolean
        Dim sSQL As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        Try
            Using cn As System.Data.Common.DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As System.Data.Common.DbTransaction = cn.BeginTransaction()
                ' Whether the caller arrived without an audit id is captured before Nuevo can
                ' change IdAuditoria, so the rollback paths know whether to reset it.
                Dim auditoriaNueva As Boolean = (BE.IdAuditoria = 0)
                Try
                    ' This writes the new audit id into the caller's object before the commit.
                    ' After a rollback a newly created id is cleared back to 0.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("M_PARAMETROS", tx)
                    ' If Nuevo yields 0 or a negative id, nothing is logged or updated, and
                    ' control falls through to the rollback and the False result.
                    If BE.IdAuditoria > 0 Then
                        ' Logs movement type 2 under the same transaction. A False result skips
                        ' the UPDATE and leads to the rollback below.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, "ACTUALIZANDO LOS PARAMETROS DEL SISTEMA", tx) Then
                            sSQL = "UPDATE m_parametros SET porc_igv=@porc_igv," & _
                                   "redondea_igv=@redondea_igv," & _
                                   "porc_retencion=@porc_retencion," & _
                                   "base_retencion=@base_retencion," & _
                                   "codigo_almacen=@codigo_almacen," & _
                                   "movimiento_venta=@movimiento_venta," & _
                                   "movimiento_devolucion=@movimiento_devolucion," & _
                                   "movimiento_consignaciones=@movimiento_consignaciones," & _
                                   "movimiento_devolucion_consignacion=@movimiento_devolucion_consignacion," & _
                                   "codigo_almacen_consignaciones=@codigo_almacen_consignaciones," & _
                                   "porc_percepcion_normal=@porc_percepcion_normal," & _
                                   "porc_percepcion_agente=@porc_percepcion_agente," & _
                                   "flag_stockcero=@flag_stockcero," & _
                                   "flag_generanumero_impresion=@flag_generanumero_impresion," & _
                                   "base_percepcion=@base_percepcion," & _
                                   "codigo_banco=@codigo_banco," & _
                                   "cuenta_banco=@cuenta_banco," & _
                                   "flag_mostrar_cantidad=@flag_mostrar_cantidad," & _
                                   "flag_asientoautocxc=@flag_asientoautocxc," & _
                                   "flag_salidas_sin_stock=@flag_salidas_sin_stock," & _
                                   "codigo_lista=@codigo_lista," & _
                                   "fecha_bloqueo_almacen=@fecha_bloqueo_almacen," & _
                                   "flag_noeditar_almacenes=@flag_noeditar_almacenes," & _
                                   "flag_stock_cero_consultas=@flag_stock_cero_consultas," & _
                                   "flag_requiere_proyecto=@flag_requiere_proyecto," & _
                                   "flag_mostrar_fondo_garantia=@flag_mostrar_fondo_garantia," & _
                                   "flag_utilizar_partida=@flag_utilizar_partida," & _
                                   "flag_utilizar_concepto=@flag_utilizar_concepto," & _
                                   "flag_utilizar_cuenta=@flag_utilizar_cuenta," & _
                                   "fecha_actualiza=@fecha_actualiza," & _
                                   "usuario_actualiza=@usuario_actualiza," & _
                                   "maquina_actualiza=@maquina_actualiza," & _
                                   "idauditoria=@idauditoria, " & _
                                   "flag_replicar_clientes_sedecentral=@flag_replicar_clientes_sedecentral " & _
                                   "WHERE codigo_empresa=@codigo_empresa"
                            ' The command is built only after the audit steps succeed. It runs on
                            ' the transaction passed to ExecuteNonQuery, not on a new connection.
                            dbCommand = db.GetSqlStringCommand(sSQL)
                            db.AddInParameter(dbCommand, "@porc_igv", DbType.Decimal, BE.Porc_IGV)
                            ' Flag and rounding values that are Nothing are written as empty
                            ' strings, not as NULL or "N".
                            db.AddInParameter(dbCommand, "@redondea_igv", DbType.String, If(BE.Redondea_IGV, ""))
                            db.AddInParameter(dbCommand, "@porc_retencion", DbType.Decimal, BE.Porc_Retencion)
                            db.AddInParameter(dbCommand, "@base_retencion", DbType.Decimal, BE.Base_Retencion)
                            ' Empty codes are stored as NULL, matching Obtener, which turns NULL
                            ' back into "".
                            db.AddInParameter(dbCommand, "@codigo_almacen", DbType.String, IIf(BE.Codigo_Almacen = "", DBNull.Value, BE.Codigo_Almacen))
                            db.AddInParameter(dbCommand, "@movimiento_venta", DbType.String, IIf(BE.Movimiento_Venta = "", DBNull.Value, BE.Movimiento_Venta))
                            db.AddInParameter(dbCommand, "@movimiento_devolucion", DbType.String, IIf(BE.Movimiento_Devolucion = "", DBNull.Value, BE.Movimiento_Devolucion))
                            db.AddInParameter(dbCommand, "@movimiento_consignaciones", DbType.String, IIf(BE.Movimiento_Consignaciones = "", DBNull.Value, BE.Movimiento_Consignaciones))
                            db.AddInParameter(dbCommand, "@movimiento_devolucion_consignacion", DbType.String, IIf(BE.Movimiento_Devolucion_Consignacion = "", DBNull.Value, BE.Movimiento_Devolucion_Consignacion))
                            db.AddInParameter(dbCommand, "@codigo_almacen_consignaciones", DbType.String, IIf(BE.Codigo_Almacen_Consignaciones = "", DBNull.Value, BE.Codigo_Almacen_Consignaciones))
                            db.AddInParameter(dbCommand, "@porc_percepcion_normal", DbType.Decimal, BE.Porc_Percepcion_Normal)
                            db.AddInParameter(dbCommand, "@porc_percepcion_agente", DbType.Decimal, BE.Porc_Percepcion_Agente)
                            db.AddInParameter(dbCommand, "@flag_stockcero", DbType.String, If(BE.Flag_StockCero, ""))
                            db.AddInParameter(dbCommand, "@flag_generanumero_impresion", DbType.String, If(BE.Flag_GeneraNumero_Impresion, ""))
                            db.AddInParameter(dbCommand, "@base_percepcion", DbType.Decimal, BE.Base_Percepcion)
                            db.AddInParameter(dbCommand, "@codigo_banco", DbType.String, IIf(BE.Codigo_Banco = "", DBNull.Value, BE.Codigo_Banco))
                            db.AddInParameter(dbCommand, "@cuenta_banco", DbType.String, IIf(BE.Cuenta_Banco = "", DBNull.Value, BE.Cuenta_Banco))
                            db.AddInParameter(dbCommand, "@flag_mostrar_cantidad", DbType.String, If(BE.Flag_Mostrar_Cantidad, ""))
                            db.AddInParameter(dbCommand, "@flag_asientoautocxc", DbType.String, If(BE.Flag_AsientoAutoCxC, ""))
                            db.AddInParameter(dbCommand, "@flag_salidas_sin_stock", DbType.String, If(BE.Flag_Salidas_Sin_Stock, ""))
                            ' A list code of 0 means no list and is stored as NULL.
                            db.AddInParameter(dbCommand, "@codigo_lista", DbType.Int32, IIf(BE.Codigo_Lista = 0, DBNull.Value, BE.Codigo_Lista))
                            ' The block date is sent as the string that MiFecha produces, not as a
                            ' DateTime. A date equal to Nothing is stored as NULL.
                            db.AddInParameter(dbCommand, "@fecha_bloqueo_almacen", DbType.String, IIf(BE.Fecha_Bloqueo_Almacen = Nothing, DBNull.Value, MiFecha(BE.Fecha_Bloqueo_Almacen)))
                            db.AddInParameter(dbCommand, "@flag_noeditar_almacenes", DbType.String, If(BE.Flag_NoEditar_Almacenes, ""))
                            db.AddInParameter(dbCommand, "@flag_stock_cero_consultas", DbType.String, If(BE.Flag_Stock_Cero_Consultas, ""))
                            db.AddInParameter(dbCommand, "@flag_requiere_proyecto", DbType.String, If(BE.Flag_Requiere_Proyecto, ""))
                            db.AddInParameter(dbCommand, "@flag_mostrar_fondo_garantia", DbType.String, If(BE.Flag_Mostrar_Fondo_Garantia, ""))
                            db.AddInParameter(dbCommand, "@flag_utilizar_partida", DbType.String, If(BE.Flag_Utilizar_Partida, ""))
                            db.AddInParameter(dbCommand, "@flag_utilizar_concepto", DbType.String, If(BE.Flag_Utilizar_Concepto, ""))
                            db.AddInParameter(dbCommand, "@flag_utilizar_cuenta", DbType.String, If(BE.Flag_Utilizar_Cuenta, ""))
                            ' The update stamp uses the current time, the usuario_id app setting
                            ' and the Maquina() value. A missing value becomes an empty string.
                            db.AddInParameter(dbCommand, "@fecha_actualiza", DbType.String, If(MiFecha(Now), ""))
                            db.AddInParameter(dbCommand, "@usuario_actualiza", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("usuario_id"), ""))
                            db.AddInParameter(dbCommand, "@maquina_actualiza", DbType.String, If(Maquina(), ""))
                            ' Links the parameter row to the audit record, whether that record is
                            ' new or reused.
                            db.AddInParameter(dbCommand, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            db.AddInParameter(dbCommand, "@flag_replicar_clientes_sedecentral", DbType.String, If(BE.Flag_replicar_clientes_sedecentral, ""))
                            ' The WHERE key comes from the same app setting that Obtener uses, so
                            ' both methods address the same row.
                            db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"), ""))
                            dbCommand.CommandTimeout = 100000000
                            ' The commit requires exactly one affected row. With no row for the
                            ' company, 0 rows are updated. With a duplicate company code, 2 rows
                            ' are updated. Either case rolls back the audit entries too and
                            ' returns False.
                            If db.ExecuteNonQuery(dbCommand, tx) = 1 Then
                                tx.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Shared exit for every unsuccessful step above: the audit id was not
                    ' obtained, the movement was not logged, or the row count was not 1.
                    tx.Rollback()
                    If auditoriaNueva Then BE.IdAuditoria = 0
                    Return False
                Catch ex As Exception
                    ' Any exception from the audit calls or the UPDATE undoes the whole
                    ' transaction before it is rethrown with only its message.
                    tx.Rollback()
                    If auditoriaNueva Then BE.IdAuditoria = 0
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Also catches failures from opening the connection or starting the transaction, and
            ' rewraps the inner rethrow once more.
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
