Imports Microsoft.VisualBasic
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Configuration

''' <summary>
''' Keeps the receipt-document headers and their detail lines for the company named by the
''' "idempresa" app setting. Reads return DataTables or a filled Documento_Recepcion_BE, and writes
''' build SQL text and run it through Enterprise Library. Each write first gets or creates an audit
''' record through Auditoria_DAO, logs a movement with a numeric code, and only then changes the
''' header. Nuevo, Actualiza, Rechaza, Anula, Extorna and ReEnvia open and finish their own
''' transaction. Programa, Quita_Programa and Procesa join a transaction the caller passes in and
''' never commit or roll it back, so the caller decides the outcome of the whole batch.
''' </summary>
Public Class Documento_Recepcion_DAO
    ''' <summary>
    ''' Returns one row per header of the configured company, with joined lookup names and money
    ''' columns already split by currency. Fecha_Inicio and Fecha_Fin narrow by emission date only
    ''' when both are set. Filtro is appended as an extra raw SQL condition. The result gains an
    ''' unbound Boolean "ok" column set to False on every row.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera(Fecha_Inicio As Date, Fecha_Fin As Date, Filtro As String) As System.Data.DataTable
        ' Every amount column is 0.0 when flag_anulado is 'S'. Otherwise a row with codigo_moneda
        ' '02' fills only the dolares columns and a row with '01' fills only the soles columns;
        ' any other code leaves both at 0.0. A credit note (flag_notacredito 'S') turns its total
        ' negative, and the net and saldo columns start from that signed total. Worked example, a
        ' soles credit note with total 100, fondo 5, detraccion 10, a cuenta 20: total_soles is
        ' -100, neto_pagar_soles is -100-5-10 = -115, and saldo_soles is -115-20 = -135. The
        ' fondo, detraccion and a_cuenta columns are never negated.
        Dim Sql As String = "SELECT " & _
            "a.codigo_recepcion,a.fecha_emision,a.fecha_vencimiento,a.fecha_recepcion," & _
            "(b.abreviado + ' ' + a.documento) AS doc," & _
            "c.persona,e.abreviado AS mon,a.flag_cancelado,a.flag_programado,a.flag_anulado," & _
            "a.flag_procesado,d.estado,ISNULL(b.flag_notacredito,'N') AS flag_notacredito," & _
            "a.tipo_cambio,ISNULL(b.flag_rph,'N') AS flag_rph,ISNULL(a.flag_rechazado,'N') AS flag_rechazado," & _
            "a.glosa,a.codigo_estado,ISNULL(a.idauditoria,0) AS idauditoria,a.codigo_moneda,z.proyecto," & _
            "ISNULL(a.codigo_programacion,0) AS codigo_programacion,ISNULL(f.numeracion_proyecto,'') AS numeracion_proyecto," & _
            "ISNULL(a.obs_procesado,'') AS obs_procesado,ISNULL(a.obs_rechazado,'') AS obs_rechazado," & _
            "total_dolares=CASE WHEN ISNULL(a.flag_anulado,'N')='S' THEN 0.0 ELSE " & _
            "CASE WHEN a.codigo_moneda='02' THEN CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN a.total_dolares*-1 ELSE a.total_dolares END ELSE 0.0 END END," & _
            "total_soles=CASE WHEN ISNULL(a.flag_anulado,'N')='S' THEN 0.0 ELSE " & _
            "CASE WHEN a.codigo_moneda='01' THEN CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN a.total_soles*-1 ELSE a.total_soles END ELSE 0.0 END END," & _
            "fondo_garantia_dolares=CASE WHEN ISNULL(a.flag_anulado,'N')='S' THEN 0.0 ELSE " & _
            "CASE WHEN a.codigo_moneda='02' THEN a.fondo_garantia_dolares ELSE 0.0 END END," & _
            "fondo_garantia_soles=CASE WHEN ISNULL(a.flag_anulado,'N')='S' THEN 0.0 ELSE " & _
            "CASE WHEN a.codigo_moneda='01' THEN a.fondo_garantia_soles ELSE 0.0 END END," & _
            "detraccion_dolares=CASE WHEN ISNULL(a.flag_anulado,'N')='S' THEN 0.0 ELSE " & _
            "CASE WHEN a.codigo_moneda='02' THEN a.detraccion_dolares ELSE 0.0 END END," & _
            "detraccion_soles=CASE WHEN ISNULL(a.flag_anulado,'N')='S' THEN 0.0 ELSE " & _
            "CASE WHEN a.codigo_moneda='01' THEN a.detraccion_soles ELSE 0.0 END END," & _
            "neto_pagar_dolares=CASE WHEN ISNULL(a.flag_anulado,'N')='S' THEN 0.0 ELSE " & _
            "CASE WHEN a.codigo_moneda='02' THEN CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN a.total_dolares*-1 ELSE a.total_dolares END - " & _
            "a.fondo_garantia_dolares - a.detraccion_dolares ELSE 0.0 END END," & _
            "neto_pagar_soles=CASE WHEN ISNULL(a.flag_anulado,'N')='S' THEN 0.0 ELSE " & _
            "CASE WHEN a.codigo_moneda='01' THEN CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN a.total_soles*-1 ELSE a.total_soles END - " & _
            "a.fondo_garantia_soles - a.detraccion_soles ELSE 0.0 END END," & _
            "a_cuenta_dolares=CASE WHEN ISNULL(a.flag_anulado,'N')='S' THEN 0.0 ELSE " & _
            "CASE WHEN a.codigo_moneda='02' THEN a.a_cuenta_dolares ELSE 0.0 END END," & _
            "a_cuenta_soles=CASE WHEN ISNULL(a.flag_anulado,'N')='S' THEN 0.0 ELSE " & _
            "CASE WHEN a.codigo_moneda='01' THEN a.a_cuenta_soles ELSE 0.0 END END," & _
            "saldo_dolares=CASE WHEN ISNULL(a.flag_anulado,'N')='S' THEN 0.0 ELSE " & _
            "CASE WHEN a.codigo_moneda='02' THEN CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN a.total_dolares*-1 ELSE a.total_dolares END - " & _
            "a.fondo_garantia_dolares - a.detraccion_dolares - a.a_cuenta_dolares ELSE 0.0 END END," & _
            "saldo_soles=CASE WHEN ISNULL(a.flag_anulado,'N')='S' THEN 0.0 ELSE " & _
            "CASE WHEN a.codigo_moneda='01' THEN CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN a.total_soles*-1 ELSE a.total_soles END - " & _
            "a.fondo_garantia_soles - a.detraccion_soles - a.a_cuenta_soles ELSE 0.0 END END," & _
            "valor_venta_dolares=CASE WHEN ISNULL(a.flag_anulado,'N')='S' THEN 0.0 ELSE " & _
            "CASE WHEN a.codigo_moneda='02' THEN a.valor_venta_dolares ELSE 0.0 END END," & _
            "valor_venta_soles=CASE WHEN ISNULL(a.flag_anulado,'N')='S' THEN 0.0 ELSE " & _
            "CASE WHEN a.codigo_moneda='01' THEN a.valor_venta_soles ELSE 0.0 END END," & _
            "imp_renta_dolares=CASE WHEN ISNULL(a.flag_anulado,'N')='S' THEN 0.0 ELSE " & _
            "CASE WHEN a.codigo_moneda='02' THEN a.imp_renta_dolares ELSE 0.0 END END," & _
            "imp_renta_soles=CASE WHEN ISNULL(a.flag_anulado,'N')='S' THEN 0.0 ELSE " & _
            "CASE WHEN a.codigo_moneda='01' THEN a.imp_renta_soles ELSE 0.0 END END," & _
            "neto_dolares=CASE WHEN ISNULL(a.flag_anulado,'N')='S' THEN 0.0 ELSE " & _
            "CASE WHEN a.codigo_moneda='02' THEN a.valor_venta_dolares - a.imp_renta_dolares ELSE 0.0 END END," & _
            "neto_soles=CASE WHEN ISNULL(a.flag_anulado,'N')='S' THEN 0.0 ELSE " & _
            "CASE WHEN a.codigo_moneda='01' THEN a.valor_venta_soles - a.imp_renta_soles ELSE 0.0 END END " & _
            "FROM documentos_recepcion_cabecera a " & _
            "LEFT JOIN documentos b ON a.codigo_documento=b.codigo_documento " & _
            "LEFT JOIN m_personas c ON a.idpersona=c.idpersona " & _
            "LEFT JOIN m_estados d ON a.codigo_estado=d.codigo_estado " & _
            "LEFT JOIN m_moneda e ON a.codigo_moneda=e.codigo_moneda " & _
            "LEFT JOIN documentos_recepcion_programacion f ON ISNULL(a.codigo_programacion,0)=f.codigo_programacion " & _
            "LEFT JOIN proyectos z ON a.idproyecto=z.idproyecto " & _
            "WHERE a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
        ' The range is used only when both dates differ from Date.MinValue, so passing MinValue
        ' for either one drops the date filter entirely. VB's And evaluates both comparisons here.
        If Fecha_Inicio <> Date.MinValue And Fecha_Fin <> Date.MinValue Then
            ' The start is cut to midnight and the end is moved to 23:59 of its day. BETWEEN then
            ' includes the whole first day and the last day up to that minute.
            Sql = Sql & "AND a.fecha_emision BETWEEN '" & MiFecha(Fecha_Inicio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If
        ' Filtro is inserted after "AND " exactly as given, so it must be a complete SQL condition
        ' that uses this query's table aliases (a, b, c, d, e, f, z).
        If Filtro <> "" Then
            Sql = Sql & "AND " & Filtro
        End If
        Dim db As Database
        db = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(Sql)
        Dim TB As New DataTable
        Dim col As New DataColumn
        Try
            ' The Double literal is converted to the Integer 100000000, the number of seconds the
            ' command may run. The same setting appears on every command in this class.
            cmd.CommandTimeout = 1E+08
            ' ExecuteDataSet opens and closes its own connection; only the first result table is
            ' used.
            TB = db.ExecuteDataSet(cmd).Tables(0)
            ' Adds the "ok" column after loading, so it comes from the client and is never written
            ' back to the database.
            col = New DataColumn
            col.DataType = Type.GetType("System.Boolean")
            col.ColumnName = "ok"
            TB.Columns.Add(col)
            ' This AcceptChanges runs before any "ok" value is set; the second one below then
            ' marks the rows Unchanged again, so the False values do not show up as pending edits.
            TB.AcceptChanges()
            For Each dr As DataRow In TB.Rows
                dr("ok") = False
            Next
            TB.AcceptChanges()
            Return TB
        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the original message; the
            ' original exception type is not passed on.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the detail lines of one receipt. Amounts are shown in the currency of the header,
    ''' and per-line tax and total are derived from the header's porcentaje_igv.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(Codigo_Recepcion As Integer) As System.Data.DataTable
        ' The currency columns are picked by joining each line to its header. When the header's
        ' codigo_moneda is '02' the dolares fields are used; any other code, or no matching
        ' header, falls to the soles fields. impuesto = importe*(1+igv/100) - importe and total =
        ' importe + no_afecto + impuesto. With importe 200, no_afecto 10 and a decimal
        ' porcentaje_igv of 18.00: impuesto is 236 - 200 = 36 and total is 200 + 10 + 36 = 246.
        ' The raw soles/dolares columns are returned as well. dh defaults to 'D' when null.
        Dim Sql As String = "SELECT a.secuencia,a.partida,b.partida_nombre,ISNULL(a.dh,'D') AS dh," & _
            "ISNULL(a.glosa,'') AS glosa,a.cantidad,importe=CASE WHEN c.codigo_moneda='02' THEN a.importe_dolares ELSE a.importe_soles END," & _
            "no_afecto=CASE WHEN c.codigo_moneda='02' THEN a.no_afecto_dolares ELSE a.no_afecto_soles END," & _
            "pu=CASE WHEN c.codigo_moneda='02' THEN a.pu_dolares ELSE a.pu_soles END," & _
            "impuesto=CASE WHEN c.codigo_moneda='02' THEN ((a.importe_dolares * (1 + (c.porcentaje_igv / 100))) - a.importe_dolares) ELSE ((a.importe_soles * (1 + (c.porcentaje_igv / 100))) - a.importe_soles) END," & _
            "total=CASE WHEN c.codigo_moneda='02' THEN (a.importe_dolares + a.no_afecto_dolares + ((a.importe_dolares * (1 + (c.porcentaje_igv / 100))) - a.importe_dolares)) ELSE (a.importe_soles + a.no_afecto_soles + ((a.importe_soles * (1 + (c.porcentaje_igv / 100))) - a.importe_soles)) END," & _
            "ISNULL(a.centro_costo,'') AS centro_costo," & _
            "a.tipo_calculo,a.pu_soles,a.pu_dolares,a.importe_soles,a.importe_dolares,a.no_afecto_soles,a.no_afecto_dolares," & _
            "ISNULL(b.flag_detraccion,'N') AS flag_detraccion " & _
            "FROM documentos_recepcion_detalle a " & _
            "LEFT JOIN m_partidas b ON a.partida=b.partida " & _
            "LEFT JOIN documentos_recepcion_cabecera c ON a.codigo_recepcion=c.codigo_recepcion AND a.idempresa=c.idempresa " & _
            "WHERE a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND a.codigo_recepcion='" & Codigo_Recepcion & "'"
        Dim db As Database
        db = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            cmd.CommandTimeout = 1E+08
            ' The reader opens and closes its own connection, so this query runs outside any
            ' transaction held elsewhere.
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Inserts a new header plus all of its detail lines in one transaction and returns True only
    ''' when every insert hit the expected number of rows. On a False result or an exception the
    ''' transaction is rolled back. BE.IdAuditoria may be set here, and callers see that new value
    ''' on the entity even when the insert is then rolled back.
    ''' </summary>
    Public Shared Function Nuevo(BE As Documento_Recepcion_BE) As Boolean
        Dim db As Database
        db = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim cmd2 As DbCommand
        Dim Sql As String
        Dim Resultado As Integer
        Dim Codigo As Integer
        Dim Cantidad_Detalles As Integer = 0
        Codigo = 0
        Try
            Using cone As DbConnection = db.CreateConnection
                cone.Open()
                Dim tran As DbTransaction
                ' The audit record, the audit movement, the new code lookup and every INSERT all
                ' run on this single transaction, so they commit or roll back together.
                tran = cone.BeginTransaction
                Try
                    ' An IdAuditoria of 0 means the document has no audit record yet. The new id
                    ' is written back onto BE and stored in the header's idauditoria column.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("DOCUMENTOS_RECEPCION_CABECERA", tran)
                    End If
                    ' A non-positive id, or a movement insert that reports failure, skips straight
                    ' to the Rollback/Return False at the bottom.
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Glosa, tran) Then
                            ' The new codigo_recepcion is the company's current highest code plus
                            ' one. UPDLOCK with HOLDLOCK keep the read range locked until this
                            ' transaction ends, so two concurrent inserts cannot both read the
                            ' same maximum. Example: a highest code of 41 gives 42, and a company
                            ' with no rows gives 1.
                            Sql = "SELECT TOP 1 codigo_recepcion FROM documentos_recepcion_cabecera WITH (UPDLOCK, HOLDLOCK) " & _
                                "WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' " & _
                                "ORDER BY codigo_recepcion DESC"
                            cmd = db.GetSqlStringCommand(Sql)
                            cmd.CommandTimeout = 1E+08
                            Using r As DbDataReader = db.ExecuteReader(cmd, tran)
                                ' TOP 1 gives at most one row, so the loop assigns Codigo once.
                                If r.HasRows Then
                                    While r.Read
                                        Codigo = r.Item("codigo_recepcion") + 1
                                    End While
                                Else
                                    Codigo = 1
                                End If
                                r.Close()
                            End Using
                            cmd.Dispose()
                            Sql = ""
                            ' Column order here must match the value order built in the lines
                            ' below, one value per column. Many columns receive fixed starting
                            ' values instead of BE fields.
                            Sql = "INSERT INTO documentos_recepcion_cabecera " & _
                                 "(" & _
                                 "idempresa," & _
                                 "codigo_recepcion,tipo_persona,idpersona,codigo_documento,documento,fecha_emision,fecha_vencimiento," & _
                                 "fecha_recepcion,glosa,tipo_cambio,tiene_detraccion,porcentaje_detraccion,detraccion_soles,detraccion_dolares,tipo_cambio_detraccion," & _
                                 "valor_venta_soles,valor_venta_dolares,aplicar_retencion,porc_renta,imp_renta_soles,imp_renta_dolares," & _
                                 "porcentaje_igv,porcentaje_descuento,porcentaje_gasto_financiero,igv_soles,igv_dolares,retencion_igv_soles,retencion_igv_dolares,descuento_soles,descuento_dolares," & _
                                 "no_afecto_soles,no_afecto_dolares,sencico_soles,sencico_dolares,porcentaje_fondo_garantia,fondo_garantia_soles,fondo_garantia_dolares,total_soles," & _
                                 "total_dolares,importe_gasto_financiero_soles,importe_gasto_financiero_dolares,a_cuenta_soles,a_cuenta_dolares,a_cuentaa,impreso,calculo_manual," & _
                                 "observacion,flag_cancelado,flag_programado,codigo_moneda,idproyecto,codigo_forpag,total_a,flag_anulado,flag_procesado,codigo_estado," & _
                                 "partida,flag_fondo_garantia,flag_rechazado,idauditoria," & _
                                 "neto_pagar_soles,neto_pagar_dolares,codigo_detraccion,centro_costo" & _
                                 ") " & _
                                 "VALUES ('" & ConfigurationManager.AppSettings("idempresa") & "',"
                            ' tipo_persona is always stored as '2' for new documents, whatever
                            ' BE.Tipo_Persona holds.
                            Sql = Sql & "'" & Codigo & "','2','" & BE.IdPersona & "',"
                            Sql = Sql & "@codigo_documento,@documento,"
                            Sql = Sql & "'" & MiFecha(BE.Fecha_Emision.Date) & "',"
                            ' Date.MinValue marks an unset date and is stored as NULL. IIf
                            ' evaluates both branches, so MiFecha runs even when the NULL branch
                            ' is chosen.
                            Sql = Sql & "" & IIf(BE.Fecha_Vencimiento = Date.MinValue, "NULL", "'" & MiFecha(BE.Fecha_Vencimiento.Date) & "'") & ","
                            Sql = Sql & "" & IIf(BE.Fecha_Recepcion = Date.MinValue, "NULL", "'" & MiFecha(BE.Fecha_Recepcion.Date) & "'") & ","
                            Sql = Sql & "@glosa,'" & BE.Tipo_Cambio & "',@tiene_detraccion,"
                            Sql = Sql & "'" & BE.Porcentaje_Detraccion & "','" & BE.Detraccion_Soles & "',"
                            ' The detraccion exchange rate is always stored as 0.0 here.
                            Sql = Sql & "'" & BE.Detraccion_Dolares & "','0.0'," ' TIPO DE CAMBIO DE LA DETRACCION
                            Sql = Sql & "'" & BE.Valor_Venta_Soles & "','" & BE.Valor_Venta_Dolares & "',"
                            Sql = Sql & "@aplicar_retencion,'" & BE.Porc_Renta & "',"
                            Sql = Sql & "'" & BE.Imp_Renta_Soles & "','" & BE.Imp_Renta_Dolares & "',"
                            Sql = Sql & "'" & BE.Porcentaje_IGV & "'," ' PORCENTAJE DE IGV
                            ' Discount, financial-expense, IGV-retention, discount-amount and
                            ' sencico columns all start at zero on insert.
                            Sql = Sql & "'0.0','0.0'," 'PORCENTAJE DE DESCUENTO Y GASTO FINANCIERO
                            Sql = Sql & "'" & BE.IGV_Soles & "','" & BE.IGV_Dolares & "',"
                            Sql = Sql & "'0.0','0.0',"
                            Sql = Sql & "'0.0','0.0',"
                            Sql = Sql & "'" & BE.No_Afecto_Soles & "','" & BE.No_Afecto_Dolares & "'," 'NO AFECTO
                            Sql = Sql & "'0.0','0.0','" & BE.Porcentaje_Fondo_Garantia & "'," ' SENCICO
                            Sql = Sql & "'" & BE.Fondo_Garantia_Soles & "','" & BE.Fondo_Garantia_Dolares & "'," ' FONDO DE GARANTIA Y TOTAL
                            Sql = Sql & "'" & BE.Total_Soles & "','" & BE.Total_Dolares & "',"
                            Sql = Sql & "'0.0','0.0'," ' IMPORTE GASTO FINANCIERO
                            ' The a_cuenta amounts start at zero and impreso starts at 'N'. This
                            ' is why a new document's saldo in Listar_Todos_Cabecera equals its
                            ' neto_pagar.
                            Sql = Sql & "'0.0','0.0','0.0','N'," 'A CUENTA , A CUENTAA , IMPRESO
                            Sql = Sql & "@calculo_manual,'','N','N'," ' OBSERVACION , FLAG_CANCELADO , FLAG_PROGRAMADO
                            Sql = Sql & "@codigo_moneda," ' CODIGO_MONEDA
                            Sql = Sql & "" & IIf(BE.IdProyecto = 0, "NULL", "'" & CStr(BE.IdProyecto) & "'") & "," ' IDPROYECTO
                            ' In VB, Nothing = "" is True, so both an empty and a Nothing
                            ' Codigo_ForPag are stored as NULL. The same holds for Partida,
                            ' Codigo_Detraccion and Centro_Costo below.
                            Sql = Sql & "" & IIf(BE.Codigo_ForPag = "", "NULL", "@codigo_forpag") & "," ' CODIGO_FORPAG
                            ' Every new document starts with flag_anulado 'N', flag_procesado 'N'
                            ' and codigo_estado '09'. flag_rechazado is set to 'N' two lines
                            ' below.
                            Sql = Sql & "'0.0','N','N','09'," ' TOTAL_A | FLAG_ANULADO | FLAG_PROCESADO | CODIGO_ESTADO
                            Sql = Sql & "" & IIf(BE.Partida = "", "NULL", "@partida") & "," ' PARTIDA
                            Sql = Sql & "@flag_fondo_garantia,'N',"
                            Sql = Sql & "'" & BE.IdAuditoria & "'," 'IdAuditoria
                            Sql = Sql & "'" & BE.Neto_Pagar_Soles & "','" & BE.Neto_Pagar_Dolares & "'," ' NETO
                            Sql = Sql & "" & IIf(BE.Codigo_Detraccion = "", "NULL", "@codigo_detraccion") & "," ' CODIGO DE DETRACCION
                            Sql = Sql & "" & IIf(BE.Centro_Costo = "", "NULL", "@centro_costo") & ") "  'CENTRO COSTO
                            cmd = db.GetSqlStringCommand(Sql)
                            ' All twelve parameters are added even when the SQL uses NULL instead
                            ' of the placeholder. Each Nothing string is sent as "" through If(x,
                            ' "").
                            db.AddInParameter(cmd, "@codigo_documento", DbType.String, If(BE.Codigo_Documento, ""))
                            db.AddInParameter(cmd, "@documento", DbType.String, If(BE.Documento, ""))
                            db.AddInParameter(cmd, "@glosa", DbType.String, If(BE.Glosa, ""))
                            db.AddInParameter(cmd, "@tiene_detraccion", DbType.String, If(BE.Tiene_Detraccion, ""))
                            db.AddInParameter(cmd, "@aplicar_retencion", DbType.String, If(BE.Aplicar_Retencion, ""))
                            db.AddInParameter(cmd, "@calculo_manual", DbType.String, If(BE.Calculo_Manual, ""))
                            db.AddInParameter(cmd, "@codigo_moneda", DbType.String, If(BE.Codigo_Moneda, ""))
                            db.AddInParameter(cmd, "@codigo_forpag", DbType.String, If(BE.Codigo_ForPag, ""))
                            db.AddInParameter(cmd, "@partida", DbType.String, If(BE.Partida, ""))
                            db.AddInParameter(cmd, "@flag_fondo_garantia", DbType.String, If(BE.Flag_Fondo_Garantia, ""))
                            db.AddInParameter(cmd, "@codigo_detraccion", DbType.String, If(BE.Codigo_Detraccion, ""))
                            db.AddInParameter(cmd, "@centro_costo", DbType.String, If(BE.Centro_Costo, ""))
                            cmd.CommandTimeout = 1E+08
                            Resultado = db.ExecuteNonQuery(cmd, tran)
                            ' The header must insert exactly one row before any detail is written;
                            ' any other count rolls back.
                            If Resultado = 1 Then
                                Sql = ""
                                ' All detail INSERTs are joined into one batch separated by
                                ' semicolons and linked to the header through the new Codigo.
                                For Each DE As Documento_Recepcion_BE.DetalleBE In BE.Detalles
                                    Cantidad_Detalles = Cantidad_Detalles + 1
                                    Sql = Sql & "INSERT INTO documentos_recepcion_detalle (" & _
                                        "idempresa," & _
                                        "codigo_recepcion,secuencia," & _
                                        "dh,glosa," & _
                                        "porcentaje_descuento,cantidad," & _
                                        "pu_soles,pu_dolares," & _
                                        "importe_soles,importe_dolares," & _
                                        "no_afecto_soles,no_afecto_dolares," & _
                                        "descuento_soles,descuento_dolares,flete_soles,flete_dolares," & _
                                        "afecto_sencico,inafecto_igv,es_descuento," & _
                                        "centro_costo," & _
                                        "fecha_creacion,tipo_calculo," & _
                                        "detalle_impuesto,detalle_total," & _
                                        "partida) " & _
                                         "VALUES ('" & ConfigurationManager.AppSettings("idempresa") & "'," & _
                                        "'" & Codigo & "','" & CStr(DE.Secuencia) & "',"
                                    ' Text fields use placeholders numbered by the line's position
                                    ' in BE.Detalles (first line @dh1, second @dh2, and so on).
                                    ' This keeps the parameter names unique across the batch.
                                    Sql = Sql & "@dh" & Cantidad_Detalles & ",@glosa" & Cantidad_Detalles & ","
                                    Sql = Sql & "'0.0','" & CStr(DE.Cantidad) & "',"
                                    Sql = Sql & "'" & CStr(DE.PU_Soles) & "','" & CStr(DE.PU_Dolares) & "',"
                                    Sql = Sql & "'" & CStr(DE.Importe_Soles) & "','" & CStr(DE.Importe_Dolares) & "',"
                                    Sql = Sql & "'" & CStr(DE.No_Afecto_Soles) & "','" & CStr(DE.No_Afecto_Dolares) & "',"
                                    Sql = Sql & "'0.0','0.0','0.0','0.0',"
                                    Sql = Sql & "'N','N','N',"
                                    Sql = Sql & "" & IIf(DE.Centro_Costo = "", "NULL", "@centro_costo" & Cantidad_Detalles) & ","
                                    ' fecha_creacion is the client's current time at the moment
                                    ' the SQL is built.
                                    Sql = Sql & "'" & MiFecha(Now) & "','" & DE.Tipo_Calculo & "',"
                                    Sql = Sql & "'0.0','0.0',"
                                    Sql = Sql & "" & IIf(DE.Partida = "", "NULL", "@partida" & Cantidad_Detalles) & "); "
                                Next
                                ' A header with no detail lines is committed on its own; an empty
                                ' batch is never run.
                                If Cantidad_Detalles = 0 Then
                                    tran.Commit()
                                    Return True
                                End If
                                cmd2 = db.GetSqlStringCommand(Sql)
                                Dim Numero As Integer = 0
                                ' This loop walks BE.Detalles in the same order as the build loop,
                                ' so Numero gives the same suffix that Cantidad_Detalles gave to
                                ' each placeholder.
                                For Each DE As Documento_Recepcion_BE.DetalleBE In BE.Detalles
                                    Numero = Numero + 1
                                    db.AddInParameter(cmd2, "@dh" & Numero, DbType.String, If(DE.DH, ""))
                                    db.AddInParameter(cmd2, "@glosa" & Numero, DbType.String, If(DE.Glosa, ""))
                                    db.AddInParameter(cmd2, "@centro_costo" & Numero, DbType.String, If(DE.Centro_Costo, ""))
                                    db.AddInParameter(cmd2, "@partida" & Numero, DbType.String, If(DE.Partida, ""))
                                Next
                                cmd2.CommandTimeout = 1E+08
                                Resultado = db.ExecuteNonQuery(cmd2, tran)
                                ' ExecuteNonQuery returns the total rows inserted across the
                                ' batch. Three details must report 3, or the header and everything
                                ' else is rolled back.
                                If Resultado = Cantidad_Detalles Then
                                    tran.Commit()
                                    Return True
                                End If
                            End If
                        End If
                    End If
                    ' Reached when the audit step, the header insert or the detail count did not
                    ' succeed.
                    tran.Rollback()
                    Return False
                Catch ex As Exception
                    ' Rolls back before rethrowing; the outer Catch then wraps the message once
                    ' more.
                    tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Loads one header of the configured company into a new Documento_Recepcion_BE and turns each
    ''' NULL column into a default. A missing row returns an entity whose Codigo_Recepcion is 0
    ''' instead of Nothing.
    ''' </summary>
    Public Shared Function Obtener_Cabecera(Codigo_Recepcion As Integer) As Documento_Recepcion_BE
        Dim db As Database
        db = New SqlDatabase(General.Conexion)
        Dim Sql As String
        Dim cmd As DbCommand
        Dim BE As New Documento_Recepcion_BE
        Sql = "SELECT " & _
            "codigo_recepcion,tipo_persona,idpersona,codigo_documento,documento,fecha_emision,fecha_vencimiento,fecha_recepcion,glosa,tipo_cambio," & _
            "tiene_detraccion,porcentaje_detraccion,detraccion_soles,detraccion_dolares,flag_fondo_garantia,porcentaje_fondo_garantia,fondo_garantia_soles,fondo_garantia_dolares,codigo_moneda," & _
            "codigo_forpag,calculo_manual,flag_anulado,flag_procesado,flag_cancelado," & _
            "flag_programado,partida,aplicar_retencion,porc_renta,valor_venta_soles,valor_venta_dolares,igv_soles,igv_dolares,no_afecto_soles,no_afecto_dolares,total_soles,total_dolares," & _
            "idproyecto,porcentaje_igv,imp_renta_soles,imp_renta_dolares,fecha_programacion,flag_rechazado,idauditoria,idprovision," & _
            "neto_pagar_soles,neto_pagar_dolares,codigo_detraccion,centro_costo " & _
            "FROM documentos_recepcion_cabecera " & _
            "WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND codigo_recepcion='" & CStr(Codigo_Recepcion) & "'"
        cmd = db.GetSqlStringCommand(Sql)
        Try
            cmd.CommandTimeout = 1E+08
            ' The reader runs without a transaction on a connection the Database object opens for
            ' it, and that connection is closed when the reader is disposed.
            Using r As DbDataReader = db.ExecuteReader(cmd)
                If r.HasRows Then
                    ' If several rows matched, the fields of the last row read would remain in BE.
                    While r.Read
                        BE.Codigo_Recepcion = IIf(IsDBNull(r.Item("codigo_recepcion")) = True, 0, r.Item("codigo_recepcion"))
                        BE.Tipo_Persona = IIf(IsDBNull(r.Item("tipo_persona")) = True, 0, r.Item("tipo_persona"))
                        BE.IdPersona = IIf(IsDBNull(r.Item("idpersona")) = True, 0, r.Item("idpersona"))
                        BE.Codigo_Documento = IIf(IsDBNull(r.Item("codigo_documento")) = True, "", r.Item("codigo_documento"))
                        BE.Documento = IIf(IsDBNull(r.Item("documento")) = True, "", r.Item("documento"))
                        ' A NULL date becomes Nothing, which is Date.MinValue for a Date property.
                        ' Nuevo and Actualiza treat that same value as NULL, so an unset date
                        ' survives a load-and-save round trip.
                        BE.Fecha_Emision = IIf(IsDBNull(r.Item("fecha_emision")) = True, Nothing, r.Item("fecha_emision"))
                        BE.Fecha_Vencimiento = IIf(IsDBNull(r.Item("fecha_vencimiento")) = True, Nothing, r.Item("fecha_vencimiento"))
                        BE.Fecha_Recepcion = IIf(IsDBNull(r.Item("fecha_recepcion")) = True, Nothing, r.Item("fecha_recepcion"))
                        BE.Glosa = IIf(IsDBNull(r.Item("glosa")) = True, "", r.Item("glosa"))
                        BE.Tipo_Cambio = IIf(IsDBNull(r.Item("tipo_cambio")) = True, 0, r.Item("tipo_cambio"))
                        BE.Tiene_Detraccion = IIf(IsDBNull(r.Item("tiene_detraccion")) = True, "N", r.Item("tiene_detraccion"))
                        BE.Porcentaje_Detraccion = IIf(IsDBNull(r.Item("porcentaje_detraccion")) = True, 0, r.Item("porcentaje_detraccion"))
                        BE.Detraccion_Soles = IIf(IsDBNull(r.Item("detraccion_soles")) = True, 0, r.Item("detraccion_soles"))
                        BE.Detraccion_Dolares = IIf(IsDBNull(r.Item("detraccion_dolares")) = True, 0, r.Item("detraccion_dolares"))
                        BE.Flag_Fondo_Garantia = IIf(IsDBNull(r.Item("flag_fondo_garantia")) = True, "N", r.Item("flag_fondo_garantia"))
                        BE.Porcentaje_Fondo_Garantia = IIf(IsDBNull(r.Item("porcentaje_fondo_garantia")) = True, 0, r.Item("porcentaje_fondo_garantia"))
                        BE.Fondo_Garantia_Soles = IIf(IsDBNull(r.Item("fondo_garantia_soles")) = True, 0, r.Item("fondo_garantia_soles"))
                        BE.Fondo_Garantia_Dolares = IIf(IsDBNull(r.Item("fondo_garantia_dolares")) = True, 0, r.Item("fondo_garantia_dolares"))
                        ' A NULL currency defaults to '01', which Listar_Todos_Cabecera treats as
                        ' the soles currency.
                        BE.Codigo_Moneda = IIf(IsDBNull(r.Item("codigo_moneda")) = True, "01", r.Item("codigo_moneda"))
                        BE.Codigo_ForPag = IIf(IsDBNull(r.Item("codigo_forpag")) = True, "", r.Item("codigo_forpag"))
                        BE.Calculo_Manual = IIf(IsDBNull(r.Item("calculo_manual")) = True, "N", r.Item("calculo_manual"))
                        BE.Flag_Anulado = IIf(IsDBNull(r.Item("flag_anulado")) = True, "N", r.Item("flag_anulado"))
                        BE.Flag_Procesado = IIf(IsDBNull(r.Item("flag_procesado")) = True, "N", r.Item("flag_procesado"))
                        BE.Flag_Cancelado = IIf(IsDBNull(r.Item("flag_cancelado")) = True, "N", r.Item("flag_cancelado"))
                        BE.Flag_Programado = IIf(IsDBNull(r.Item("flag_programado")) = True, "N", r.Item("flag_programado"))
                        BE.Partida = IIf(IsDBNull(r.Item("partida")) = True, "", r.Item("partida"))
                        BE.Aplicar_Retencion = IIf(IsDBNull(r.Item("aplicar_retencion")) = True, "N", r.Item("aplicar_retencion"))
                        BE.Porc_Renta = IIf(IsDBNull(r.Item("porc_renta")) = True, 0, r.Item("porc_renta"))
                        BE.Valor_Venta_Soles = IIf(IsDBNull(r.Item("valor_venta_soles")) = True, 0, r.Item("valor_venta_soles"))
                        BE.Valor_Venta_Dolares = IIf(IsDBNull(r.Item("valor_venta_dolares")) = True, 0, r.Item("valor_venta_dolares"))
                        BE.IGV_Soles = IIf(IsDBNull(r.Item("igv_soles")) = True, 0, r.Item("igv_soles"))
                        BE.IGV_Dolares = IIf(IsDBNull(r.Item("igv_dolares")) = True, 0, r.Item("igv_dolares"))
                        BE.No_Afecto_Soles = IIf(IsDBNull(r.Item("no_afecto_soles")) = True, 0, r.Item("no_afecto_soles"))
                        BE.No_Afecto_Dolares = IIf(IsDBNull(r.Item("no_afecto_dolares")) = True, 0, r.Item("no_afecto_dolares"))
                        BE.Total_Soles = IIf(IsDBNull(r.Item("total_soles")) = True, 0, r.Item("total_soles"))
                        BE.Total_Dolares = IIf(IsDBNull(r.Item("total_dolares")) = True, 0, r.Item("total_dolares"))
                        BE.IdProyecto = IIf(IsDBNull(r.Item("idproyecto")) = True, 0, r.Item("idproyecto"))
                        BE.Porcentaje_IGV = IIf(IsDBNull(r.Item("porcentaje_igv")) = True, 0, r.Item("porcentaje_igv"))
                        BE.Imp_Renta_Soles = IIf(IsDBNull(r.Item("imp_renta_soles")) = True, 0, r.Item("imp_renta_soles"))
                        BE.Imp_Renta_Dolares = IIf(IsDBNull(r.Item("imp_renta_dolares")) = True, 0, r.Item("imp_renta_dolares"))
                        BE.Fecha_Programacion = IIf(IsDBNull(r.Item("fecha_programacion")) = True, Nothing, r.Item("fecha_programacion"))
                        BE.Flag_Rechazado = IIf(IsDBNull(r.Item("flag_rechazado")) = True, "N", r.Item("flag_rechazado"))
                        BE.IdAuditoria = IIf(IsDBNull(r.Item("idauditoria")) = True, 0, r.Item("idauditoria"))
                        BE.IdProvision = IIf(IsDBNull(r.Item("idprovision")) = True, 0, r.Item("idprovision"))
                        BE.Neto_Pagar_Soles = IIf(IsDBNull(r.Item("neto_pagar_soles")) = True, 0, r.Item("neto_pagar_soles"))
                        BE.Neto_Pagar_Dolares = IIf(IsDBNull(r.Item("neto_pagar_dolares")) = True, 0, r.Item("neto_pagar_dolares"))
                        BE.Codigo_Detraccion = IIf(IsDBNull(r.Item("codigo_detraccion")) = True, "", r.Item("codigo_detraccion"))
                        BE.Centro_Costo = IIf(IsDBNull(r.Item("centro_costo")) = True, "", r.Item("centro_costo"))
                    End While
                    Return BE
                Else
                    ' Callers can test Codigo_Recepcion = 0 to detect "not found".
                    BE.Codigo_Recepcion = 0
                    Return BE
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Finds the highest codigo_recepcion for one person, optionally narrowed by document type,
    ''' document number and a raw SQL condition; returns 0 when nothing matches.
    ''' </summary>
    Public Shared Function Obtener_Codigo_Recepcion(Tipo_Persona As Integer, IdPersona As Integer, Codigo_Documento As String, Documento As String, Filtro As String) As Integer
        Dim db As Database
        db = New SqlDatabase(General.Conexion)
        Dim Sql As String
        Dim cmd As DbCommand
        Dim Codigo As Integer
        Sql = "SELECT TOP 1 a.codigo_recepcion " & _
            "FROM documentos_recepcion_cabecera a " & _
            "LEFT JOIN documentos b ON a.codigo_documento=b.codigo_documento " & _
            "WHERE a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND a.tipo_persona='" & Tipo_Persona & "' AND a.idpersona='" & IdPersona & "' "
        ' An empty Codigo_Documento or Documento leaves that condition out instead of matching
        ' empty values.
        If Codigo_Documento <> "" Then
            Sql = Sql & "AND a.codigo_documento=@codigo_documento "
        End If
        If Documento <> "" Then
            Sql = Sql & "AND a.documento=@documento "
        End If
        If Filtro <> "" Then
            ' Filtro is appended as written and may refer to alias a (headers) or b (documentos).
            Sql = Sql & "AND " & Filtro & " "
        End If
        ' Descending order with TOP 1 makes the result the newest matching receipt code.
        Sql = Sql & "ORDER BY a.codigo_recepcion DESC"
        cmd = db.GetSqlStringCommand(Sql)
        ' Parameters are added only under the same conditions that added their placeholders.
        If Codigo_Documento <> "" Then
            db.AddInParameter(cmd, "@codigo_documento", DbType.String, Codigo_Documento)
        End If
        If Documento <> "" Then
            db.AddInParameter(cmd, "@documento", DbType.String, Documento)
        End If
        Codigo = 0
        Try
            cmd.CommandTimeout = 1E+08
            Using r As DbDataReader = db.ExecuteReader(cmd)
                If r.HasRows Then
                    While r.Read
                        Codigo = IIf(IsDBNull(r.Item("codigo_recepcion")) = True, 0, r.Item("codigo_recepcion"))
                    End While
                    Return Codigo
                Else
                    Codigo = 0
                    Return Codigo
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the partida of the detail line with the highest secuencia for the given receipt.
    ''' Returns "" when the receipt has no lines or that line's partida is NULL.
    ''' </summary>
    Public Shared Function Obener_Codigo_Top(Codigo_Recepcion As Integer) As String
        Dim db As Database
        db = New SqlDatabase(General.Conexion)
        Dim Sql As String
        Dim cmd As DbCommand
        Dim Codigo As String
        Sql = "SELECT TOP 1 partida AS codigo FROM documentos_recepcion_detalle a " & _
            "WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND codigo_recepcion='" & CStr(Codigo_Recepcion) & "' " & _
            "ORDER BY secuencia DESC"
        cmd = db.GetSqlStringCommand(Sql)
        Codigo = ""
        Try
            cmd.CommandTimeout = 1E+08
            Using r As DbDataReader = db.ExecuteReader(cmd)
                If r.HasRows Then
                    While r.Read
                        Codigo = IIf(IsDBNull(r.Item("codigo")) = True, "", r.Item("codigo"))
                    End While
                    Return Codigo
                Else
                    Codigo = ""
                    Return Codigo
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Rewrites an existing header and replaces all of its detail lines inside one transaction. The
    ''' header is located by BE.Codigo_Recepcion and the configured company. Returns True only when
    ''' the header update touched exactly one row and every new line was inserted.
    ''' </summary>
    Public Shared Function Actualiza(BE As Documento_Recepcion_BE) As Boolean
        Dim db As Database
        db = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim cmd2 As DbCommand
        Dim Sql As String
        Dim Resultado As Integer
        Dim Cantidad_Detalles As Integer = 0
        Try
            Using cone As DbConnection = db.CreateConnection
                cone.Open()
                Dim tran As DbTransaction
                tran = cone.BeginTransaction
                Try
                    ' As in Nuevo, a missing audit record is created and its id is stored back on
                    ' BE.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("DOCUMENTOS_RECEPCION_CABECERA", tran)
                    End If
                    If BE.IdAuditoria > 0 Then
                        ' Logs the change under movement code 2, where Nuevo uses 1, with BE.Glosa
                        ' as the text.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Glosa, tran) Then
                            ' Unlike Nuevo, this UPDATE never touches tipo_persona, the status
                            ' flags, codigo_estado or the a_cuenta amounts, so those keep their
                            ' stored values.
                            Sql = "UPDATE documentos_recepcion_cabecera SET " & _
                                "idpersona='" & CStr(BE.IdPersona) & "'," & _
                                "codigo_documento=@codigo_documento," & _
                                "documento=@documento," & _
                                "fecha_emision='" & MiFecha(BE.Fecha_Emision.Date) & "'," & _
                                "fecha_vencimiento=" & IIf(BE.Fecha_Vencimiento = Date.MinValue, "NULL", "'" & MiFecha(BE.Fecha_Vencimiento.Date) & "'") & "," & _
                                "fecha_recepcion=" & IIf(BE.Fecha_Recepcion = Date.MinValue, "NULL", "'" & MiFecha(BE.Fecha_Recepcion.Date) & "'") & "," & _
                                "glosa=@glosa," & _
                                "tipo_cambio='" & BE.Tipo_Cambio & "'," & _
                                "calculo_manual=@calculo_manual," & _
                                "tiene_detraccion=@tiene_detraccion," & _
                                "porcentaje_detraccion='" & BE.Porcentaje_Detraccion & "'," & _
                                "detraccion_soles='" & BE.Detraccion_Soles & "'," & _
                                "detraccion_dolares='" & BE.Detraccion_Dolares & "'," & _
                                "valor_venta_soles='" & BE.Valor_Venta_Soles & "'," & _
                                "valor_venta_dolares='" & BE.Valor_Venta_Dolares & "'," & _
                                "igv_soles='" & BE.IGV_Soles & "'," & _
                                "igv_dolares='" & BE.IGV_Dolares & "'," & _
                                "no_afecto_soles='" & BE.No_Afecto_Soles & "'," & _
                                "no_afecto_dolares='" & BE.No_Afecto_Dolares & "'," & _
                                "flag_fondo_garantia=@flag_fondo_garantia," & _
                                "porcentaje_fondo_garantia='" & BE.Porcentaje_Fondo_Garantia & "'," & _
                                "fondo_garantia_soles='" & CStr(BE.Fondo_Garantia_Soles) & "'," & _
                                "fondo_garantia_dolares='" & BE.Fondo_Garantia_Dolares & "'," & _
                                "total_soles='" & BE.Total_Soles & "'," & _
                                "total_dolares='" & BE.Total_Dolares & "'," & _
                                "codigo_moneda=@codigo_moneda," & _
                                "codigo_forpag=" & IIf(BE.Codigo_ForPag = "", "NULL", "@codigo_forpag") & "," & _
                                "partida=" & IIf(BE.Partida = "", "NULL", "@partida") & "," & _
                                "aplicar_retencion=@aplicar_retencion," & _
                                "porc_renta='" & BE.Porc_Renta & "'," & _
                                "imp_renta_soles='" & BE.Imp_Renta_Soles & "'," & _
                                "imp_renta_dolares='" & BE.Imp_Renta_Dolares & "'," & _
                                "neto_pagar_soles='" & BE.Neto_Pagar_Soles & "'," & _
                                "neto_pagar_dolares='" & BE.Neto_Pagar_Dolares & "'," & _
                                "idproyecto=" & IIf(BE.IdProyecto = 0, "NULL", "'" & CStr(BE.IdProyecto) & "'") & "," & _
                                "idauditoria='" & BE.IdAuditoria & "'," & _
                                "codigo_detraccion=" & IIf(BE.Codigo_Detraccion = "", "NULL", "@codigo_detraccion") & "," & _
                                "centro_costo=" & IIf(BE.Centro_Costo = "", "NULL", "@centro_costo") & " " & _
                                "WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND " & _
                                "codigo_recepcion='" & BE.Codigo_Recepcion & "'"
                            cmd = db.GetSqlStringCommand(Sql)
                            db.AddInParameter(cmd, "@codigo_documento", DbType.String, If(BE.Codigo_Documento, ""))
                            db.AddInParameter(cmd, "@documento", DbType.String, If(BE.Documento, ""))
                            db.AddInParameter(cmd, "@glosa", DbType.String, If(BE.Glosa, ""))
                            db.AddInParameter(cmd, "@calculo_manual", DbType.String, If(BE.Calculo_Manual, ""))
                            db.AddInParameter(cmd, "@tiene_detraccion", DbType.String, If(BE.Tiene_Detraccion, ""))
                            db.AddInParameter(cmd, "@flag_fondo_garantia", DbType.String, If(BE.Flag_Fondo_Garantia, ""))
                            db.AddInParameter(cmd, "@codigo_moneda", DbType.String, If(BE.Codigo_Moneda, ""))
                            db.AddInParameter(cmd, "@codigo_forpag", DbType.String, If(BE.Codigo_ForPag, ""))
                            db.AddInParameter(cmd, "@partida", DbType.String, If(BE.Partida, ""))
                            db.AddInParameter(cmd, "@aplicar_retencion", DbType.String, If(BE.Aplicar_Retencion, ""))
                            db.AddInParameter(cmd, "@codigo_detraccion", DbType.String, If(BE.Codigo_Detraccion, ""))
                            db.AddInParameter(cmd, "@centro_costo", DbType.String, If(BE.Centro_Costo, ""))
                            cmd.CommandTimeout = 1E+08
                            Resultado = db.ExecuteNonQuery(cmd, tran)
                            ' A count other than 1 means the receipt was not found (or matched
                            ' more than once) and leads to rollback.
                            If Resultado = 1 Then
                                Sql = ""
                                ' Old lines are deleted first and then all lines from BE.Detalles
                                ' are inserted again. Lines missing from BE are therefore removed,
                                ' and each line gets a fresh fecha_creacion.
                                Sql = "DELETE FROM documentos_recepcion_detalle WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' " & _
                                    "AND codigo_recepcion='" & BE.Codigo_Recepcion & "'"
                                cmd2 = db.GetSqlStringCommand(Sql)
                                cmd2.CommandTimeout = 1E+08
                                ' The number of deleted lines is not checked; a receipt that had
                                ' no lines is still valid here.
                                db.ExecuteNonQuery(cmd2, tran)
                                Sql = ""
                                cmd2.Dispose()
                                ' The batch is built exactly as in Nuevo, but uses the existing
                                ' BE.Codigo_Recepcion as the key.
                                For Each DE As Documento_Recepcion_BE.DetalleBE In BE.Detalles
                                    Cantidad_Detalles = Cantidad_Detalles + 1
                                    Sql = Sql & "INSERT INTO documentos_recepcion_detalle (" & _
                                        "idempresa," & _
                                        "codigo_recepcion,secuencia," & _
                                        "dh,glosa," & _
                                        "porcentaje_descuento,cantidad," & _
                                        "pu_soles,pu_dolares," & _
                                        "importe_soles,importe_dolares," & _
                                        "no_afecto_soles,no_afecto_dolares," & _
                                        "descuento_soles,descuento_dolares,flete_soles,flete_dolares," & _
                                        "afecto_sencico,inafecto_igv,es_descuento," & _
                                        "centro_costo," & _
                                        "fecha_creacion,tipo_calculo," & _
                                        "detalle_impuesto,detalle_total," & _
                                        "partida) " & _
                                        "VALUES ('" & ConfigurationManager.AppSettings("idempresa") & "'," & _
                                        "'" & BE.Codigo_Recepcion & "','" & CStr(DE.Secuencia) & "',"
                                    Sql = Sql & "@dh" & Cantidad_Detalles & ",@glosa" & Cantidad_Detalles & ","
                                    Sql = Sql & "'0.0','" & CStr(DE.Cantidad) & "',"
                                    Sql = Sql & "'" & CStr(DE.PU_Soles) & "','" & CStr(DE.PU_Dolares) & "',"
                                    Sql = Sql & "'" & CStr(DE.Importe_Soles) & "','" & CStr(DE.Importe_Dolares) & "',"
                                    Sql = Sql & "'" & CStr(DE.No_Afecto_Soles) & "','" & CStr(DE.No_Afecto_Dolares) & "',"
                                    Sql = Sql & "'0.0','0.0','0.0','0.0',"
                                    Sql = Sql & "'N','N','N',"
                                    Sql = Sql & "" & IIf(DE.Centro_Costo = "", "NULL", "@centro_costo" & Cantidad_Detalles) & ","
                                    Sql = Sql & "'" & MiFecha(Now) & "','" & DE.Tipo_Calculo & "',"
                                    Sql = Sql & "'0.0','0.0',"
                                    Sql = Sql & "" & IIf(DE.Partida = "", "NULL", "@partida" & Cantidad_Detalles) & "); "
                                Next
                                ' An empty BE.Detalles commits the header update with all old
                                ' lines deleted.
                                If Cantidad_Detalles = 0 Then
                                    tran.Commit()
                                    Return True
                                End If
                                cmd2 = db.GetSqlStringCommand(Sql)
                                Dim Numero As Integer = 0
                                For Each DE As Documento_Recepcion_BE.DetalleBE In BE.Detalles
                                    Numero = Numero + 1
                                    db.AddInParameter(cmd2, "@dh" & Numero, DbType.String, If(DE.DH, ""))
                                    db.AddInParameter(cmd2, "@glosa" & Numero, DbType.String, If(DE.Glosa, ""))
                                    db.AddInParameter(cmd2, "@centro_costo" & Numero, DbType.String, If(DE.Centro_Costo, ""))
                                    db.AddInParameter(cmd2, "@partida" & Numero, DbType.String, If(DE.Partida, ""))
                                Next
                                cmd2.CommandTimeout = 1E+08
                                Resultado = db.ExecuteNonQuery(cmd2, tran)
                                ' Any mismatch between rows inserted and lines supplied rolls back
                                ' the header update and the delete as well.
                                If Resultado = Cantidad_Detalles Then
                                    tran.Commit()
                                    Return True
                                End If
                            End If
                        End If
                    End If
                    tran.Rollback()
                    Return False
                Catch ex As Exception
                    tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Marks every header in TB as scheduled under Codigo_Programacion for the given date, inside
    ''' the caller's transaction. Each row must have idauditoria and codigo_recepcion columns, as
    ''' the rows from Listar_Todos_Cabecera do. Returns True when the batched UPDATE touched exactly
    ''' one row per TB row. This method never commits or rolls back; that is left to the caller.
    ''' </summary>
    Public Shared Function Programa(Codigo_Programacion As Integer, Fecha As Date, Numeracion_Proyecto As String, TB As DataTable, ByVal transaction As System.Data.Common.DbTransaction) As Boolean
        Dim db As Database
        db = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim Sql As String = ""
        Dim Resultado As Integer = 0
        Try
            For Each dr As DataRow In TB.Rows
                ' A new audit id is written into the caller's DataRow, so TB is changed even if
                ' the caller later rolls back.
                If dr("idauditoria") = 0 Then
                    dr("idauditoria") = Auditoria_DAO.Nuevo("DOCUMENTOS_RECEPCION_CABECERA", transaction)
                End If
                If dr("idauditoria") > 0 Then
                    ' Movement code 10 gets text built from Numeracion_Proyecto and the date. CStr
                    ' formats that date with the current culture.
                    If Auditoria_DAO.Nuevo_Movimientos(dr("idauditoria"), 10, "PROGRAMACION DE PAGO Nº " & Numeracion_Proyecto & " PARA EL DIA " & CStr(Fecha.Date), transaction) Then
                        Resultado = Resultado + 1
                        ' One UPDATE per row is added to a single batch, and Resultado counts them
                        ' so the batch row total can be checked at the end.
                        Sql = Sql & "UPDATE documentos_recepcion_cabecera SET " & _
                            "idauditoria='" & dr("idauditoria") & "'," & _
                            "codigo_programacion='" & CStr(Codigo_Programacion) & "'," & _
                            "codigo_estado='09'," & _
                            "flag_programado='S'," & _
                            "fecha_programacion='" & MiFecha(Fecha.Date) & "' " & _
                            "WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND " & _
                            "codigo_recepcion='" & dr("codigo_recepcion") & "'; "
                    Else
                        ' Returns at once on the first audit failure. Movements already written
                        ' for earlier rows stay in the caller's transaction until the caller rolls
                        ' back.
                        Return False
                    End If
                Else
                    Return False
                End If
            Next
            cmd = db.GetSqlStringCommand(Sql)
            cmd.CommandTimeout = 1E+08
            ' Example: five rows in TB give five UPDATEs, and the batch must report 5 affected
            ' rows for True.
            Return db.ExecuteNonQuery(cmd, transaction) = Resultado
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reverses Programa for every row of TB inside the caller's transaction. It clears the
    ''' schedule link and date, sets flag_programado to 'N' and leaves codigo_estado at '09'. Rows
    ''' must have idauditoria and codigo_recepcion columns, and the commit is left to the caller.
    ''' </summary>
    Public Shared Function Quita_Programa(TB As DataTable, ByVal transaction As System.Data.Common.DbTransaction) As Boolean
        Dim db As Database
        db = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim Sql As String = ""
        Dim Resultado As Integer = 0
        Try
            For Each dr As DataRow In TB.Rows
                If dr("idauditoria") = 0 Then
                    dr("idauditoria") = Auditoria_DAO.Nuevo("DOCUMENTOS_RECEPCION_CABECERA", transaction)
                End If
                If dr("idauditoria") > 0 Then
                    ' Movement code 11 is also used by Extorna, which has a different description
                    ' text.
                    If Auditoria_DAO.Nuevo_Movimientos(dr("idauditoria"), 11, "EXTORNACION DE UN DOCUMENTO PROGRAMADO", transaction) Then
                        Resultado = Resultado + 1
                        Sql = Sql & "UPDATE documentos_recepcion_cabecera SET " & _
                            "idauditoria='" & dr("idauditoria") & "'," & _
                            "codigo_programacion=NULL," & _
                            "codigo_estado='09'," & _
                            "flag_programado='N'," & _
                            "fecha_programacion=NULL " & _
                            "WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND " & _
                            "codigo_recepcion='" & dr("codigo_recepcion") & "'; "
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Next
            cmd = db.GetSqlStringCommand(Sql)
            cmd.CommandTimeout = 1E+08
            ' True only when every queued UPDATE matched exactly one header.
            Return db.ExecuteNonQuery(cmd, transaction) = Resultado
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Marks one header as processed and links it to IdProvision, inside the caller's transaction.
    ''' codigo_estado becomes '14' and flag_procesado 'S'. Returns True when exactly one row
    ''' changed; no commit happens here.
    ''' </summary>
    Public Shared Function Procesa(IdProvision As Integer, Codigo_Recepcion As Integer, IdAuditoria As Integer, Obs_Procesado As String, ByVal transaction As System.Data.Common.DbTransaction) As Boolean
        Dim db As Database
        db = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim Sql As String = ""
        Try
            ' IdAuditoria is passed ByVal, so a newly created id reaches the database only through
            ' the UPDATE below and is not returned to the caller.
            If IdAuditoria = 0 Then
                IdAuditoria = Auditoria_DAO.Nuevo("DOCUMENTOS_RECEPCION_CABECERA", transaction)
            End If
            If IdAuditoria > 0 Then
                If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 7, Obs_Procesado, transaction) Then
                    ' The observation goes through a parameter; the numeric ids are written into
                    ' the SQL text.
                    Sql = "UPDATE documentos_recepcion_cabecera SET " & _
                        "idauditoria='" & CStr(IdAuditoria) & "'," & _
                        "codigo_estado='14'," & _
                        "flag_procesado='S'," & _
                        "obs_procesado=@obs_procesado," & _
                        "idprovision='" & CStr(IdProvision) & "' " & _
                        "WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND " & _
                        "codigo_recepcion='" & CStr(Codigo_Recepcion) & "' "
                    cmd = db.GetSqlStringCommand(Sql)
                    db.AddInParameter(cmd, "@obs_procesado", DbType.String, If(Obs_Procesado, ""))
                    cmd.CommandTimeout = 1E+08
                    Return db.ExecuteNonQuery(cmd, transaction) = 1
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Marks a header as rejected in its own transaction, with codigo_estado '26', flag_rechazado
    ''' 'S' and the given observation. It commits only when exactly one row changed; otherwise it
    ''' rolls back and returns False.
    ''' </summary>
    Public Shared Function Rechaza(Codigo_Recepcion As Integer, Obs_Rechazado As String, IdAuditoria As Integer) As Boolean
        Dim db As Database
        db = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim Sql As String = ""
        Try
            Using cone As DbConnection = db.CreateConnection
                cone.Open()
                Dim tran As DbTransaction
                tran = cone.BeginTransaction
                Try
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("DOCUMENTOS_RECEPCION_CABECERA", tran)
                    End If
                    If IdAuditoria > 0 Then
                        ' Movement code 9 stores the rejection observation as its text.
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 9, Obs_Rechazado, tran) Then
                            Sql = "UPDATE documentos_recepcion_cabecera SET " & _
                                "idauditoria='" & CStr(IdAuditoria) & "'," & _
                                "codigo_estado='26'," & _
                                "flag_rechazado='S'," & _
                                "obs_rechazado=@obs_rechazado " & _
                                "WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND " & _
                                "codigo_recepcion='" & CStr(Codigo_Recepcion) & "' "
                            cmd = db.GetSqlStringCommand(Sql)
                            db.AddInParameter(cmd, "@obs_rechazado", DbType.String, If(Obs_Rechazado, ""))
                            cmd.CommandTimeout = 1E+08
                            If db.ExecuteNonQuery(cmd, tran) = 1 Then
                                tran.Commit()
                                Return True
                            End If
                        End If
                    End If
                    tran.Rollback()
                    Return False
                Catch ex As Exception
                    tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Voids a header in its own transaction: codigo_estado '05', flag_anulado 'S' and
    ''' fecha_anulacion set to the client's current time. It also clears any payment schedule, so a
    ''' voided document no longer counts as scheduled. Listar_Todos_Cabecera then shows all of its
    ''' amounts as 0.0.
    ''' </summary>
    Public Shared Function Anula(Codigo_Recepcion As Integer, IdAuditoria As Integer) As Boolean
        Dim db As Database
        db = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim Sql As String = ""
        Try
            Using cone As DbConnection = db.CreateConnection
                cone.Open()
                Dim tran As DbTransaction
                tran = cone.BeginTransaction
                Try
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("DOCUMENTOS_RECEPCION_CABECERA", tran)
                    End If
                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 5, "ANULACION DEL DOCUMENTO", tran) Then
                            Sql = "UPDATE documentos_recepcion_cabecera SET " & _
                                "idauditoria='" & CStr(IdAuditoria) & "'," & _
                                "codigo_estado='05'," & _
                                "flag_anulado='S'," & _
                                "fecha_anulacion='" & MiFecha(Now) & "'," & _
                                "codigo_programacion=NULL," & _
                                "flag_programado='N'," & _
                                "fecha_programacion=NULL " & _
                                "WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND " & _
                                "codigo_recepcion='" & CStr(Codigo_Recepcion) & "' "
                            cmd = db.GetSqlStringCommand(Sql)
                            cmd.CommandTimeout = 1E+08
                            ' Commit happens only when exactly one header matched the company and
                            ' code.
                            If db.ExecuteNonQuery(cmd, tran) = 1 Then
                                tran.Commit()
                                Return True
                            End If
                        End If
                    End If
                    tran.Rollback()
                    Return False
                Catch ex As Exception
                    tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Undoes processing in one transaction: the header goes back to codigo_estado '09' with
    ''' flag_procesado 'N', its observation cleared and its provision link removed. Then the linked
    ''' provision and voucher are reversed through their own DAOs on the same transaction. All three
    ''' steps must succeed or everything rolls back.
    ''' </summary>
    Public Shared Function Extorna(Codigo_Recepcion As Integer, IdAuditoria As Integer, IdProvision As Integer, IdVoucher As Integer) As Boolean
        Dim db As Database
        db = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim Sql As String = ""
        Try
            Using cone As DbConnection = db.CreateConnection
                cone.Open()
                Dim tran As DbTransaction
                tran = cone.BeginTransaction
                Try
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("DOCUMENTOS_RECEPCION_CABECERA", tran)
                    End If
                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 11, "EXTORNACION DE UN DOCUMENTO PROCESADO", tran) Then
                            ' The header is reset before the provision and voucher calls. A
                            ' failure in either of those undoes this reset as well.
                            Sql = "UPDATE documentos_recepcion_cabecera SET " & _
                                "idauditoria='" & CStr(IdAuditoria) & "'," & _
                                "codigo_estado='09'," & _
                                "flag_procesado='N'," & _
                                "obs_procesado=''," & _
                                "idprovision=NULL " & _
                                "WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND " & _
                                "codigo_recepcion='" & CStr(Codigo_Recepcion) & "' "
                            cmd = db.GetSqlStringCommand(Sql)
                            cmd.CommandTimeout = 1E+08
                            If db.ExecuteNonQuery(cmd, tran) = 1 Then
                                ' The provision reversal gets fixed arguments besides IdProvision
                                ' and the shared transaction; any False result rolls back.
                                If Provision_DAO.Extorna(IdProvision, 0, "", "", 0, 0, False, tran) Then
                                    ' The voucher reversal runs last, and the commit follows only
                                    ' after it reports success.
                                    If Voucher_DAO.Extorna(IdVoucher, tran) Then
                                        tran.Commit()
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    tran.Rollback()
                    Return False
                Catch ex As Exception
                    tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sends a rejected header back into circulation in its own transaction: codigo_estado returns
    ''' to '09', the rejection flag and observation are cleared, and the new observation is kept in
    ''' obs_reenviado. Returns True only when exactly one row changed.
    ''' </summary>
    Public Shared Function ReEnvia(Codigo_Recepcion As Integer, IdAuditoria As Integer, Obs_ReEnviado As String) As Boolean
        Dim db As Database
        db = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim Sql As String = ""
        Try
            Using cone As DbConnection = db.CreateConnection
                cone.Open()
                Dim tran As DbTransaction
                tran = cone.BeginTransaction
                Try
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("DOCUMENTOS_RECEPCION_CABECERA", tran)
                    End If
                    If IdAuditoria > 0 Then
                        ' Movement code 12 records the resend, with the new observation as its
                        ' text.
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 12, Obs_ReEnviado, tran) Then
                            Sql = "UPDATE documentos_recepcion_cabecera SET " & _
                                "idauditoria='" & CStr(IdAuditoria) & "'," & _
                                "codigo_estado='09'," & _
                                "obs_reenviado=@obs_reenviado," & _
                                "flag_rechazado='N'," & _
                                "obs_rechazado='' " & _
                                "WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND " & _
                                "codigo_recepcion='" & CStr(Codigo_Recepcion) & "' "
                            cmd = db.GetSqlStringCommand(Sql)
                            db.AddInParameter(cmd, "@obs_reenviado", DbType.String, If(Obs_ReEnviado, ""))
                            cmd.CommandTimeout = 1E+08
                            If db.ExecuteNonQuery(cmd, tran) = 1 Then
                                tran.Commit()
                                Return True
                            End If
                        End If
                    End If
                    tran.Rollback()
                    Return False
                Catch ex As Exception
                    tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
