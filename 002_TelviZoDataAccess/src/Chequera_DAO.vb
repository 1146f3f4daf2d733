Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Newtonsoft.Json
Imports TelviZo.BusinessEntities

Partial Public Class Chequera_DAO


    ''' <summary>
    ''' Lists every checkbook header of the company set by the "idempresa" app setting. Each row
    ''' carries a readable description built from the bank, currency abbreviation and account names,
    ''' and the result is sorted by that description.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera() As DataTable
        ' All three joins are LEFT JOINs, so a header whose bank, account or currency row is
        ' missing still appears. Under SQL Server's default null concatenation, its descripcion
        ' then becomes NULL, and such rows sort before the named ones.
        Dim Sql As String = "SELECT a.secuencia,a.cheque_inicio,a.cheque_fin,es_diferido,(b.caja_banco + ' ' + d.abreviado + ' ' + c.descripcion) AS descripcion,a.codigo_banco,a.cuenta_banco,ISNULL(a.idauditoria,0) AS idauditoria,a.flag_predeterminado FROM cabecera_chequera a LEFT JOIN m_cajabanco b ON a.codigo_banco=b.codigo_banco LEFT JOIN m_cuentabanco c ON a.idempresa=c.idempresa AND a.codigo_banco=c.codigo_banco AND a.cuenta_banco=c.cuenta_banco LEFT JOIN m_moneda d ON c.codigo_moneda=d.codigo_moneda WHERE a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' ORDER BY (b.caja_banco + ' ' + d.abreviado + ' ' + c.descripcion)"

        Dim Db As New SqlDatabase(General.Conexion)
        Dim DbBuild As DbCommand = Db.GetSqlStringCommand(Sql)

        Try
            ' The same very large command timeout is set on every command in this class, so long
            ' queries are not cut off by the provider's default.
            DbBuild.CommandTimeout = 100000000
            ' Only the first table of the returned DataSet is used, because the statement produces
            ' a single result set.
            Return (Db.ExecuteDataSet(DbBuild).Tables(0))
        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception that carries only the original message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the cheques of the current company, optionally narrowed by Filtro. Each row also
    ''' holds the summed guarantee fund and detraction of its provision-linked items, and its
    ''' voucher reference. An extra boolean "ok" column is added for the caller to mark rows.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(Filtro As String) As DataTable
        ' Both correlated subqueries sum over detalle_chequera_item rows with the same company,
        ' bank, account, sequence and cheque. They take the soles column when the account's
        ' currency code is '01' and the dollars column otherwise, falling back to 0.0 when there
        ' are no items. comprobante is month-book-voucher, e.g. mes 3, codigo_libro '005', voucher
        ' 27 gives "03-005-0027".
        Dim Sql As String = "SELECT a.codigo_banco,a.cuenta_banco,a.secuencia,a.cheque,b.persona,a.fecha_emision,ISNULL(a.importe,0.0) AS importe,a.concepto,ISNULL(a.flag_contabilizado,'N') AS flag_contabilizado,ISNULL(a.codigo_estado,'') AS codigo_estado,c.estado,ISNULL(a.idauditoria,0) AS idauditoria,d.proyecto,ISNULL(a.flag_emitido,'N') AS flag_emitido,ISNULL(a.flag_firmado,'N') AS flag_firmado,ISNULL(a.entregado,'N') AS entregado,ISNULL(a.flag_conciliado,'N') AS flag_conciliado,ISNULL(a.flag_anulado,'N') AS flag_anulado,ISNULL(a.movimiento,0) AS movimiento,ISNULL(e.idauditoria,0) AS idauditoria_ctabco,ISNULL((SELECT ISNULL(SUM(CASE WHEN z.codigo_moneda='01' THEN g.fondo_garantia_soles ELSE g.fondo_garantia_dolares END),0.0) FROM detalle_chequera_item f LEFT JOIN cabecera_provision g ON f.idprovision=g.idprovision LEFT JOIN m_cuentabanco z ON f.idempresa=z.idempresa AND f.codigo_banco=z.codigo_banco AND f.cuenta_banco=z.cuenta_banco WHERE a.idempresa=f.idempresa AND a.codigo_banco=f.codigo_banco AND a.cuenta_banco=f.cuenta_banco AND a.secuencia=f.secuencia AND a.cheque=f.cheque),0.0) AS fondo_garantia,ISNULL((SELECT ISNULL(SUM(CASE WHEN z.codigo_moneda='01' THEN g.detraccion_soles ELSE g.detraccion_dolares END),0.0) FROM detalle_chequera_item f LEFT JOIN cabecera_provision g ON f.idprovision=g.idprovision LEFT JOIN m_cuentabanco z ON f.idempresa=z.idempresa AND f.codigo_banco=z.codigo_banco AND f.cuenta_banco=z.cuenta_banco WHERE a.idempresa=f.idempresa AND a.codigo_banco=f.codigo_banco AND a.cuenta_banco=f.cuenta_banco AND a.secuencia=f.secuencia AND a.cheque=f.cheque),0.0) AS detraccion,ISNULL(a.idvoucher,0) AS idvoucher,ISNULL(dbo.FormatNum(f.voucher,'0000'),'0000') AS voucher,(ISNULL(dbo.FormatNum(f.mes,'00'),'00')+'-'+ISNULL(f.codigo_libro,'000')+'-'+ISNULL(dbo.FormatNum(f.voucher,'0000'),'0000')) AS comprobante,ISNULL(f.idauditoria,0) AS idauditoria_vou,g.codigo_moneda,a.fecha_firma,a.fecha_entrega,a.fecha_cobro FROM detalle_chequera a LEFT JOIN m_personas b ON a.idpersona=b.idpersona LEFT JOIN m_estados c ON a.codigo_estado=c.codigo_estado LEFT JOIN proyectos d ON a.idproyecto=d.idproyecto LEFT JOIN movimiento_cuenta_banco e ON a.idempresa=e.idempresa AND a.codigo_banco=e.codigo_banco AND a.cuenta_banco=e.cuenta_banco AND a.movimiento=e.movimiento LEFT JOIN cabecera_voucher f ON a.idvoucher=f.idvoucher LEFT JOIN m_cuentabanco g ON a.idempresa=g.idempresa AND a.codigo_banco=g.codigo_banco AND a.cuenta_banco=g.cuenta_banco WHERE a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' "
        ' Filtro is appended verbatim after "AND", so it must be a complete SQL condition written
        ' against the aliases used above (a to g). An empty string, and also Nothing under VB
        ' string comparison, adds no condition.
        If Filtro <> "" Then
            Sql += "AND " & Filtro & " "
        End If

        Dim Db As New SqlDatabase(General.Conexion)
        Dim DbBuild As DbCommand = Db.GetSqlStringCommand(Sql)
        ' dats and Col_Ok are replaced inside the Try, so their initial instances are only
        ' placeholders.
        Dim dats As New DataTable
        Dim Col_Ok As New DataColumn
        Try

            DbBuild.CommandTimeout = 100000000
            dats = Db.ExecuteDataSet(DbBuild).Tables(0)
            ' The "ok" column exists only in the returned DataTable, not in the database.
            Col_Ok = New DataColumn
            Col_Ok.DataType = Type.GetType("System.Boolean")
            Col_Ok.ColumnName = "ok"
            dats.Columns.Add(Col_Ok)
            ' Accepting changes right after adding the column leaves the loaded rows in the
            ' Unchanged state.
            dats.AcceptChanges()

            ' A new column's cells start as DBNull, so every row is set to False explicitly so
            ' callers can read it as a Boolean.
            For Each r As DataRow In dats.Rows
                r.Item("ok") = False
            Next
            ' The second AcceptChanges makes the False values the baseline. Only rows the caller
            ' later ticks show up as Modified.
            dats.AcceptChanges()

            Return (dats)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the items of one checkbook sequence for a bank account, together with their derived
    ''' amounts and classification. When Cheque is greater than zero, only that cheque's items are
    ''' returned; with zero or a negative value, all cheques of the sequence are returned.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles_Items(Codigo_Banco As String, Cuenta_Banco As String, Secuencia As Integer, Cheque As Integer) As DataTable
        ' codigo, descripcion and tipo follow the precedence partida, then codigo_concepto, then
        ' cuenta. For example, an item with empty partida and concept 15 gives codigo "15", tipo
        ' "CONCEPTO" and the concept's description. With an account-currency code other than '01',
        ' importe 100 at tipo_cambio 3.5 gives importe_soles 350 and importe_dolares 100. The
        ' chart of accounts used for cuenta descriptions is the one assigned to the company for
        ' the year of the cheque's fecha_emision.
        Dim Sql As String = "SELECT a.codigo_banco,a.cuenta_banco,a.secuencia,a.cheque,a.item,a.glosa,a.tipo_cambio,a.importe,ISNULL(a.cuenta,'') AS cuenta,a.dh,ISNULL(a.partida,'') AS partida,ISNULL(a.dtc,0.0) AS dtc,ISNULL(a.codigo_concepto,0) AS codigo_concepto,a.tipo_persona,a.idpersona,b.persona,ISNULL((c.abreviado + ' ' + a.documento),'') AS doc,ISNULL(a.codigo_documento,'') AS codigo_documento,ISNULL(a.documento,'') AS documento,ISNULL(a.idprovision,0) AS idprovision,a.codigo_moneda,ISNULL(a.codigo_banco_ref,'') AS codigo_banco_ref,ISNULL(a.cuenta_banco_ref,'') AS cuenta_banco_ref,ISNULL(a.centro_costo,'') AS centro_costo,ISNULL(a.no_registrado,'N') AS no_registrado,ISNULL(a.es_detraccion,'N') AS es_detraccion,a.analitico_contable,ISNULL(a.tipo_cambio_original,0.0) AS tipo_cambio_original,ISNULL(a.transferencia,'N') AS transferencia,ISNULL(a.adelanto,'N') AS adelanto,ISNULL(d.idauditoria,0) AS idauditoria_provision,importe_soles=CASE WHEN e.codigo_moneda='01' THEN a.importe ELSE a.importe*a.tipo_cambio END,importe_dolares=CASE WHEN e.codigo_moneda='02' THEN a.importe ELSE a.importe/a.tipo_cambio END,ISNULL(f.partida_nombre,'') AS partida_nombre,ISNULL(a.retencion,0.0) AS retencion,ISNULL(a.retencion_soles,0.0) AS retencion_soles,ISNULL(a.retencion_dolares,0.0) AS retencion_dolares,codigo=CASE WHEN ISNULL(a.partida,'')='' THEN CASE WHEN ISNULL(a.codigo_concepto,0)=0 THEN CASE WHEN ISNULL(a.cuenta,'')='' THEN '' ELSE ISNULL(a.cuenta,'') END ELSE CAST(a.codigo_concepto AS VARCHAR) END ELSE ISNULL(a.partida,'') END,descripcion=CASE WHEN ISNULL(a.partida,'')='' THEN CASE WHEN ISNULL(a.codigo_concepto,0)=0 THEN CASE WHEN ISNULL(a.cuenta,'')='' THEN '' ELSE ISNULL(h.descripcion,'') END ELSE ISNULL(j.descripcion,'') END ELSE ISNULL(f.partida_nombre,'') END,tipo=CASE WHEN ISNULL(a.partida,'')='' THEN CASE WHEN ISNULL(a.codigo_concepto,0)=0 THEN CASE WHEN ISNULL(a.cuenta,'')='' THEN '' ELSE 'CUENTA' END ELSE 'CONCEPTO' END ELSE 'PARTIDA' END,ISNULL(a.flag_fondo_garantia,'N') AS flag_fondo_garantia,ISNULL(a.redondeo_soles,0.0) AS redondeo_soles,ISNULL(a.redondeo_dolares,0.0) AS redondeo_dolares,redondeo=CASE WHEN e.codigo_moneda='02' THEN ISNULL(a.redondeo_dolares,0.0) ELSE ISNULL(a.redondeo_soles,0.0) END,ISNULL(a.idanexo,0) AS idanexo,ISNULL(i.anexo,'') AS anexo,ISNULL(a.idtransaccion,0) AS idtransaccion FROM detalle_chequera_item a LEFT JOIN m_personas b ON a.idpersona=b.idpersona LEFT JOIN documentos c ON a.codigo_documento=c.codigo_documento LEFT JOIN cabecera_provision d ON a.idprovision=d.idprovision LEFT JOIN m_cuentabanco e ON a.idempresa=e.idempresa AND a.codigo_banco=e.codigo_banco AND a.cuenta_banco=e.cuenta_banco LEFT JOIN m_partidas f ON a.partida=f.partida LEFT JOIN concepto_contable j ON a.codigo_concepto=j.codigo_concepto LEFT JOIN detalle_chequera x ON a.idempresa=x.idempresa AND a.codigo_banco=x.codigo_banco AND a.cuenta_banco=x.cuenta_banco AND a.secuencia=x.secuencia AND a.cheque=x.cheque LEFT JOIN plan_contable_empresa_anio z ON a.idempresa=z.idempresa AND YEAR(x.fecha_emision)=z.anio LEFT JOIN plan_contable h ON a.cuenta=h.cuenta AND z.idplancontable=h.idplancontable LEFT JOIN plan_contable_anexo i ON a.idanexo=i.idanexo WHERE a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND a.codigo_banco=@codigo_banco AND a.cuenta_banco=@cuenta_banco AND a.secuencia='" & Secuencia & "' "
        ' The cheque number is concatenated into the text as a quoted literal, unlike the bank and
        ' account, which are parameters.
        If Cheque > 0 Then
            Sql += "AND a.cheque='" & Cheque & "'"
        End If

        Dim Db As New SqlDatabase(General.Conexion)
        Dim DbBuild As DbCommand = Db.GetSqlStringCommand(Sql)
        ' A Nothing bank or account is sent as an empty string, which matches no stored code
        ' rather than failing.
        Db.AddInParameter(DbBuild, "@codigo_banco", DbType.String, If(Codigo_Banco, ""))
        Db.AddInParameter(DbBuild, "@cuenta_banco", DbType.String, If(Cuenta_Banco, ""))

        Try
            DbBuild.CommandTimeout = 100000000
            Return (Db.ExecuteDataSet(DbBuild).Tables(0))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts the cheques with the given company, bank, account, sequence and number. Because that
    ''' combination identifies one cheque, the result shows whether the cheque already exists.
    ''' </summary>
    Public Shared Function Contar_Registro(Codigo_Banco As String, Cuenta_Banco As String, Secuencia As Integer, Cheque As Integer) As Integer
        Dim Sql As String = "SELECT COUNT(cheque) FROM detalle_chequera WHERE idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND secuencia='" & Secuencia & "' AND cheque='" & Cheque & "'"
        Dim Db As New SqlDatabase(General.Conexion)
        Dim DbBuild As DbCommand = Db.GetSqlStringCommand(Sql)
        Db.AddInParameter(DbBuild, "@codigo_banco", DbType.String, If(Codigo_Banco, ""))
        Db.AddInParameter(DbBuild, "@cuenta_banco", DbType.String, If(Cuenta_Banco, ""))
        Try
            DbBuild.CommandTimeout = 100000000
            ' The scalar COUNT result is converted implicitly to the Integer return type.
            Return Db.ExecuteScalar(DbBuild)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts the items of one cheque that are tied to a compensation or a liquidation, meaning
    ''' either id is greater than zero. The query treats NULL ids as 0.
    ''' </summary>
    Public Shared Function Contar_Registro_A_Rendir(Codigo_Banco As String, Cuenta_Banco As String, Secuencia As Integer, Cheque As Integer) As Integer
        Dim Sql As String = "SELECT COUNT(idcompensacion) FROM detalle_chequera_item WHERE idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND secuencia='" & Secuencia & "' AND cheque='" & Cheque & "' AND (ISNULL(idcompensacion,0)>0 OR ISNULL(idliquidacion,0)>0)"
        Dim Db As New SqlDatabase(General.Conexion)
        Dim DbBuild As DbCommand = Db.GetSqlStringCommand(Sql)
        Db.AddInParameter(DbBuild, "@codigo_banco", DbType.String, If(Codigo_Banco, ""))
        Db.AddInParameter(DbBuild, "@cuenta_banco", DbType.String, If(Cuenta_Banco, ""))
        Try
            DbBuild.CommandTimeout = 100000000
            Return Db.ExecuteScalar(DbBuild)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a checkbook header and all its cheques inside one transaction. It also writes an
    ''' audit record and an INSERT audit movement for the header and for each cheque. It returns
    ''' True only if every step succeeds and the batch inserted exactly one row per detail;
    ''' otherwise the transaction is rolled back and False is returned. Database errors roll back
    ''' and are rethrown.
    ''' </summary>
    Public Shared Function Nuevo(BE As BusinessEntities.Chequera_BE) As Boolean
        Dim DbBuild, DbBuildTemp As DbCommand
        Dim Db As New SqlDatabase(General.Conexion)
        Dim Correlativo As Integer = 0
        Dim Correlativo2 As Integer = 0
        Dim Sql As String = ""
        Dim SqlTemp As String = ""
        Dim Conexion As DbConnection
        Dim Transaccion As DbTransaction
        Dim Datos As DbDataReader
        ' Holds each detail's Es_Diferido value in loop order, so that index i feeds parameter
        ' @es_diferido(i+1) of the batch insert.
        Dim Diferidos As New List(Of String)
        Try
            ' Returns anywhere inside this Using block still dispose the connection, so only the
            ' transaction has to be ended explicitly on each path.
            Conexion = Db.CreateConnection
            Using Conexion
                Conexion.Open()
                Transaccion = Conexion.BeginTransaction
                Try

                    ' An existing audit id on the entity is reused, and a new audit record is
                    ' created only when it is 0.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_CHEQUERA", Transaccion)
                    End If

                    ' An audit id of 0 or less, or a failed movement insert, skips everything and
                    ' falls through to the rollback at the end.
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, Auditoria_DAO.Tipo_movimiento.INSERT, "CREACION DE CHEQUERAS", Transaccion) Then
                            ' Reads the highest existing sequence for this bank account to derive
                            ' the next one. Because this happens inside the transaction, the read
                            ' and the insert below are committed or discarded together.
                            Sql = "SELECT TOP 1 secuencia FROM cabecera_chequera WHERE codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' ORDER BY secuencia DESC"
                            DbBuild = Db.GetSqlStringCommand(Sql)
                            Db.AddInParameter(DbBuild, "@codigo_banco", DbType.String, If(BE.Codigo_Banco, ""))
                            Db.AddInParameter(DbBuild, "@cuenta_banco", DbType.String, If(BE.Cuenta_Banco, ""))
                            DbBuild.CommandTimeout = 100000000
                            Datos = Db.ExecuteReader(DbBuild, Transaccion)

                            Using Datos
                                ' TOP 1 limits the reader to one row, so the loop assigns
                                ' Correlativo once. For example, existing sequences 1, 2 and 3
                                ' give Correlativo 4; an account with no checkbooks gives 1.
                                If Datos.HasRows Then
                                    While Datos.Read
                                        Correlativo = Datos.Item("secuencia") + 1
                                    End While
                                Else
                                    Correlativo = 1
                                End If
                                Datos.Close()
                            End Using

                            DbBuild.Dispose()

                            Sql = ""
                            ' The new header starts with cheque_actual 0, en_uso 'S' and anulado
                            ' 'N'. The header's diferido flag and default flag come from BE as
                            ' parameters.
                            Sql = Sql + "INSERT INTO cabecera_chequera (idempresa,codigo_banco,cuenta_banco,secuencia,cheque_inicio,cheque_fin,cheque_actual,en_uso,anulado,es_diferido,fecha_creacion,usuario_creacion,"
                            Sql = Sql + "maquina_creacion,idauditoria,flag_predeterminado) VALUES ('" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "',@codigo_banco,"
                            Sql = Sql + "@cuenta_banco,'" & Correlativo & "','" & BE.Cheque_Inicio & "','" & BE.Cheque_Fin & "','0','S','N',"
                            Sql = Sql + "@es_diferido,'" & Definiciones.MiFecha(Now) & "','" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "',"
                            Sql = Sql + "'" & Definiciones.Maquina() & "','" & BE.IdAuditoria & "',@flag_predeterminado) "

                            DbBuild = Db.GetSqlStringCommand(Sql)
                            Db.AddInParameter(DbBuild, "@codigo_banco", DbType.String, If(BE.Codigo_Banco, ""))
                            Db.AddInParameter(DbBuild, "@cuenta_banco", DbType.String, If(BE.Cuenta_Banco, ""))
                            Db.AddInParameter(DbBuild, "@es_diferido", DbType.String, If(BE.Es_Diferido, ""))
                            Db.AddInParameter(DbBuild, "@flag_predeterminado", DbType.String, If(BE.Flag_Predeterminado, ""))
                            DbBuild.CommandTimeout = 100000000
                            ' Exactly one inserted row is required. Any other count skips the
                            ' cheques and ends in rollback.
                            If Db.ExecuteNonQuery(DbBuild, Transaccion) = 1 Then
                                ' Marking this checkbook as default clears the flag on every other
                                ' sequence of the same bank account, so at most one checkbook per
                                ' account stays marked by this path.
                                If BE.Flag_Predeterminado = "S" Then
                                    Sql = ""
                                    DbBuild.Dispose()
                                    Sql = "UPDATE cabecera_chequera SET flag_predeterminado='N' WHERE idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND secuencia<>'" & Correlativo & "' AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco"
                                    DbBuild = Db.GetSqlStringCommand(Sql)
                                    Db.AddInParameter(DbBuild, "@codigo_banco", DbType.String, If(BE.Codigo_Banco, ""))
                                    Db.AddInParameter(DbBuild, "@cuenta_banco", DbType.String, If(BE.Cuenta_Banco, ""))
                                    DbBuild.CommandTimeout = 100000000
                                    Db.ExecuteNonQuery(DbBuild, Transaccion)
                                End If

                                ' All cheque inserts are collected into a single multi-statement
                                ' batch and executed once after the loop.
                                SqlTemp = ""
                                'INSERCION DE CHEQUES
                                For Each Det As BusinessEntities.Chequera_BE.DetalleBE In BE.Detalles
                                    ' Correlativo2 counts the details processed so far. It numbers
                                    ' the per-cheque parameters and is later compared with the
                                    ' rows affected.
                                    Correlativo2 += 1

                                    ' As with the header, a detail's existing audit id is kept,
                                    ' and a new one is created only when it is 0.
                                    If Det.IdAuditoria = 0 Then
                                        Det.IdAuditoria = Auditoria_DAO.Nuevo("DETALLE_CHEQUERA", Transaccion)
                                    End If

                                    If Det.IdAuditoria > 0 Then
                                        If Auditoria_DAO.Nuevo_Movimientos(Det.IdAuditoria, Auditoria_DAO.Tipo_movimiento.INSERT, "CREACION DE CHEQUES", Transaccion) Then

                                            ' Each cheque is inserted with zero amounts, every
                                            ' status flag 'N' and codigo_estado '09'. Only the
                                            ' bank, account, sequence, cheque number, diferido
                                            ' flag and audit data vary.
                                            SqlTemp = SqlTemp + "INSERT INTO detalle_chequera (idempresa,codigo_banco,cuenta_banco,secuencia,cheque,"
                                            SqlTemp = SqlTemp + "importe,tipo_cambio,imprimio_cheque,imprimio_voucher,flag_emitido,flag_autorizado,flag_anulado,"
                                            SqlTemp = SqlTemp + "es_diferido,entregado,detraccion,recibo,detalle_glosa,flag_contabilizado,imprime_responsable,"
                                            SqlTemp = SqlTemp + "flag_liquidacion,flag_firmado,flag_conciliado,aplicar_retencion_igv,importe_retencion,"
                                            SqlTemp = SqlTemp + "forzar_retencion_igv,fecha_creacion,usuario_creacion,maquina_creacion,idauditoria,codigo_estado"
                                            SqlTemp = SqlTemp + ") VALUES ('" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "',@codigo_banco,@cuenta_banco,'" & Correlativo & "','" & Det.Cheque & "',"
                                            SqlTemp = SqlTemp + "'0.0','0.0','N','N','N','N','N',"
                                            ' Each statement refers to its own diferido parameter,
                                            ' e.g. the third detail uses @es_diferido3, so the
                                            ' values do not collide within the batch.
                                            SqlTemp = SqlTemp + "@es_diferido" & Correlativo2 & ",'N','N','N','N','N','N','N','N','N','N',"
                                            SqlTemp = SqlTemp + "'0.0','N','" & Definiciones.MiFecha(Now) & "','" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "',"
                                            SqlTemp = SqlTemp + "'" & Definiciones.Maquina() & "','" & Det.IdAuditoria & "','09'); "
                                            ' A Nothing Es_Diferido is stored as an empty string,
                                            ' and added in the same order as Correlativo2 so the
                                            ' numbering lines up.
                                            Diferidos.Add(If(Det.Es_Diferido, ""))

                                        Else
                                            ' A failed audit step for any single cheque abandons
                                            ' the whole checkbook, including the header already
                                            ' inserted.
                                            Transaccion.Rollback()
                                            Return False
                                        End If
                                    Else
                                        Transaccion.Rollback()
                                        Return False
                                    End If

                                Next

                                DbBuildTemp = Db.GetSqlStringCommand(SqlTemp)
                                Db.AddInParameter(DbBuildTemp, "@codigo_banco", DbType.String, If(BE.Codigo_Banco, ""))
                                Db.AddInParameter(DbBuildTemp, "@cuenta_banco", DbType.String, If(BE.Cuenta_Banco, ""))
                                ' The batch parameters are numbered from 1 to match the names
                                ' written in the loop above.
                                For i As Integer = 0 To Diferidos.Count - 1
                                    Db.AddInParameter(DbBuildTemp, "@es_diferido" & (i + 1), DbType.String, Diferidos(i))
                                Next
                                DbBuildTemp.CommandTimeout = 100000000
                                ' Each statement inserts one row, so the total rows affected must
                                ' equal the number of details. For example, three details must
                                ' report 3 before the transaction is committed.
                                If Db.ExecuteNonQuery(DbBuildTemp, Transaccion) = Correlativo2 Then
                                    Transaccion.Commit()
                                    Return True
                                End If

                            End If

                        End If
                    End If

                    ' Reached when any check above fails without throwing. Nothing written in this
                    ' call is kept.
                    Transaccion.Rollback()
                    Return False
                Catch ex As Exception
                    ' The rollback happens before the rethrow, so a database error leaves neither
                    ' the header nor any cheques behind.
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
