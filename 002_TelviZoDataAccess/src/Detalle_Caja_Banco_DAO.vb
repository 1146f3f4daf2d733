Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

''' <summary>
''' Shared functions that read and write the detalle_caja_banco header table and its
''' detalle_caja_banco_item lines on SQL Server through Enterprise Library's SqlDatabase. Each query
''' in the class is limited to the company id read from the idempresa application setting. Nuevo,
''' Actualiza, Anula and Cambio_Periodo each open one connection and one transaction. They pass that
''' transaction to the audit, provision, document, bank movement and voucher DAOs, so every related
''' row commits or rolls back with the header.
''' </summary>
Public Class Detalle_Caja_Banco_DAO
    ''' <summary>
    ''' Returns one row per header of the configured company, enriched through LEFT JOINs with
    ''' person, state, project, bank movement, voucher and account currency. Because every join is
    ''' LEFT, a header with missing related rows still appears, with NULLs or the ISNULL defaults in
    ''' those columns.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera(Fecha_Inicio As DateTime, Fecha_Fin As DateTime, Filtro As String) As DataTable
        Dim Query As String
        ' comprobante joins mes, codigo_libro and voucher with dashes. The ISNULL fallbacks give
        ' '00', '000' and '0000' segments wherever the inner expression is NULL. The join to
        ' movimiento_cuenta_banco matches on company, bank, account and movement number, so
        ' idauditoria_ctabco belongs to exactly the bank movement stored in this header.
        Query = "SELECT " _
                & "a.codigo_banco," _
                & "a.cuenta_banco," _
                & "a.cheque," _
                & "b.persona," _
                & "a.fecha," _
                & "ISNULL(a.importe,0.0) AS importe," _
                & "a.glosa," _
                & "ISNULL(a.codigo_estado,'') AS codigo_estado," _
                & "c.estado," _
                & "ISNULL(a.idauditoria,0) AS idauditoria," _
                & "d.proyecto," _
                & "ISNULL(a.movimiento_cuenta,0) AS movimiento_cuenta," _
                & "ISNULL(e.idauditoria,0) AS idauditoria_ctabco," _
                & "ISNULL(a.idvoucher,0) AS idvoucher," _
                & "ISNULL(dbo.FormatNum(f.voucher,'0000'),'0000') AS voucher," _
                & "(ISNULL(dbo.FormatNum(f.mes,'00'),'00')+'-'" _
                & "+ISNULL(f.codigo_libro,'000')+'-'" _
                & "+ISNULL(dbo.FormatNum(f.voucher,'0000'),'0000')) AS comprobante," _
                & "ISNULL(f.idauditoria,0) AS idauditoria_vou," _
                & "g.codigo_moneda " _
                & "FROM detalle_caja_banco a " _
                & "LEFT JOIN m_personas b " _
                & "ON a.idpersona=b.idpersona " _
                & "LEFT JOIN m_estados c " _
                & "ON a.codigo_estado=c.codigo_estado " _
                & "LEFT JOIN proyectos d " _
                & "ON a.idproyecto=d.idproyecto " _
                & "LEFT JOIN movimiento_cuenta_banco e " _
                & "ON a.idempresa=e.idempresa " _
                & "AND a.codigo_banco=e.codigo_banco " _
                & "AND a.cuenta_banco=e.cuenta_banco " _
                & "AND a.movimiento_cuenta=e.movimiento " _
                & "LEFT JOIN cabecera_voucher f " _
                & "ON a.idvoucher=f.idvoucher " _
                & "LEFT JOIN m_cuentabanco g ON " _
                & "a.idempresa=g.idempresa AND " _
                & "a.codigo_banco=g.codigo_banco AND " _
                & "a.cuenta_banco=g.cuenta_banco " _
                & "WHERE a.idempresa='" & Configuration.ConfigurationManager.AppSettings("idempresa") & "' "
        ' A DateTime compared with Nothing is compared with DateTime.MinValue. The date range is
        ' applied only when both bounds were given; if either is left unset, all dates are
        ' returned.
        If Fecha_Inicio <> Nothing And Fecha_Fin <> Nothing Then
            ' BETWEEN is inclusive. The upper bound is moved to 23:59 of Fecha_Fin's day so that
            ' rows dated later that day still match. For example, a Fecha_Fin holding 10:15
            ' becomes 23:59:00 of the same day, so a row stamped 23:30 is included and one stamped
            ' 23:59:30 is not.
            Query = Query & "AND a.fecha BETWEEN '" & MiFecha(Fecha_Inicio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If
        ' Filtro is appended verbatim after AND, so it must be a complete SQL predicate written
        ' against the aliases a to g used above. An empty string adds no condition, and so does
        ' Nothing, since VB treats Nothing as equal to "".
        If Filtro <> "" Then Query = Query & "AND " & Filtro
        ' Conexion is handed to the SqlDatabase constructor, which takes a connection string; each
        ' call builds its own database object.
        Dim db As New SqlDatabase(Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            ' CommandTimeout is measured in seconds, so this value keeps long reports from timing
            ' out in practice.
            cmd.CommandTimeout = 100000000
            ' ExecuteDataSet returns a DataSet, and only its first table, the result of the single
            ' SELECT, is handed back.
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As System.Exception
            ' The rethrow keeps only the message. Callers receive a plain System.Exception without
            ' the original exception type or stack trace.
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns every line that makes up one header, identified by bank, account and cheque. It
    ''' merges manually entered lines with the document and provision movements applied to the same
    ''' cheque. Actualiza, Anula and Cambio_Periodo all call it to learn which movements to reverse
    ''' or re-date.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(Codigo_Banco As String, Cuenta_Banco As String, Cheque As Integer) As DataTable
        Dim Query As String
        ' The query is three SELECTs joined by UNION ALL. Free lines from detalle_caja_banco_item
        ' are marked no_registrado 'S'. Document movements from movimiento_documento and provision
        ' movements from movimiento_provision are marked 'N', and they carry idtransaccion or
        ' idprovision. UNION ALL needs the same column count and order in every branch, so a new
        ' column must be added to all three SELECTs. In the first branch, codigo, descripcion and
        ' tipo take partida first, then codigo_concepto, then cuenta. For example, partida '' and
        ' concepto 7 give codigo '7', tipo 'CONCEPTO' and the concepto_contable description. The
        ' account description comes from the chart of accounts tied to the year of the header's
        ' fecha.
        Query = "SELECT " _
                & "a.codigo_banco," _
                & "a.cuenta_banco," _
                & "a.cheque," _
                & "a.item," _
                & "ISNULL(a.codigo_moneda,'') AS codigo_moneda," _
                & "ISNULL(a.glosa,'') AS glosa," _
                & "ISNULL(a.dh,'') AS dh," _
                & "ISNULL(a.importe,0.0) AS importe," _
                & "ISNULL(a.cuenta,'') AS cuenta," _
                & "ISNULL(a.partida,'') AS partida," _
                & "ISNULL(a.codigo_concepto,0) AS codigo_concepto," _
                & "ISNULL(a.tipo_persona,0) AS tipo_persona," _
                & "ISNULL(a.idpersona,0) AS idpersona," _
                & "ISNULL(a.idanexo,0) AS idanexo," _
                & "a.fecha_emision," _
                & "a.fecha_vence," _
                & "ISNULL(a.codigo_documento,'') AS codigo_documento," _
                & "ISNULL(a.documento,'') AS documento," _
                & "ISNULL(a.centro_costo,'') AS centro_costo," _
                & "ISNULL(a.analitico_contable,'') AS analitico_contable," _
                & "importe_soles=CASE " _
                & "WHEN e.codigo_moneda='01' THEN ISNULL(a.importe,0.0) " _
                & "ELSE ISNULL(a.importe,0.0)*x.tipo_cambio " _
                & "END," _
                & "importe_dolares=CASE " _
                & "WHEN e.codigo_moneda='02' THEN ISNULL(a.importe,0.0) " _
                & "ELSE ISNULL(a.importe,0.0)/x.tipo_cambio " _
                & "END," _
                & "codigo=CASE " _
                & "WHEN ISNULL(a.partida,'')='' " _
                & "THEN CASE " _
                & "WHEN ISNULL(a.codigo_concepto,0)=0 " _
                & "THEN CASE " _
                & "WHEN ISNULL(a.cuenta,'')='' " _
                & "THEN '' " _
                & "ELSE ISNULL(a.cuenta,'') " _
                & "END " _
                & "ELSE CAST(a.codigo_concepto AS VARCHAR) " _
                & "END " _
                & "ELSE ISNULL(a.partida,'') " _
                & "END," _
                & "descripcion=CASE " _
                & "WHEN ISNULL(a.partida,'')='' " _
                & "THEN CASE " _
                & "WHEN ISNULL(a.codigo_concepto,0)=0 " _
                & "THEN CASE " _
                & "WHEN ISNULL(a.cuenta,'')='' " _
                & "THEN '' " _
                & "ELSE ISNULL(h.descripcion,'') " _
                & "END " _
                & "ELSE ISNULL(j.descripcion,'') " _
                & "END " _
                & "ELSE ISNULL(f.partida_nombre,'') " _
                & "END," _
                & "tipo=CASE " _
                & "WHEN ISNULL(a.partida,'')='' " _
                & "THEN CASE " _
                & "WHEN ISNULL(a.codigo_concepto,0)=0 " _
                & "THEN CASE " _
                & "WHEN ISNULL(a.cuenta,'')='' " _
                & "THEN '' " _
                & "ELSE 'CUENTA' " _
                & "END " _
                & "ELSE 'CONCEPTO' " _
                & "END " _
                & "ELSE 'PARTIDA' " _
                & "END," _
                & "ISNULL(b.persona,'') AS persona," _
                & "ISNULL((c.abreviado + ' ' + a.documento),'') AS doc," _
                & "ISNULL(i.anexo,'') AS anexo," _
                & "'S' AS no_registrado," _
                & "x.tipo_cambio," _
                & "0.0 AS dtc," _
                & "0 AS idprovision," _
                & "0 AS idtransaccion ,0.0 as importe_total ,0.0 as importe_subtotal ,0.0 as importe_impuesto ,0.0 as importe_transporte " _
                & "FROM detalle_caja_banco_item a " _
                & "LEFT JOIN m_personas b " _
                & "ON a.idpersona=b.idpersona " _
                & "LEFT JOIN documentos c " _
                & "ON a.codigo_documento=c.codigo_documento " _
                & "LEFT JOIN m_cuentabanco e " _
                & "ON a.idempresa=e.idempresa " _
                & "AND a.codigo_banco=e.codigo_banco " _
                & "AND a.cuenta_banco=e.cuenta_banco " _
                & "LEFT JOIN m_partidas f " _
                & "ON a.partida=f.partida " _
                & "LEFT JOIN concepto_contable j " _
                & "ON a.codigo_concepto=j.codigo_concepto " _
                & "LEFT JOIN detalle_caja_banco x " _
                & "ON a.idempresa=x.idempresa " _
                & "AND a.codigo_banco=x.codigo_banco " _
                & "AND a.cuenta_banco=x.cuenta_banco " _
                & "AND a.cheque=x.cheque " _
                & "LEFT JOIN plan_contable_empresa_anio z " _
                & "ON a.idempresa=z.idempresa " _
                & "AND YEAR(x.fecha)=z.anio " _
                & "LEFT JOIN plan_contable h " _
                & "ON a.cuenta=h.cuenta " _
                & "AND z.idplancontable=h.idplancontable " _
                & "LEFT JOIN plan_contable_anexo i " _
                & "ON a.idanexo=i.idanexo " _
                & "WHERE a.idempresa='" & Configuration.ConfigurationManager.AppSettings("idempresa") & "' " _
                & "AND a.codigo_banco=@codigo_banco " _
                & "AND a.cuenta_banco=@cuenta_banco " _
                & "AND a.cheque='" & Cheque & "' " _
                & "UNION ALL " _
                & "SELECT " _
                & "a.codigo_banco," _
                & "a.cuenta_banco," _
                & "a.cheque," _
                & "0 AS item," _
                & "a.codigo_moneda," _
                & "x.glosa," _
                & "dh=CASE " _
                & "WHEN ISNULL(c.flag_notacredito,'N')='S' THEN 'D' " _
                & "ELSE 'H' " _
                & "END," _
                & "importe=(CASE " _
                & "WHEN z.codigo_moneda='01' THEN ISNULL(a.importe_mn,0.0) " _
                & "ELSE ISNULL(a.importe_me,0.0) " _
                & "END" _
                & ") * (CASE " _
                & "WHEN ISNULL(c.flag_notacredito,'N')='S' THEN -1 " _
                & "ELSE 1 " _
                & "END)," _
                & "'' AS cuenta," _
                & "'' AS partida," _
                & "0 AS codigo_concepto," _
                & "x.tipo_persona," _
                & "x.idpersona," _
                & "0 AS idanexo," _
                & "x.fecha_documento AS fecha_emision," _
                & "x.fecha_vencimiento AS fecha_vence," _
                & "ISNULL(x.codigo_documento,'') AS codigo_documento," _
                & "documento=CASE " _
                & "WHEN " & CredencialSistema & "='" & 40 & "' OR " & CredencialSistema & "='" & 84 & "' THEN (dbo.FormatNum(x.numero_establecimiento,'000') + '-' + dbo.FormatNum(x.numero_punto_emision,'000') + '-' +  dbo.FormatNum(x.numero_documento,'0000000')) " _
                & "ELSE (dbo.FormatNum(x.numero_serie,'000') + '-' +  dbo.FormatNum(x.numero_documento,'0000000')) " _
                & "END," _
                & "'' AS centro_costo," _
                & "ISNULL(b.numero_identidad,'') AS analitico_contable," _
                & "importe_soles=ISNULL(a.importe_mn,0.0) * CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN -1 ELSE 1 END," _
                & "importe_dolares=ISNULL(a.importe_me,0.0) * CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN -1 ELSE 1 END," _
                & "'' AS codigo," _
                & "'' AS descripcion," _
                & "'' AS tipo," _
                & "b.persona," _
                & "doc=CASE " _
                & "WHEN " & CredencialSistema & "='" & 40 & "' OR " & CredencialSistema & "='" & 84 & "' THEN (c.abreviado + ' ' + dbo.FormatNum(x.numero_establecimiento,'000') + '-' + dbo.FormatNum(x.numero_punto_emision,'000') + '-' +  dbo.FormatNum(x.numero_documento,'0000000')) " _
                & "ELSE (c.abreviado + ' ' + dbo.FormatNum(x.numero_serie,'000') + '-' +  dbo.FormatNum(x.numero_documento,'0000000')) " _
                & "END," _
                & "'' AS anexo," _
                & "'N' AS no_registrado," _
                & "a.tipo_cambio," _
                & "ISNULL(a.dif_tc,0.0) AS dtc," _
                & "0 AS idprovision," _
                & "a.idtransaccion ,importe_total=(select top 1 importe_total from cabecera_documento where idempresa=" & Configuration.ConfigurationManager.AppSettings("idempresa") & "  and idtransaccion =a.idtransaccion) ,importe_subtotal=(select top 1 importe_subtotal from cabecera_documento where idempresa=" & Configuration.ConfigurationManager.AppSettings("idempresa") & "  and idtransaccion =a.idtransaccion) ,importe_impuesto=(select top 1 importe_igv from cabecera_documento where idempresa=" & Configuration.ConfigurationManager.AppSettings("idempresa") & "  and idtransaccion =a.idtransaccion) ,importe_transporte=(select top 1 importe_transporte from cabecera_documento where idempresa=" & Configuration.ConfigurationManager.AppSettings("idempresa") & "  and idtransaccion =a.idtransaccion) " _
                & "FROM movimiento_documento a " _
                & "LEFT JOIN cabecera_documento x " _
                & "ON a.idtransaccion=x.idtransaccion " _
                & "LEFT JOIN m_personas b " _
                & "ON x.idpersona=b.idpersona " _
                & "LEFT JOIN documentos c " _
                & "ON x.codigo_documento=c.codigo_documento " _
                & "LEFT JOIN detalle_caja_banco z ON " _
                & "ISNULL(a.idempresa,'" & Configuration.ConfigurationManager.AppSettings("idempresa") & "')=z.idempresa " _
                & "AND a.codigo_banco=z.codigo_banco " _
                & "AND a.cuenta_banco=z.cuenta_banco " _
                & "AND a.cheque=z.cheque " _
                & "WHERE ISNULL(a.idempresa,'" & Configuration.ConfigurationManager.AppSettings("idempresa") & "')='" & Configuration.ConfigurationManager.AppSettings("idempresa") & "' " _
                & "AND a.codigo_banco=@codigo_banco " _
                & "AND a.cuenta_banco=@cuenta_banco " _
                & "AND a.cheque='" & Cheque & "' " _
                & "AND a.secuencia IS NULL " _
                & "UNION ALL " _
                & "SELECT " _
                & "a.codigo_banco," _
                & "a.cuenta_banco," _
                & "a.cheque," _
                & "0 AS item," _
                & "a.codigo_moneda," _
                & "x.glosa," _
                & "dh=CASE " _
                & "WHEN ISNULL(c.flag_notacredito,'N')='S' THEN 'H' " _
                & "ELSE 'D' " _
                & "END," _
                & "importe=(CASE " _
                & "WHEN z.codigo_moneda='01' THEN ISNULL(a.importe_soles,0.0) " _
                & "ELSE ISNULL(a.importe_dolares,0.0) " _
                & "END" _
                & ") * (CASE " _
                & "WHEN ISNULL(c.flag_notacredito,'N')='S' THEN 1 " _
                & "ELSE -1 " _
                & "END)," _
                & "'' AS cuenta," _
                & "'' AS partida," _
                & "0 AS codigo_concepto," _
                & "x.tipo_persona," _
                & "x.idpersona," _
                & "0 AS idanexo," _
                & "x.fecha AS fecha_emision," _
                & "x.vencimiento AS fecha_vence," _
                & "ISNULL(x.codigo_documento,'') AS codigo_documento," _
                & "ISNULL(x.documento,'') AS documento," _
                & "'' AS centro_costo," _
                & "ISNULL(b.numero_identidad,'') AS analitico_contable," _
                & "importe_soles=ISNULL(a.importe_soles,0.0) * CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN 1 ELSE -1 END," _
                & "importe_dolares=ISNULL(a.importe_dolares,0.0) * CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN 1 ELSE -1 END," _
                & "'' AS codigo," _
                & "'' AS descripcion," _
                & "'' AS tipo," _
                & "b.persona," _
                & "(c.abreviado + ' ' + x.documento) AS doc," _
                & "'' AS anexo," _
                & "'N' AS no_registrado," _
                & "a.tipo_cambio," _
                & "ISNULL(a.dtc,0.0) AS dtc," _
                & "a.idprovision," _
                & "0 AS idtransaccion ,0.0 importe_total ,0.0 as importe_subtotal ,0.0 as importe_impuesto ,0.0 as importe_transporte " _
                & "FROM movimiento_provision a " _
                & "LEFT JOIN cabecera_provision x " _
                & "ON a.idprovision=x.idprovision " _
                & "LEFT JOIN m_personas b " _
                & "ON x.idpersona=b.idpersona " _
                & "LEFT JOIN documentos c " _
                & "ON x.codigo_documento=c.codigo_documento " _
                & "LEFT JOIN detalle_caja_banco z ON " _
                & "ISNULL(a.idempresa,'" & Configuration.ConfigurationManager.AppSettings("idempresa") & "')=z.idempresa " _
                & "AND a.codigo_banco=z.codigo_banco " _
                & "AND a.cuenta_banco=z.cuenta_banco " _
                & "AND a.cheque=z.cheque " _
                & "WHERE ISNULL(a.idempresa,'" & Configuration.ConfigurationManager.AppSettings("idempresa") & "')='" & Configuration.ConfigurationManager.AppSettings("idempresa") & "' " _
                & "AND a.codigo_banco=@codigo_banco " _
                & "AND a.cuenta_banco=@cuenta_banco " _
                & "AND a.cheque='" & Cheque & "' " _
                & "AND a.secuencia IS NULL"
        ' Bank and account are bound as parameters. A Nothing value is sent as an empty string,
        ' which then matches no row unless the stored codes are themselves empty.
        Dim db As New SqlDatabase(Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        db.AddInParameter(cmd, "@codigo_banco", DbType.AnsiString, If(Codigo_Banco, ""))
        db.AddInParameter(cmd, "@cuenta_banco", DbType.AnsiString, If(Cuenta_Banco, ""))
        ' The DataTable here is only a placeholder; the Try block replaces it with the table
        ' returned by ExecuteDataSet.
        Dim Tabla As New DataTable
        ' The movement branches always return item 0, so every row of the merged result is
        ' renumbered 1..n in the order the server returned it. There is no ORDER BY, so that order
        ' is not guaranteed between calls.
        Dim correlativo As Integer = 0
        Try
            cmd.CommandTimeout = 100000000
            Tabla = db.ExecuteDataSet(cmd).Tables(0)
            For Each row As DataRow In Tabla.Rows
                correlativo += 1
                ' The renumbering overwrites the item column for all rows, including the free
                ' lines from detalle_caja_banco_item that carried a stored item number.
                row("item") = correlativo
            Next
            ' AcceptChanges marks the renumbered rows as unchanged, so later Select calls and any
            ' DataAdapter do not see them as pending modifications.
            Tabla.AcceptChanges()
            Return Tabla
        Catch ex As System.Exception
            ' As in the other readers, only the message of the original exception is kept.
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a new header and returns its cheque number, or 0 when any step reports failure.
    ''' Inside one transaction it writes the audit entry, reserves the next cheque for the bank and
    ''' account, and creates provisions, provision movements, document movements, the bank account
    ''' movement and the voucher, all tied to that number. It then inserts the header and its lines.
    ''' Any step that returns False or a non-positive id falls through to the rollback at the end
    ''' rather than throwing, so callers must test for 0.
    ''' </summary>
    Public Shared Function Nuevo(BE As Detalle_Caja_Banco_BE, BE_CtaBcoMov As Movimiento_Cuenta_Banco_BE, BE_Prov_Mov As List(Of Provision_BE.MovimientoBE), Be_Vou As Voucher_BE, BE_Prov As List(Of Provision_BE), BE_Doc_Mov As List(Of Documento_Transaccion_BE.MovimientoBE)) As Integer
        Dim db As New SqlDatabase(Conexion)
        Dim cmd As DbCommand
        Dim cmdd As DbCommand
        Dim cont As Integer = 0
        Dim proximo As Integer = 0
        Dim idvoucher As Integer = 0
        Try
            ' The Using block closes the connection on every exit path. The transaction lives on
            ' this connection, and every related DAO call receives it as tr.
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try
                    ' IdAuditoria is forced to 0, so a new audit record is always created for a
                    ' new header, whatever value the caller set.
                    BE.IdAuditoria = 0
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("DETALLE_CAJA_BANCO", tr)
                    End If
                    If BE.IdAuditoria > 0 Then
                        ' The audit movement is logged with the header's glosa as its description
                        ' before any data row is written. A False result skips everything and ends
                        ' in a rollback.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, Auditoria_TipoMovimiento.Nuevo, BE.Glosa, tr) Then
                            ' The highest existing cheque for this company, bank and account is
                            ' read with UPDLOCK and HOLDLOCK. These locks are held until the
                            ' transaction ends, so a second concurrent Nuevo on the same bank and
                            ' account waits here instead of reading the same maximum and reusing
                            ' the number.
                            Dim Query As String = "SELECT TOP 1 cheque " _
                                                  & "FROM detalle_caja_banco WITH (UPDLOCK, HOLDLOCK) " _
                                                  & "WHERE codigo_banco=@codigo_banco " _
                                                  & "AND cuenta_banco=@cuenta_banco " _
                                                  & "AND idempresa='" & Configuration.ConfigurationManager.AppSettings("idempresa") & "' " _
                                                  & "ORDER BY cheque DESC"
                            cmd = db.GetSqlStringCommand(Query)
                            db.AddInParameter(cmd, "@codigo_banco", DbType.AnsiString, If(BE.Codigo_Banco, ""))
                            db.AddInParameter(cmd, "@cuenta_banco", DbType.AnsiString, If(BE.Cuenta_Banco, ""))
                            cmd.CommandTimeout = 100000000
                            ' The reader runs on the transaction tr, so the locks it takes belong
                            ' to the same transaction as the later inserts.
                            Using dr As DbDataReader = db.ExecuteReader(cmd, tr)
                                ' TOP 1 with ORDER BY cheque DESC yields at most one row, so
                                ' proximo is the maximum plus one. For example, an existing
                                ' maximum of 57 gives 58, and an account with no headers starts at
                                ' 1.
                                If dr.HasRows Then
                                    While dr.Read
                                        proximo = dr("cheque") + 1
                                    End While
                                Else
                                    proximo = 1
                                End If
                                dr.Close()
                            End Using
                            ' The command is disposed and Query cleared because both variables are
                            ' reused for the header INSERT.
                            cmd.Dispose()
                            Query = ""
                            ' Each dependent DAO gets proximo, so provisions, movements and the
                            ' voucher point to the header before the header row exists; the shared
                            ' transaction makes that ordering acceptable. The nested Ifs mean the
                            ' first call that returns False skips the rest.
                            If Provision_DAO.Nuevo(BE_Prov, proximo, 0, False, tr) Then
                                If Provision_DAO.Nuevo_Movimiento(BE_Prov_Mov, proximo, 0, 0, 0, False, tr) Then
                                    If Documento_Transaccion_DAO.Nuevo_Movimiento(BE_Doc_Mov, proximo, 0, 0, 0, False, tr) Then
                                        ' The bank account movement number returned here is stored
                                        ' in BE and written to the header's movimiento_cuenta
                                        ' column. A value of 0 or less is treated as failure.
                                        BE.Movimiento_Cuenta = Movimiento_Cuenta_Banco_DAO.Nuevo(BE_CtaBcoMov, proximo, False, tr)
                                        If BE.Movimiento_Cuenta > 0 Then
                                            ' The voucher is created with the bank, account and
                                            ' cheque as its origin, and its id is kept for the
                                            ' header.
                                            idvoucher = Voucher_DAO.Nuevo(Be_Vou, 0, 0, BE.Codigo_Banco, BE.Cuenta_Banco, 0, proximo, 0, 0, 0, 0, 0, False, tr)
                                            ' This test accepts 0 and any positive id, so a zero
                                            ' voucher id does not stop the insert; it is written
                                            ' as NULL in idvoucher.
                                            If idvoucher > 0 Or idvoucher = 0 Then
                                                ' The header is inserted with codigo_estado '04'.
                                                ' Zero values for Importe_Retencion, IdProyecto,
                                                ' Tipo_Persona, IdPersona, idvoucher and idvendedor
                                                ' are written as NULL instead of 0. Text fields are
                                                ' bound as parameters, while numbers and the date
                                                ' from MiFecha are embedded as quoted literals.
                                                Query = "INSERT INTO detalle_caja_banco " _
                                                        & "(" _
                                                        & "idempresa," _
                                                        & "codigo_banco," _
                                                        & "cuenta_banco," _
                                                        & "cheque," _
                                                        & "importe," _
                                                        & "tipo_cambio," _
                                                        & "flag_retencion," _
                                                        & "porc_retencion," _
                                                        & "importe_retencion," _
                                                        & "idauditoria," _
                                                        & "codigo_estado," _
                                                        & "idproyecto," _
                                                        & "fecha," _
                                                        & "glosa," _
                                                        & "codigo_moneda," _
                                                        & "tipo_persona," _
                                                        & "idpersona," _
                                                        & "movimiento_cuenta," _
                                                        & "idvoucher," _
                                                        & "idvendedor" _
                                                        & ") " _
                                                        & "VALUES ('" & Configuration.ConfigurationManager.AppSettings("idempresa") & "'," _
                                                        & "@codigo_banco," _
                                                        & "@cuenta_banco," _
                                                        & "'" & proximo & "'," _
                                                        & "'" & BE.Importe & "'," _
                                                        & "'" & BE.Tipo_Cambio & "'," _
                                                        & "@flag_retencion," _
                                                        & "'" & BE.Porc_Retencion & "'," _
                                                        & "" & IIf(BE.Importe_Retencion = 0, "NULL", "'" & BE.Importe_Retencion & "'") & "," _
                                                        & "'" & BE.IdAuditoria & "','04'," _
                                                        & "" & IIf(BE.IdProyecto = 0, "NULL", "'" & BE.IdProyecto & "'") & "," _
                                                        & "'" & MiFecha(BE.Fecha.Date) & "',@glosa,@codigo_moneda," _
                                                        & "" & IIf(BE.Tipo_Persona = 0, "NULL", BE.Tipo_Persona) & "," _
                                                        & "" & IIf(BE.IdPersona = 0, "NULL", BE.IdPersona) & "," _
                                                        & "'" & BE.Movimiento_Cuenta & "'," _
                                                        & "" & IIf(idvoucher = 0, "NULL", "'" & idvoucher & "'") & "," _
                                                        & "" & IIf(BE.idvendedor = 0, "NULL", "'" & BE.idvendedor & "'") & "); "
                                                ' The reserved proximo is embedded in the statement,
                                                ' so the header gets exactly the number the
                                                ' dependent rows already received.
                                                cmd = db.GetSqlStringCommand(Query)
                                                db.AddInParameter(cmd, "@codigo_banco", DbType.AnsiString, If(BE.Codigo_Banco, ""))
                                                db.AddInParameter(cmd, "@cuenta_banco", DbType.AnsiString, If(BE.Cuenta_Banco, ""))
                                                db.AddInParameter(cmd, "@glosa", DbType.AnsiString, If(BE.Glosa, ""))
                                                db.AddInParameter(cmd, "@flag_retencion", DbType.AnsiString, If(BE.Flag_Retencion, ""))
                                                db.AddInParameter(cmd, "@codigo_moneda", DbType.AnsiString, If(BE.Codigo_Moneda, ""))
                                                cmd.CommandTimeout = 100000000
                                                ' Exactly one inserted row counts as success. Any
                                                ' other count leaves Query and the transaction
                                                ' untouched and falls through to the rollback.
                                                If db.ExecuteNonQuery(cmd, tr) = 1 Then
                                                    Query = ""
                                                    ' Each detail line adds parameters suffixed with its
                                                    ' running number, for example @glosa1 and @glosa2.
                                                    ' One batch can then hold all INSERTs without name
                                                    ' collisions. The dictionary would throw on a
                                                    ' repeated key, which cannot happen because cont
                                                    ' only increases.
                                                    Dim Parametros As New Dictionary(Of String, String)
                                                    ' cont both numbers the lines and counts them. It
                                                    ' becomes the item column, so lines are stored as
                                                    ' 1..n in list order, and it is later compared with
                                                    ' the affected row count.
                                                    For Each row As Detalle_Caja_Banco_BE.DetalleBE In BE.Detalles
                                                        cont += 1
                                                        Parametros.Add("@glosa" & cont, If(row.Glosa, ""))
                                                        Parametros.Add("@documento" & cont, If(row.Documento, ""))
                                                        Parametros.Add("@partida" & cont, If(row.Partida, ""))
                                                        Parametros.Add("@cuenta" & cont, If(row.Cuenta, ""))
                                                        Parametros.Add("@codigo_documento" & cont, If(row.Codigo_Documento, ""))
                                                        Parametros.Add("@codigo_moneda" & cont, If(row.Codigo_Moneda, ""))
                                                        Parametros.Add("@centro_costo" & cont, If(row.Centro_Costo, ""))
                                                        Parametros.Add("@dh" & cont, If(row.DH, ""))
                                                        Parametros.Add("@analitico_contable" & cont, If(row.Analitico_Contable, ""))
                                                        ' Empty strings for partida, cuenta,
                                                        ' codigo_documento, documento and centro_costo
                                                        ' become NULL; VB's = "" is also True for Nothing.
                                                        ' Zero concepto or anexo become NULL. A Fecha_Vence
                                                        ' equal to DateTime.MinValue becomes NULL too.
                                                        ' Tipo_persona and idpersona are always written,
                                                        ' including 0. Here codigo_forma_pagoventa is
                                                        ' embedded as a quoted literal rather than a
                                                        ' parameter.
                                                        Query = Query _
                                                                & "INSERT INTO detalle_caja_banco_item (" _
                                                                & "idempresa," _
                                                                & "codigo_banco,cuenta_banco," _
                                                                & "cheque,item," _
                                                                & "partida," _
                                                                & "codigo_concepto," _
                                                                & "cuenta," _
                                                                & "tipo_persona,idpersona," _
                                                                & "glosa," _
                                                                & "codigo_documento," _
                                                                & "documento," _
                                                                & "codigo_moneda," _
                                                                & "centro_costo," _
                                                                & "dh,importe," _
                                                                & "analitico_contable," _
                                                                & "idanexo," _
                                                                & "importe_soles,importe_dolares," _
                                                                & "fecha_emision," _
                                                                & "fecha_vence" _
                                                                & ",codigo_forma_pagoventa" _
                                                                & ") " _
                                                                & "VALUES ('" & Configuration.ConfigurationManager.AppSettings("idempresa") & "'," _
                                                                & "@codigo_banco,@cuenta_banco," _
                                                                & "'" & proximo & "','" & cont & "'," _
                                                                & "" & IIf(row.Partida = "", "NULL", "@partida" & cont) & "," _
                                                                & "" & IIf(row.Codigo_Concepto = 0, "NULL", "'" & row.Codigo_Concepto & "'") & "," _
                                                                & "" & IIf(row.Cuenta = "", "NULL", "@cuenta" & cont) & "," _
                                                                & "'" & row.Tipo_Persona & "','" & row.IdPersona & "'," _
                                                                & "@glosa" & cont & "," _
                                                                & "" & IIf(row.Codigo_Documento = "", "NULL", "@codigo_documento" & cont) & "," _
                                                                & "" & IIf(row.Documento = "", "NULL", "@documento" & cont) & "," _
                                                                & "@codigo_moneda" & cont & "," _
                                                                & "" & IIf(row.Centro_Costo = "", "NULL", "@centro_costo" & cont) & "," _
                                                                & "@dh" & cont & ",'" & row.Importe & "'," _
                                                                & "@analitico_contable" & cont & "," _
                                                                & "" & IIf(row.IdAnexo = 0, "NULL", "'" & row.IdAnexo & "'") & "," _
                                                                & "'" & row.Importe_Soles & "','" & row.Importe_Dolares & "'," _
                                                                & "'" & MiFecha(row.Fecha_Emision.Date) & "'," _
                                                                & "" & IIf(row.Fecha_Vence = Nothing, "NULL", "'" & MiFecha(row.Fecha_Vence.Date) & "'") & "" _
                                                                & "," & IIf(row.codigo_forma_pagoventa = Nothing, "NULL", "'" & row.codigo_forma_pagoventa & "'") & "" _
                                                                & "); "
                                                    Next
                                                    ' Query is still empty only when BE.Detalles has no
                                                    ' lines; a header without lines is then committed as
                                                    ' it stands.
                                                    If Query <> "" Then
                                                        cmdd = db.GetSqlStringCommand(Query)
                                                        ' The batch reuses the header's bank and account
                                                        ' parameters once, and every per-line parameter
                                                        ' collected in Parametros is added after them.
                                                        db.AddInParameter(cmdd, "@codigo_banco", DbType.AnsiString, If(BE.Codigo_Banco, ""))
                                                        db.AddInParameter(cmdd, "@cuenta_banco", DbType.AnsiString, If(BE.Cuenta_Banco, ""))
                                                        For Each parametro As KeyValuePair(Of String, String) In Parametros
                                                            db.AddInParameter(cmdd, parametro.Key, DbType.AnsiString, parametro.Value)
                                                        Next
                                                        cmdd.CommandTimeout = 100000000
                                                        ' For a batch of INSERT statements ExecuteNonQuery
                                                        ' returns the total of rows affected. With three
                                                        ' lines the batch must report 3, otherwise nothing
                                                        ' is committed and the method returns 0.
                                                        If db.ExecuteNonQuery(cmdd, tr) = cont Then
                                                            tr.Commit()
                                                            Return proximo
                                                        End If
                                                    Else
                                                        ' An empty detail list skips the batch and commits
                                                        ' the header and its dependent rows directly.
                                                        tr.Commit()
                                                        Return proximo
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Reached whenever a nested check failed without an exception. The transaction
                    ' is undone and 0 tells the caller that no header was created.
                    tr.Rollback()
                    Return 0
                Catch ex As System.Exception
                    ' Any exception also rolls back every row written in this transaction before
                    ' the message is rethrown.
                    tr.Rollback()
                    Throw New System.Exception(ex.Message)
                End Try
            End Using
        Catch ex As System.Exception
            ' The outer handler covers failures in opening the connection or starting the
            ' transaction, and rewraps the inner rethrow once more.
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one header by company, bank, account and cheque into a Detalle_Caja_Banco_BE. Each
    ''' NULL column becomes a default: "" for text, 0 for numbers, "N" for flag_retencion, and
    ''' Nothing (DateTime.MinValue) for fecha.
    ''' </summary>
    Public Shared Function Obtener(Codigo_Banco As String, Cuenta_Banco As String, Cheque As Integer) As Detalle_Caja_Banco_BE
        Dim Query As String
        ' Only the header columns are read; the lines are obtained separately through
        ' Listar_Todos_Detalles.
        Query = "SELECT codigo_banco,cuenta_banco,cheque,tipo_cambio,glosa,fecha,tipo_persona,idpersona,movimiento_cuenta,idauditoria,idproyecto,codigo_estado,idvoucher,importe,flag_retencion,importe_retencion,codigo_moneda,porc_retencion FROM detalle_caja_banco WHERE idempresa='" & Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND cheque='" & Cheque & "'"
        Dim db As New SqlDatabase(Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        db.AddInParameter(cmd, "@codigo_banco", DbType.AnsiString, If(Codigo_Banco, ""))
        db.AddInParameter(cmd, "@cuenta_banco", DbType.AnsiString, If(Cuenta_Banco, ""))
        ' The entity is created before the query runs, so a missing record still returns an object
        ' rather than Nothing.
        Dim BE As New Detalle_Caja_Banco_BE
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    ' The key columns identify at most one row in practice; if several matched,
                    ' the last row read would win because each pass overwrites the same fields.
                    While dr.Read
                        ' IIf evaluates both branches, which is harmless here because reading a
                        ' NULL column returns DBNull.Value without throwing. Each value is then
                        ' converted late-bound to the property type.
                        BE.Codigo_Banco = IIf(IsDBNull(dr("codigo_banco")) = True, "", dr("codigo_banco"))
                        BE.Cuenta_Banco = IIf(IsDBNull(dr("cuenta_banco")) = True, "", dr("cuenta_banco"))
                        BE.Cheque = IIf(IsDBNull(dr("cheque")) = True, 0, dr("cheque"))
                        BE.Tipo_Cambio = IIf(IsDBNull(dr("tipo_cambio")) = True, 0.0, dr("tipo_cambio"))
                        BE.Glosa = IIf(IsDBNull(dr("glosa")) = True, "", dr("glosa"))
                        BE.Fecha = IIf(IsDBNull(dr("fecha")) = True, Nothing, dr("fecha"))
                        BE.Tipo_Persona = IIf(IsDBNull(dr("tipo_persona")) = True, 0, dr("tipo_persona"))
                        BE.IdPersona = IIf(IsDBNull(dr("idpersona")) = True, 0, dr("idpersona"))
                        BE.Movimiento_Cuenta = IIf(IsDBNull(dr("movimiento_cuenta")) = True, 0, dr("movimiento_cuenta"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")) = True, 0, dr("idauditoria"))
                        BE.IdProyecto = IIf(IsDBNull(dr("idproyecto")) = True, 0, dr("idproyecto"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")) = True, "", dr("codigo_estado"))
                        BE.IdVoucher = IIf(IsDBNull(dr("idvoucher")) = True, 0, dr("idvoucher"))
                        BE.Importe = IIf(IsDBNull(dr("importe")) = True, 0.0, dr("importe"))
                        BE.Flag_Retencion = IIf(IsDBNull(dr("flag_retencion")) = True, "N", dr("flag_retencion"))
                        BE.Importe_Retencion = IIf(IsDBNull(dr("importe_retencion")) = True, 0.0, dr("importe_retencion"))
                        BE.Codigo_Moneda = IIf(IsDBNull(dr("codigo_moneda")) = True, "", dr("codigo_moneda"))
                        BE.Porc_Retencion = IIf(IsDBNull(dr("porc_retencion")) = True, 0.0, dr("porc_retencion"))
                    End While
                    ' Returning inside the Using still disposes the reader and closes its
                    ' connection.
                    Return BE
                End If
            End Using
            ' When no row matched, Cheque is set to 0 on the empty entity. Callers use that 0 as
            ' the not-found signal, since the other properties keep their defaults.
            BE.Cheque = 0
            Return BE
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites an existing header inside one transaction and returns True only if every step
    ''' succeeds. It reverses the movements recorded before the edit, recreates provisions and
    ''' movements from the new lists, and updates or creates the bank movement and voucher. It then
    ''' updates the header and replaces all of its lines. The cheque number is kept, so every
    ''' dependent row is recreated under the same BE.Cheque.
    ''' </summary>
    Public Shared Function Actualiza(BE As Detalle_Caja_Banco_BE, BE_CtaBcoMov As Movimiento_Cuenta_Banco_BE, BE_Prov_Mov As List(Of Provision_BE.MovimientoBE), Be_Vou As Voucher_BE, BE_Prov As List(Of Provision_BE), BE_Doc_Mov As List(Of Documento_Transaccion_BE.MovimientoBE)) As Boolean
        Dim db As New SqlDatabase(Conexion)
        Dim cmd As DbCommand
        Dim cmdd As DbCommand
        Dim cont As Integer = 0
        Dim query As String = ""
        Dim tbldet As New DataTable
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try
                    ' Unlike Nuevo, an existing audit id is reused and a new one is created only
                    ' when the header has none. The movement is logged as a modification.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("DETALLE_CAJA_BANCO", tr)
                    End If
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, Auditoria_TipoMovimiento.Modificacion, BE.Glosa, tr) Then
                            ' The current lines are read before any reversal call runs.
                            ' Listar_Todos_Detalles uses its own connection and command, not tr,
                            ' so this snapshot is taken outside the transaction and holds the
                            ' movements as they stood before this edit.
                            tbldet = Listar_Todos_Detalles(BE.Codigo_Banco, BE.Cuenta_Banco, BE.Cheque)
                            ' Provisions tied to this bank, account and cheque are reversed first
                            ' and then recreated from BE_Prov, so an edit that drops a provision
                            ' leaves none behind.
                            If Provision_DAO.Extorna(0, 0, BE.Codigo_Banco, BE.Cuenta_Banco, 0, BE.Cheque, False, tr) Then
                                If Provision_DAO.Nuevo(BE_Prov, BE.Cheque, 0, False, tr) Then
                                    ' Only movement rows (no_registrado 'N') that carry a
                                    ' provision id are passed to the provision reversal. Free
                                    ' lines are handled later by deleting and reinserting the
                                    ' items.
                                    Dim row_prov() As DataRow = tbldet.Select("no_registrado='N' AND idprovision>0")
                                    If Provision_DAO.Extorna_Movimiento(row_prov, BE.Codigo_Banco, BE.Cuenta_Banco, 0, BE.Cheque, 0, 0, 0, False, tr) Then
                                        If Provision_DAO.Nuevo_Movimiento(BE_Prov_Mov, BE.Cheque, 0, 0, 0, False, tr) Then
                                            ' Likewise, only the document movement rows, those
                                            ' with idtransaccion greater than 0, are reversed
                                            ' before the new document movements are written.
                                            Dim row_doc() As DataRow = tbldet.Select("no_registrado='N' AND idtransaccion>0")
                                            If Documento_Transaccion_DAO.Extorna_Movimiento(row_doc, BE.Codigo_Banco, BE.Cuenta_Banco, 0, BE.Cheque, 0, 0, 0, False, tr) Then
                                                If Documento_Transaccion_DAO.Nuevo_Movimiento(BE_Doc_Mov, BE.Cheque, 0, 0, 0, False, tr) Then
                                                    ' A header that already has a bank movement gets it
                                                    ' updated; one without (Movimiento_Cuenta 0) gets a
                                                    ' new movement numbered by its cheque. In both cases
                                                    ' the result must be positive to continue.
                                                    If BE.Movimiento_Cuenta > 0 Then
                                                        BE.Movimiento_Cuenta = Movimiento_Cuenta_Banco_DAO.Actualiza(BE_CtaBcoMov, tr)
                                                    Else
                                                        BE.Movimiento_Cuenta = Movimiento_Cuenta_Banco_DAO.Nuevo(BE_CtaBcoMov, BE.Cheque, False, tr)
                                                    End If
                                                    If BE.Movimiento_Cuenta > 0 Then
                                                        ' The voucher follows the same rule: update when an
                                                        ' id exists, otherwise create one. Here, unlike in
                                                        ' Nuevo, a resulting id of 0 stops the update and
                                                        ' leads to a rollback.
                                                        If BE.IdVoucher > 0 Then
                                                            BE.IdVoucher = Voucher_DAO.Actualiza(Be_Vou, tr)
                                                        Else
                                                            BE.IdVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, 0, BE.Codigo_Banco, BE.Cuenta_Banco, 0, BE.Cheque, 0, 0, 0, 0, 0, False, tr)
                                                        End If
                                                        If BE.IdVoucher > 0 Then
                                                            ' The UPDATE rewrites every editable header column
                                                            ' but leaves codigo_estado untouched. It must match
                                                            ' exactly one row of this company, bank, account and
                                                            ' cheque. A zero IdProyecto is stored as NULL, but
                                                            ' zero persona values are stored as 0.
                                                            query = "UPDATE detalle_caja_banco " _
                                                                    & "SET importe='" & BE.Importe & "'," _
                                                                    & "tipo_cambio='" & BE.Tipo_Cambio & "'," _
                                                                    & "glosa=@glosa," _
                                                                    & "fecha='" & MiFecha(BE.Fecha.Date) & "'," _
                                                                    & "tipo_persona='" & BE.Tipo_Persona & "'," _
                                                                    & "idpersona='" & BE.IdPersona & "'," _
                                                                    & "movimiento_cuenta='" & BE.Movimiento_Cuenta & "'," _
                                                                    & "idproyecto=" & IIf(BE.IdProyecto = 0, "NULL", "'" & BE.IdProyecto & "'") & "," _
                                                                    & "idauditoria='" & BE.IdAuditoria & "'," _
                                                                    & "idvoucher='" & BE.IdVoucher & "'," _
                                                                    & "flag_retencion=@flag_retencion," _
                                                                    & "porc_retencion=@porc_retencion," _
                                                                    & "codigo_moneda=@codigo_moneda," _
                                                                    & "importe_retencion='" & BE.Importe_Retencion & "' " _
                                                                    & "WHERE idempresa='" & Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND " _
                                                                    & "codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND " _
                                                                    & "cheque='" & BE.Cheque & "'"
                                                            ' Porc_Retencion is bound as a decimal parameter
                                                            ' here, while text fields and the key codes are
                                                            ' bound as strings.
                                                            cmd = db.GetSqlStringCommand(query)
                                                            db.AddInParameter(cmd, "@glosa", DbType.AnsiString, If(BE.Glosa, ""))
                                                            db.AddInParameter(cmd, "@flag_retencion", DbType.AnsiString, If(BE.Flag_Retencion, ""))
                                                            db.AddInParameter(cmd, "@porc_retencion", DbType.Decimal, BE.Porc_Retencion)
                                                            db.AddInParameter(cmd, "@codigo_moneda", DbType.AnsiString, If(BE.Codigo_Moneda, ""))
                                                            db.AddInParameter(cmd, "@codigo_banco", DbType.AnsiString, If(BE.Codigo_Banco, ""))
                                                            db.AddInParameter(cmd, "@cuenta_banco", DbType.AnsiString, If(BE.Cuenta_Banco, ""))
                                                            cmd.CommandTimeout = 100000000
                                                            ' Only a single-row update proceeds; zero rows means
                                                            ' the header was not found, and the transaction is
                                                            ' rolled back.
                                                            If db.ExecuteNonQuery(cmd, tr) = 1 Then
                                                                ' All existing lines of the cheque are deleted
                                                                ' before the new list is inserted. The affected
                                                                ' count is not checked, so a header with no lines
                                                                ' passes this step.
                                                                query = "DELETE FROM detalle_caja_banco_item " _
                                                                        & "WHERE idempresa='" & Configuration.ConfigurationManager.AppSettings("idempresa") & "' " _
                                                                        & "AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco " _
                                                                        & "AND cheque='" & BE.Cheque & "'"
                                                                cmdd = db.GetSqlStringCommand(query)
                                                                db.AddInParameter(cmdd, "@codigo_banco", DbType.AnsiString, If(BE.Codigo_Banco, ""))
                                                                db.AddInParameter(cmdd, "@cuenta_banco", DbType.AnsiString, If(BE.Cuenta_Banco, ""))
                                                                cmdd.CommandTimeout = 100000000
                                                                ' The command and query text are cleared and
                                                                ' disposed because both names are reused for the
                                                                ' insert batch.
                                                                db.ExecuteNonQuery(cmdd, tr)
                                                                query = ""
                                                                cmdd.Dispose()
                                                                ' Parameters are suffixed with the running number as
                                                                ' in Nuevo. Here codigo_forma_pagoventa is also
                                                                ' bound as a parameter instead of being embedded.
                                                                Dim Parametros As New Dictionary(Of String, String)
                                                                For Each row As Detalle_Caja_Banco_BE.DetalleBE In BE.Detalles
                                                                    cont += 1
                                                                    Parametros.Add("@glosa" & cont, If(row.Glosa, ""))
                                                                    Parametros.Add("@documento" & cont, If(row.Documento, ""))
                                                                    Parametros.Add("@partida" & cont, If(row.Partida, ""))
                                                                    Parametros.Add("@cuenta" & cont, If(row.Cuenta, ""))
                                                                    Parametros.Add("@codigo_documento" & cont, If(row.Codigo_Documento, ""))
                                                                    Parametros.Add("@codigo_moneda" & cont, If(row.Codigo_Moneda, ""))
                                                                    Parametros.Add("@centro_costo" & cont, If(row.Centro_Costo, ""))
                                                                    Parametros.Add("@dh" & cont, If(row.DH, ""))
                                                                    Parametros.Add("@analitico_contable" & cont, If(row.Analitico_Contable, ""))
                                                                    Parametros.Add("@codigo_forma_pagoventa" & cont, If(row.codigo_forma_pagoventa, ""))
                                                                    ' The stored item number comes from row.Item, not
                                                                    ' from cont, so the caller decides the numbering.
                                                                    ' cont still counts the lines for the row-count
                                                                    ' check and names the parameters.
                                                                    query = query _
                                                                            & "INSERT INTO detalle_caja_banco_item (" _
                                                                            & "idempresa," _
                                                                            & "codigo_banco,cuenta_banco," _
                                                                            & "cheque,item," _
                                                                            & "partida," _
                                                                            & "codigo_concepto," _
                                                                            & "cuenta," _
                                                                            & "tipo_persona,idpersona," _
                                                                            & "glosa," _
                                                                            & "codigo_documento," _
                                                                            & "documento," _
                                                                            & "codigo_moneda," _
                                                                            & "centro_costo," _
                                                                            & "dh,importe," _
                                                                            & "analitico_contable," _
                                                                            & "idanexo," _
                                                                            & "importe_soles,importe_dolares," _
                                                                            & "fecha_emision," _
                                                                            & "fecha_vence,codigo_forma_pagoventa) " _
                                                                            & "VALUES ('" & Configuration.ConfigurationManager.AppSettings("idempresa") & "'," _
                                                                            & "@codigo_banco,@cuenta_banco," _
                                                                            & "'" & BE.Cheque & "','" & row.Item & "'," _
                                                                            & "" & IIf(row.Partida = "", "NULL", "@partida" & cont) & "," _
                                                                            & "" & IIf(row.Codigo_Concepto = 0, "NULL", "'" & row.Codigo_Concepto & "'") & "," _
                                                                            & "" & IIf(row.Cuenta = "", "NULL", "@cuenta" & cont) & "," _
                                                                            & "'" & row.Tipo_Persona & "','" & row.IdPersona & "'," _
                                                                            & "@glosa" & cont & "," _
                                                                            & "" & IIf(row.Codigo_Documento = "", "NULL", "@codigo_documento" & cont) & "," _
                                                                            & "" & IIf(row.Documento = "", "NULL", "@documento" & cont) & "," _
                                                                            & "@codigo_moneda" & cont & "," _
                                                                            & "" & IIf(row.Centro_Costo = "", "NULL", "@centro_costo" & cont) & "," _
                                                                            & "@dh" & cont & ",'" & row.Importe & "'," _
                                                                            & "@analitico_contable" & cont & "," _
                                                                            & "" & IIf(row.IdAnexo = 0, "NULL", "'" & row.IdAnexo & "'") & "," _
                                                                            & "'" & row.Importe_Soles & "','" & row.Importe_Dolares & "'," _
                                                                            & "'" & MiFecha(row.Fecha_Emision.Date) & "'," _
                                                                            & "" & IIf(row.Fecha_Vence = Nothing, "NULL", "'" & MiFecha(row.Fecha_Vence.Date) & "'") & "" _
                                                                            & "," & IIf(row.codigo_forma_pagoventa = Nothing, "NULL", "@codigo_forma_pagoventa" & cont) & "); "
                                                                Next
                                                                ' An empty Detalles list commits the header update
                                                                ' with all lines deleted.
                                                                If query <> "" Then
                                                                    cmdd = db.GetSqlStringCommand(query)
                                                                    db.AddInParameter(cmdd, "@codigo_banco", DbType.AnsiString, If(BE.Codigo_Banco, ""))
                                                                    db.AddInParameter(cmdd, "@cuenta_banco", DbType.AnsiString, If(BE.Cuenta_Banco, ""))
                                                                    For Each parametro As KeyValuePair(Of String, String) In Parametros
                                                                        db.AddInParameter(cmdd, parametro.Key, DbType.AnsiString, parametro.Value)
                                                                    Next
                                                                    cmdd.CommandTimeout = 100000000
                                                                    ' The batch must report one affected row per line.
                                                                    ' For example, five lines must return 5, or the
                                                                    ' whole edit, including the reversals, is rolled
                                                                    ' back.
                                                                    If db.ExecuteNonQuery(cmdd, tr) = cont Then
                                                                        tr.Commit()
                                                                        Return True
                                                                    End If
                                                                Else
                                                                    tr.Commit()
                                                                    Return True
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Any failed check ends here: the transaction is undone and False tells the
                    ' caller that nothing was changed.
                    tr.Rollback()
                    Return False
                Catch ex As System.Exception
                    ' Exceptions roll back the whole edit, including the provision and movement
                    ' reversals already made.
                    tr.Rollback()
                    Throw New System.Exception(ex.Message)
                End Try
            End Using
        Catch ex As System.Exception
            ' The outer handler rewraps failures from opening the connection or starting the
            ' transaction.
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Voids a header inside one transaction and returns True on success. It reverses provisions
    ''' and their movements, reverses document movements and voids the bank movement. It then sets
    ''' the header's state to '05' and voids its voucher. The header and its lines stay in place;
    ''' only their state and the linked rows change.
    ''' </summary>
    Public Shared Function Anula(Codigo_Banco As String, Cuenta_Banco As String, Cheque As Integer, IdAuditoria As Integer, Movimiento_Cuenta As Integer, IdAuditoria_CtaBco As Integer, IdVoucher As Integer, IdAuditoria_Vou As Integer) As Boolean
        Dim db As New SqlDatabase(Conexion)
        Dim cmd As DbCommand
        Dim query As String = ""
        Dim tbldet As New DataTable
        query = ""
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try
                    ' A missing audit id gets a new audit record. The movement text includes the
                    ' cheque number, so for cheque 58 it reads "ANULACION DE UNA COBRANZA #58".
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("DETALLE_CAJA_BANCO", tr)
                    End If
                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, Auditoria_TipoMovimiento.Anulacion, "ANULACION DE UNA COBRANZA #" & Cheque, tr) Then
                            ' The current lines are read before any reversal, and on a separate
                            ' command outside tr. Selecting the movement rows from this snapshot
                            ' tells the reversal calls which provisions and documents were applied
                            ' to this cheque.
                            tbldet = Listar_Todos_Detalles(Codigo_Banco, Cuenta_Banco, Cheque)
                            ' Provisions are reversed with no replacement, unlike in Actualiza.
                            If Provision_DAO.Extorna(0, 0, Codigo_Banco, Cuenta_Banco, 0, Cheque, False, tr) Then
                                Dim row_prov() As DataRow = tbldet.Select("no_registrado='N' AND idprovision>0")
                                If Provision_DAO.Extorna_Movimiento(row_prov, Codigo_Banco, Cuenta_Banco, 0, Cheque, 0, 0, 0, False, tr) Then
                                    Dim row_doc() As DataRow = tbldet.Select("no_registrado='N' AND idtransaccion>0")
                                    If Documento_Transaccion_DAO.Extorna_Movimiento(row_doc, Codigo_Banco, Cuenta_Banco, 0, Cheque, 0, 0, 0, False, tr) Then
                                        ' The bank movement is voided using the movement number
                                        ' and audit id the caller passed in, not values read from
                                        ' the header.
                                        If Movimiento_Cuenta_Banco_DAO.Anula(Movimiento_Cuenta, Codigo_Banco, Cuenta_Banco, IdAuditoria_CtaBco, tr) Then
                                            ' Only the audit id and the state change. Setting
                                            ' codigo_estado to '05' distinguishes voided headers
                                            ' from the '04' written by Nuevo, and Cambio_Periodo
                                            ' checks for '05'.
                                            query = "UPDATE detalle_caja_banco " _
                                                    & "SET idauditoria='" & IdAuditoria & "',codigo_estado='05' " _
                                                    & "WHERE idempresa='" & Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND " _
                                                    & "codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND " _
                                                    & "cheque='" & Cheque & "'"
                                            cmd = db.GetSqlStringCommand(query)
                                            db.AddInParameter(cmd, "@codigo_banco", DbType.AnsiString, If(Codigo_Banco, ""))
                                            db.AddInParameter(cmd, "@cuenta_banco", DbType.AnsiString, If(Cuenta_Banco, ""))
                                            cmd.CommandTimeout = 100000000
                                            ' The state change must hit exactly one row before the
                                            ' voucher is voided; otherwise everything is rolled
                                            ' back.
                                            If db.ExecuteNonQuery(cmd, tr) = 1 Then
                                                ' The voucher is voided last, under its own audit
                                                ' id, with a message naming the cheque. Only if that
                                                ' succeeds is the transaction committed.
                                                If Voucher_DAO.Anula(IdVoucher, IdAuditoria_Vou, "LA ANULACION DE LA COBRANZA #" & Cheque, tr) Then
                                                    tr.Commit()
                                                    Return True
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Any failed step returns False after undoing the reversals already performed.
                    tr.Rollback()
                    Return False
                Catch ex As System.Exception
                    tr.Rollback()
                    Throw New System.Exception(ex.Message)
                End Try
            End Using
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Moves an existing header to a new date inside one transaction. It re-dates the provision and
    ''' document movements and the bank movement, voids the old voucher and creates a new one from
    ''' Be_Vou. It then updates the header's fecha, glosa and idvoucher. When Codigo_Estado is '05'
    ''' the new voucher is voided at once, so a voided header still has only a voided voucher.
    ''' </summary>
    Public Shared Function Cambio_Periodo(Codigo_Banco As String, Cuenta_Banco As String, Cheque As Integer, IdAuditoria As Integer, IdVoucher As Integer, IdAuditoria_Vou As Integer, Be_Vou As Voucher_BE, Fecha As DateTime, Glosa As String, Codigo_Estado As String) As Boolean
        Dim db As New SqlDatabase(Conexion)
        Dim cmd As DbCommand
        Dim query As String = ""
        Dim tbldet As New DataTable
        Dim row_prov As DataRow(), row_doc As DataRow()
        query = ""
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try
                    ' As in the other writers, an audit record is created only when the caller has
                    ' none, and the change is logged with the fixed text "CAMBIO DE PERIODO".
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("DETALLE_CAJA_BANCO", tr)
                    End If
                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, Auditoria_TipoMovimiento.CambiodePeriodo, "CAMBIO DE PERIODO", tr) Then
                            ' The line snapshot comes from a separate read outside tr and is used
                            ' only to pick the movement rows to re-date. Free lines from
                            ' detalle_caja_banco_item are not touched.
                            tbldet = Listar_Todos_Detalles(Codigo_Banco, Cuenta_Banco, Cheque)
                            row_prov = tbldet.Select("no_registrado='N' AND idprovision>0")
                            ' Provision movements (rows with idprovision) are re-dated first, then
                            ' document movements (rows with idtransaccion).
                            If Provision_DAO.Cambio_Periodo_Movimiento(Fecha, row_prov, Codigo_Banco, Cuenta_Banco, 0, Cheque, 0, 0, 0, False, tr) Then
                                row_doc = tbldet.Select("no_registrado='N' AND idtransaccion>0")
                                If Documento_Transaccion_DAO.Cambio_Periodo_Movimiento(Fecha, row_doc, Codigo_Banco, Cuenta_Banco, 0, Cheque, 0, 0, 0, False, tr) Then
                                    ' The bank movement is re-dated by bank, account and cheque.
                                    ' The literal "I" and the empty strings are passed as they
                                    ' stand.
                                    If Movimiento_Cuenta_Banco_DAO.Cambio_Periodo(Fecha, 0, 0, Codigo_Banco, Cuenta_Banco, 0, Cheque, False, "I", "", "", tr) Then
                                        ' The old voucher is voided before its replacement is
                                        ' created, and the message names the cheque.
                                        If Voucher_DAO.Anula(IdVoucher, IdAuditoria_Vou, "EL CAMBIO DE PERIODO DE LA COBRANZA #" & Cheque, tr) Then
                                            ' The IdVoucher parameter is reused to hold the new
                                            ' voucher id. It must be positive, or the whole change
                                            ' is rolled back.
                                            IdVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, 0, Codigo_Banco, Cuenta_Banco, 0, Cheque, 0, 0, 0, 0, 0, False, tr)
                                            If IdVoucher > 0 Then
                                                ' Only idauditoria, fecha, glosa and idvoucher
                                                ' change. The amounts, the lines and codigo_estado
                                                ' keep their values.
                                                query = "UPDATE detalle_caja_banco " _
                                                            & "SET idauditoria='" & IdAuditoria & "'," _
                                                            & "fecha='" & MiFecha(Fecha.Date) & "'," _
                                                            & "glosa=@glosa," _
                                                            & "idvoucher='" & IdVoucher & "' " _
                                                            & "WHERE idempresa='" & Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND " _
                                                            & "codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND " _
                                                            & "cheque='" & Cheque & "'"
                                                cmd = db.GetSqlStringCommand(query)
                                                db.AddInParameter(cmd, "@glosa", DbType.AnsiString, If(Glosa, ""))
                                                db.AddInParameter(cmd, "@codigo_banco", DbType.AnsiString, If(Codigo_Banco, ""))
                                                db.AddInParameter(cmd, "@cuenta_banco", DbType.AnsiString, If(Cuenta_Banco, ""))
                                                cmd.CommandTimeout = 100000000
                                                ' The header update must affect exactly one row
                                                ' before the final voucher step.
                                                If db.ExecuteNonQuery(cmd, tr) = 1 Then
                                                    ' For a header already voided ('05') the new voucher
                                                    ' is voided too, using the audit id found on Be_Vou.
                                                    ' For any other state the change is committed as is.
                                                    If Codigo_Estado = "05" Then
                                                        If Voucher_DAO.Anula(IdVoucher, Be_Vou.IdAuditoria, "LA ANULACION DE LA COBRANZA #" & Cheque, tr) Then
                                                            tr.Commit()
                                                            Return True
                                                        End If
                                                    Else
                                                        ' Headers not in state '05' keep the new voucher
                                                        ' active.
                                                        tr.Commit()
                                                        Return True
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Any failed step undoes the whole period change, including the voiding of the
                    ' old voucher, and returns False.
                    tr.Rollback()
                    Return False
                Catch ex As System.Exception
                    tr.Rollback()
                    Throw New System.Exception(ex.Message)
                End Try
            End Using
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

End Class
