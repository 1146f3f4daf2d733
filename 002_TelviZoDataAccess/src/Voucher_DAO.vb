Imports System.Data.SqlClient
Imports System.Configuration
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql


''' <summary>
''' Reads and writes accounting vouchers, each stored as one cabecera_voucher header row plus
''' detalle_voucher line rows, scoped to the company id in the idempresa app setting. The Listar and
''' Obtener functions only read. The Nuevo, Actualiza, Anula, Extorna and Migra functions change
''' rows, and all of them except Extorna first get an audit id from Auditoria_DAO.Nuevo and record a
''' movement with Auditoria_DAO.Nuevo_Movimientos before touching the voucher tables. Writers that
''' insert or rewrite lines then execute USP_CON_VOUCHR_MAY for the voucher and count only a scalar
''' result of 0 as success. Writers without a transaction parameter commit or roll back themselves,
''' while those given a transaction leave the commit to the caller.
''' </summary>
Public Class Voucher_DAO
    ''' <summary>
    ''' Returns one row per header of the configured company, with totals computed from its lines,
    ''' filtered by year, month and book. An Anio or Mes of 0 or less, or an empty Codigo_Libro,
    ''' drops that filter. Because VB compares a Nothing string as equal to an empty one, a Nothing
    ''' book also drops it. An extra Boolean column ok is appended after loading, with False in
    ''' every row, for the caller to use.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera(Anio As Integer, Mes As Integer, Codigo_Libro As String) As DataTable
        Dim dbCommand As Common.DbCommand
        ' Each of the six totals is a correlated subquery over detalle_voucher that counts only
        ' lines whose secuencia equals ISNULL(secuencia_origen,0), and a null dh is read as D. D
        ' lines feed the debe columns, H lines feed haber, and saldo is debe minus haber: D lines
        ' of 100 and 50 with an H line of 120 give debe 150, haber 120, saldo 30. A header whose
        ' anulado is 'S' reports 0.0 in all six columns. When codigo_moneda is null, the currency
        ' join falls back to '01' for a moneda of 'S' or null and to '02' otherwise.
        Dim Query As String = "SELECT " & _
        "a.idvoucher," & _
        "a.fecha," & _
        "a.glosa," & _
        "b.abreviado AS mon," & _
        "a.tipo_cambio," & _
        "ISNULL(a.flag_automatico,'N') AS flag_automatico," & _
        "ISNULL(a.anulado,'N') AS anulado," & _
        "c.estado," & _
        "ISNULL(a.idauditoria,'') AS idauditoria," & _
        "a.anio," & _
        "a.mes," & _
        "a.codigo_libro," & _
        "a.codigo_estado," & _
        "debe_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (SELECT ISNULL(SUM(CASE WHEN ISNULL(d.dh,'D')='D' THEN ISNULL(d.importe_soles,0.0) ELSE 0.0 END),0.0) FROM detalle_voucher d WHERE a.idvoucher=d.idvoucher AND d.secuencia=ISNULL(d.secuencia_origen,0)) END,"& _
        "haber_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (SELECT ISNULL(SUM(CASE WHEN ISNULL(d.dh,'D')='H' THEN ISNULL(d.importe_soles,0.0) ELSE 0.0 END),0.0) FROM detalle_voucher d WHERE a.idvoucher=d.idvoucher AND d.secuencia=ISNULL(d.secuencia_origen,0)) END,"& _
        "saldo_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (SELECT ISNULL(SUM(CASE WHEN ISNULL(d.dh,'D')='D' THEN ISNULL(d.importe_soles,0.0) ELSE 0.0 END),0.0) - ISNULL(SUM(CASE WHEN ISNULL(d.dh,'D')='H' THEN ISNULL(d.importe_soles,0.0) ELSE 0.0 END),0.0) FROM detalle_voucher d WHERE a.idvoucher=d.idvoucher AND d.secuencia=ISNULL(d.secuencia_origen,0)) END,"& _
        "debe_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (SELECT ISNULL(SUM(CASE WHEN ISNULL(d.dh,'D')='D' THEN ISNULL(d.importe_dolares,0.0) ELSE 0.0 END),0.0) FROM detalle_voucher d WHERE a.idvoucher=d.idvoucher AND d.secuencia=ISNULL(d.secuencia_origen,0)) END,"& _
        "haber_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (SELECT ISNULL(SUM(CASE WHEN ISNULL(d.dh,'D')='H' THEN ISNULL(d.importe_dolares,0.0) ELSE 0.0 END),0.0) FROM detalle_voucher d WHERE a.idvoucher=d.idvoucher AND d.secuencia=ISNULL(d.secuencia_origen,0)) END,"& _
        "saldo_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (SELECT ISNULL(SUM(CASE WHEN ISNULL(d.dh,'D')='D' THEN ISNULL(d.importe_dolares,0.0) ELSE 0.0 END),0.0) - ISNULL(SUM(CASE WHEN ISNULL(d.dh,'D')='H' THEN ISNULL(d.importe_dolares,0.0) ELSE 0.0 END),0.0) FROM detalle_voucher d WHERE a.idvoucher=d.idvoucher AND d.secuencia=ISNULL(d.secuencia_origen,0)) END,ISNULL(dbo.FormatNum(a.voucher,'0000'),'0000') AS voucher "& _
        "FROM cabecera_voucher a " & _
        "LEFT JOIN m_moneda b ON ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)=b.codigo_moneda " & _
        "LEFT JOIN m_estados c ON a.codigo_estado=c.codigo_estado " & _
        "WHERE a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
        ' Year and month are concatenated inside quotes, and SQL Server converts the quoted text
        ' to the column type when comparing. Because of ISNULL(...,0), headers with a null year or
        ' month never match a positive filter.
        If Anio > 0 Then Query &= "AND ISNULL(a.anio,0)='" & Anio & "' "
        If Mes > 0 Then Query &= "AND ISNULL(a.mes,0)='" & Mes & "' "
        ' Only the book code is free text, so it goes through Escapar to double any single quote
        ' before it is placed inside the literal.
        If Codigo_Libro <> "" Then Query &= "AND ISNULL(a.codigo_libro,'')='" & Escapar(Codigo_Libro) & "' "
        ' Ordering uses the same dbo.FormatNum expression as the selected voucher column, so the
        ' list order follows the displayed voucher text, with '0000' for headers that have no
        ' number.
        Query &= "ORDER BY ISNULL(dbo.FormatNum(a.voucher,'0000'),'0000')"
        ' Each call builds a new SqlDatabase from General.Conexion. For Execute calls made without
        ' a transaction, the Enterprise Library Database object opens and closes a connection by
        ' itself.
        Dim db As Database = New SqlDatabase(General.Conexion)
        dbCommand = db.GetSqlStringCommand(Query)
        Dim dt As New DataTable
        Dim du As New DataColumn
        Try
            ' CommandTimeout is in seconds, so this very large value practically removes the
            ' client-side limit. Every command in the class uses the same value.
            dbCommand.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(dbCommand).Tables(0)
            ' The ok column is added after the data is loaded, so it is not part of the SQL and
            ' nothing here writes it back. The first AcceptChanges marks the loaded rows as
            ' unchanged before ok is filled.
            du = New DataColumn
            du.DataType = System.Type.GetType("System.Boolean")
            du.ColumnName = "ok"
            dt.Columns.Add(du)
            dt.AcceptChanges()
            ' A newly added column holds DBNull in existing rows. Setting False gives bound
            ' checkboxes and Boolean casts a real value. The second AcceptChanges then commits
            ' those values, so RowState shows only the caller's later edits.
            For Each dr As DataRow In dt.Rows
                dr("ok") = False
            Next
            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            ' The original exception is replaced by a plain Exception that carries only its
            ' message, so callers cannot catch SqlException from this class and the inner stack
            ' trace is not kept. Every Catch block in the class follows this pattern.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the lines of one voucher, with display values looked up from m_personas,
    ''' m_tipo_persona, proyectos, documentos, plan_contable and plan_contable_anexo. The account
    ''' description is found through plan_contable_empresa_anio for the header's company and year,
    ''' so the same account code can show a different description in another year. Lines are ordered
    ''' by dh with null read as D, which puts D lines before H lines. No secondary order is given,
    ''' so the order within each group is whatever the server returns.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(IdVoucher As Integer, Filtro As String) As DataTable
        Dim dbCommand As Common.DbCommand
        ' The per-line debe and haber columns split the line amount by dh, and both are 0.0 when
        ' the joined header has anulado 'S'. Nullable text columns come back as empty strings and
        ' ids as 0, so callers need no DBNull checks on them. fecha, fecha_vencimiento,
        ' importe_soles, importe_dolares and tipo_cambio can still be DBNull. WITH (NOLOCK) reads
        ' without waiting for writers, so a voucher that is being saved at the same moment can
        ' appear partly written.
        Dim Query As String = "SELECT " & _
        "a.secuencia," & _
        "ISNULL(a.dh,'D') AS dh," & _
        "ISNULL(a.glosa,'') AS glosa," & _
        "ISNULL(a.partida,'') AS partida," & _
        "ISNULL(a.codigo_concepto,0) AS codigo_concepto," & _
        "ISNULL(a.cuenta,'') AS cuenta," & _
        "ISNULL(c.descripcion,'') AS tipo_per," & _
        "ISNULL(a.tipo_persona,'0') AS tipo_persona," & _
        "ISNULL(a.idpersona,'') AS idpersona," & _
        "ISNULL(b.persona,'') AS persona," & _
        "ISNULL(a.centro_costo,'') AS centro_costo," & _
        "a.fecha," & _
        "a.fecha_vencimiento," & _
        "ISNULL(a.analitico,'') AS analitico," & _
        "ISNULL(a.codigo_documento,'') AS codigo_documento," & _
        "ISNULL(a.documento,'') AS documento," & _
        "ISNULL(a.flag_inafecto,'N') AS flag_inafecto," & _
        "ISNULL(a.flag_afecto,'N') AS flag_afecto," & _
        "ISNULL(a.idproyecto,0) AS idproyecto," & _
        "ISNULL(f.proyecto,'') AS proyecto," & _
        "a.importe_soles," & _
        "a.importe_dolares," & _
        "ISNULL(a.secuencia_origen,0) AS secuencia_origen,a.tipo_cambio," & _
        "ISNULL(h.abreviado,'') AS tipo_doc," & _
        "ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END) AS codigo_moneda," & _
        "debe_soles=CASE WHEN ISNULL(g.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(a.dh,'D')='D' THEN ISNULL(a.importe_soles,0.0) ELSE 0.0 END) END," & _
        "haber_soles=CASE WHEN ISNULL(g.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(a.dh,'D')='H' THEN ISNULL(a.importe_soles,0.0) ELSE 0.0 END) END," & _
        "debe_dolares=CASE WHEN ISNULL(g.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(a.dh,'D')='D' THEN ISNULL(a.importe_dolares,0.0) ELSE 0.0 END) END," & _
        "haber_dolares=CASE WHEN ISNULL(g.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(a.dh,'D')='H' THEN ISNULL(a.importe_dolares,0.0) ELSE 0.0 END) END," & _
        "ISNULL(e.descripcion,'') AS cuenta_nombre," & _
        "ISNULL(a.idanexo,0) AS idanexo," & _
        "ISNULL(i.anexo,'') AS anexo " & _
        "FROM detalle_voucher a WITH (NOLOCK) " & _
        "LEFT JOIN m_personas b WITH (NOLOCK) ON a.idpersona=b.idpersona " & _
        "LEFT JOIN m_tipo_persona c WITH (NOLOCK) ON a.tipo_persona=c.tipo_persona " & _
        "LEFT JOIN cabecera_voucher g WITH (NOLOCK) ON a.idvoucher=g.idvoucher " & _
        "LEFT JOIN proyectos f WITH (NOLOCK) ON a.idproyecto=f.idproyecto " & _
        "LEFT JOIN documentos h WITH (NOLOCK) ON a.codigo_documento=h.codigo_documento " & _
        "LEFT JOIN plan_contable_empresa_anio z WITH (NOLOCK) ON z.idempresa=g.idempresa AND g.anio=z.anio " & _
        "LEFT JOIN plan_contable e WITH (NOLOCK) ON a.cuenta=e.cuenta AND z.idplancontable=e.idplancontable " & _
        "LEFT JOIN plan_contable_anexo i WITH (NOLOCK) ON a.idanexo=i.idanexo " & _
        "WHERE a.idvoucher='" & IdVoucher & "' "
        ' Filtro is appended verbatim after AND, so it must be a complete SQL condition written
        ' against this query's aliases, such as a for detalle_voucher and g for the header. An
        ' empty string adds nothing.
        If Filtro <> "" Then Query &= "AND " & Filtro & " "
        Query &= "ORDER BY ISNULL(a.dh,'D')"
        Dim db As Database = New SqlDatabase(General.Conexion)
        dbCommand = db.GetSqlStringCommand(Query)
        Try
            dbCommand.CommandTimeout = 100000000
            ' Tables(0) is the single result set, and it is returned as loaded, with no extra
            ' columns.
            Dim dt As DataTable = db.ExecuteDataSet(dbCommand).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates a voucher and its lines inside a transaction this method owns. It returns the new
    ''' idvoucher, or 0 when any step reports failure, in which case everything is rolled back. The
    ''' steps run in a fixed order: audit id, audit movement, next voucher number, header insert,
    ''' identity read, line inserts, then USP_CON_VOUCHR_MAY, and each step needs the result of the
    ''' one before. BE.IdAuditoria is overwritten with the new audit id even when the call later
    ''' fails and rolls back.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As BusinessEntities.Voucher_BE) As Integer

        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand
        Dim dbCommanddetalle As Common.DbCommand
        ' Counts the lines appended to the batch, so the batch's affected-row total can be
        ' compared with it.
        Dim fila As Integer = 0
        Dim idvoucher As Integer = 0

        Dim Query, QueryDetalle As String
        ' Sequential number within company, year, month and book. It is separate from the identity
        ' idvoucher that is returned to the caller.
        Dim voucher As Integer = 0

        Try
            Using cnx As Common.DbConnection = db.CreateConnection
                cnx.Open()
                ' The transaction is passed to every command below, including the Auditoria_DAO
                ' calls, so audit rows and voucher rows commit or roll back together.
                Dim transaction As System.Data.Common.DbTransaction = cnx.BeginTransaction
                Try
                    ' Auditoria_DAO.Nuevo must return a positive id. A result of 0 or less skips
                    ' every later step and ends in rollback with a 0 result.
                    BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_VOUCHER", transaction)
                    If BE.IdAuditoria > 0 Then
                        ' The movement records the NUEVO_VOUCHER action with BE.Glosa as its text,
                        ' and it must return True for creation to continue.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, TelviZo.DataAccess.Auditoria_DAO.Accion.NUEVO_VOUCHER, BE.Glosa, transaction) Then
                            ' Finds the highest positive voucher number for this company, year,
                            ' month and book. UPDLOCK with HOLDLOCK keeps the scanned range locked
                            ' until the transaction ends, so a concurrent creation in the same
                            ' book waits instead of reading the same maximum. TOP 1 with ORDER BY
                            ' voucher DESC gives at most one row, so the loop assigns only once: a
                            ' maximum of 17 gives 18, and no matching row gives 1.
                            Query = "SELECT TOP 1 ISNULL(voucher,0) AS voucher FROM cabecera_voucher WITH (UPDLOCK, HOLDLOCK) WHERE anio='" & BE.Anio & "' AND mes='" & BE.Mes & "' AND idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND codigo_libro='" & Escapar(BE.Codigo_Libro) & "' AND ISNULL(voucher,0)>0 ORDER BY voucher DESC"
                            dbCommand = db.GetSqlStringCommand(Query)
                            dbCommand.CommandTimeout = 100000000
                            Using dr As Common.DbDataReader = db.ExecuteReader(dbCommand, transaction)
                                If dr.HasRows = True Then
                                    Do While dr.Read
                                        ' dr("voucher") is an Object. Adding 1 relies on
                                        ' late-bound conversion to a number before the result is
                                        ' stored in the Integer.
                                        voucher = dr("voucher") + 1
                                    Loop
                                Else
                                    voucher = 1
                                End If
                                ' The reader is closed before the next command runs on the same
                                ' connection, because a SqlConnection allows only one open reader
                                ' unless MARS is enabled.
                                dr.Close()
                            End Using
                            dbCommand.Dispose()

                            Query = ""
                            ' Inserts the header with codigo_estado fixed to '04', anulado 'N',
                            ' and every other listed flag except flag_automatico fixed to 'N'.
                            ' Both moneda and codigo_moneda come from BE, so callers must keep
                            ' them consistent: readers prefer codigo_moneda and fall back to
                            ' moneda only when codigo_moneda is null.
                            Query = "INSERT INTO cabecera_voucher "
                            Query &= "(idempresa,anio,mes,codigo_libro,fecha,glosa,tipo_cambio,codigo_estado,idauditoria,anulado,flag_automatico,por_mayorizar,asiento_automatico,flag_asiento_venta,flag_asiento_cobranza,flag_asiento_letraxcobrar,flag_asiento_cierre_pos,flag_asiento_adelanto,moneda,codigo_moneda,voucher) "
                            Query &= "VALUES "
                            Query &= "("
                            Query &= "'" & ConfigurationManager.AppSettings("idempresa") & "',"
                            Query &= "'" & BE.Anio & "',"
                            Query &= "'" & BE.Mes & "',"
                            Query &= "'" & Escapar(BE.Codigo_Libro) & "',"
                            ' Definiciones.MiFecha formats the date for the SQL literal. Only the
                            ' Date part is passed, so any time of day in BE.Fecha is dropped.
                            Query &= "'" & Definiciones.MiFecha(BE.Fecha.Date) & "',"
                            Query &= "'" & Escapar(BE.Glosa) & "',"
                            Query &= "'" & BE.Tipo_Cambio & "',"
                            Query &= "'04',"
                            Query &= "'" & BE.IdAuditoria & "',"
                            Query &= "'N',"
                            Query &= "'" & Escapar(BE.Flag_Automatico) & "',"
                            Query &= "'N',"
                            Query &= "'N','N','N','N','N','N',"
                            Query &= "'" & Escapar(BE.Moneda) & "',"
                            Query &= "'" & Escapar(BE.Codigo_Moneda) & "',"
                            ' The number is written in the same transaction that still holds the
                            ' range lock from the numbering query, so no other creator in the same
                            ' book can take it before commit.
                            Query &= "'" & voucher & "') "
                            dbCommand = db.GetSqlStringCommand(Query)
                            dbCommand.CommandTimeout = 100000000
                            ' A header insert that affects anything other than exactly one row
                            ' counts as failure and leads to rollback.
                            If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                                dbCommand.Dispose()
                                Query = ""
                                ' SELECT @@IDENTITY runs on the same transaction's connection and
                                ' returns the last identity value generated in that session. Its
                                ' result is taken as the new idvoucher.
                                Query = "SELECT @@IDENTITY"
                                dbCommand = db.GetSqlStringCommand(Query)
                                dbCommand.CommandTimeout = 100000000
                                ' ExecuteScalar returns the identity as a numeric Object, which is
                                ' converted implicitly to Integer. A value above Integer.MaxValue
                                ' would overflow at this point.
                                idvoucher = db.ExecuteScalar(dbCommand, transaction)
                                QueryDetalle = ""
                                ' A Nothing Detalles list is allowed. It produces a header-only
                                ' voucher, which the Else branch below handles.
                                If Not IsNothing(BE.Detalles) Then
                                    For Each item As Voucher_BE.DetalleBE In BE.Detalles
                                        fila += 1
                                        ' Each line becomes its own INSERT statement ending in a
                                        ' semicolon, and all of them are sent as one batch. Empty
                                        ' strings and zero ids become SQL NULL, and a
                                        ' Fecha_Vencimiento equal to Nothing, that is
                                        ' DateTime.MinValue, also becomes NULL. Amounts pass
                                        ' through Math.Abs, so -250.5 is saved as 250.5 and the
                                        ' side is carried only by dh. secuencia_origen is set to
                                        ' the line's own secuencia, which makes the line count in
                                        ' the header totals of Listar_Todos_Cabecera.
                                        QueryDetalle = QueryDetalle & "" &
                                                "INSERT INTO detalle_voucher (" &
                                                "idvoucher,secuencia," &
                                                "partida," &
                                                "codigo_concepto," &
                                                "cuenta," &
                                                "tipo_persona," &
                                                "idpersona," &
                                                "glosa,codigo_moneda," &
                                                "codigo_documento," &
                                                "documento," &
                                                "centro_costo," &
                                                "dh,fecha," &
                                                "importe_soles,importe_dolares," &
                                                "costeado,es_pago," &
                                                "es_retencion,autocompletar, " &
                                                "moneda,tipo_cambio," &
                                                "flag_inafecto,flag_afecto," &
                                                "analitico,flag_documento_anulado," &
                                                "fecha_vencimiento," &
                                                "idproyecto," &
                                                "secuencia_origen," &
                                                "idanexo) " &
                                                "VALUES " &
                                                "(" &
                                                "'" & idvoucher & "'," &
                                                "'" & item.Secuencia & "'," &
                                                "" & IIf(item.Partida = "", "NULL", "'" & Escapar(item.Partida) & "'") & "," &
                                                "" & IIf(item.Codigo_Concepto = 0, "NULL", "'" & item.Codigo_Concepto & "'") & "," &
                                                "" & IIf(item.Cuenta = "", "NULL", "'" & Escapar(item.Cuenta) & "'") & "," &
                                                "" & IIf(item.Tipo_Persona = 0, "NULL", "'" & item.Tipo_Persona & "'") & "," &
                                                "" & IIf(item.IdPersona = 0, "NULL", "'" & item.IdPersona & "'") & "," &
                                                "'" & Escapar(item.Glosa) & "','" & Escapar(item.Codigo_Moneda) & "'," &
                                                "" & IIf(item.Codigo_Documento = "", "NULL", "'" & Escapar(item.Codigo_Documento) & "'") & "," &
                                                "" & IIf(item.Documento = "", "NULL", "'" & Escapar(item.Documento) & "'") & "," &
                                                "" & IIf(item.Centro_Costo = "", "NULL", "'" & Escapar(item.Centro_Costo) & "'") & "," &
                                                "'" & Escapar(item.DH) & "','" & Definiciones.MiFecha(item.Fecha.Date) & "'," &
                                                "'" & Math.Abs(item.Importe_Soles) & "','" & Math.Abs(item.Importe_Dolares) & "'," &
                                                "'N','N'," &
                                                "'N','N'," &
                                                "'" & Escapar(item.Moneda) & "','" & item.Tipo_Cambio & "'," &
                                                "'" & Escapar(item.Flag_Inafecto) & "','" & Escapar(item.Flag_Afecto) & "'," &
                                                "'" & Escapar(item.Analitico) & "','N'," &
                                                "" & IIf(item.Fecha_Vencimiento = Nothing, "NULL", "'" & Definiciones.MiFecha(item.Fecha_Vencimiento.Date) & "'") & "," &
                                                "" & IIf(item.IdProyecto = 0, "NULL", "'" & item.IdProyecto & "'") & "," &
                                                "'" & item.Secuencia & "'," &
                                                "" & IIf(item.IdAnexo = 0, "NULL", "'" & item.IdAnexo & "'") & "); "
                                    Next
                                End If
                                ' An empty batch means there are no lines. ADO.NET refuses to
                                ' execute an empty command text, so that case goes to the Else
                                ' branch.
                                If QueryDetalle <> "" Then
                                    dbCommanddetalle = db.GetSqlStringCommand(QueryDetalle)
                                    dbCommanddetalle.CommandTimeout = 100000000
                                    ' ExecuteNonQuery on a multi-statement batch returns the sum
                                    ' of the rows affected, so three lines must report exactly 3.
                                    ' Any other count falls through to rollback.
                                    If db.ExecuteNonQuery(dbCommanddetalle, transaction) = fila Then
                                        QueryDetalle = ""
                                        dbCommanddetalle.Dispose()
                                        ' The procedure is called with the new idvoucher and 0
                                        ' inside the same transaction, so it sees the uncommitted
                                        ' header and lines. Only a scalar result equal to 0 leads
                                        ' to commit. Any other result rolls back and returns 0.
                                        QueryDetalle = "EXEC USP_CON_VOUCHR_MAY " & idvoucher & ",0"
                                        dbCommanddetalle = db.GetSqlStringCommand(QueryDetalle)
                                        dbCommanddetalle.CommandTimeout = 100000000
                                        If db.ExecuteScalar(dbCommanddetalle, transaction) = 0 Then
                                            transaction.Commit()
                                            Return idvoucher
                                        End If
                                    End If
                                Else
                                    ' Header-only path: the procedure still runs inside the
                                    ' transaction, and its result decides whether to commit. After
                                    ' the commit it is executed a second time through db with no
                                    ' transaction, on a separate connection, and that second
                                    ' result is ignored.
                                    QueryDetalle = "EXEC USP_CON_VOUCHR_MAY " & idvoucher & ",0"
                                    dbCommanddetalle = db.GetSqlStringCommand(QueryDetalle)
                                    dbCommanddetalle.CommandTimeout = 100000000
                                    If db.ExecuteScalar(dbCommanddetalle, transaction) = 0 Then
                                        transaction.Commit()
                                        dbCommand.Dispose()
                                        dbCommand = db.GetSqlStringCommand("exec USP_CON_VOUCHR_MAY " & idvoucher & ",0")
                                        dbCommand.CommandTimeout = 100000000
                                        db.ExecuteNonQuery(dbCommand)
                                        Return idvoucher
                                    End If

                                End If
                            End If
                        End If
                    End If
                    ' Reached whenever a check above fails. The caller gets 0 instead of an
                    ' exception.
                    transaction.Rollback()
                    Return 0
                Catch e As Exception
                    ' An exception also rolls back before it is rethrown, and the Using block then
                    ' closes the connection.
                    transaction.Rollback()
                    Throw New Exception(e.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs the same creation sequence as the self-contained Nuevo, but can join a caller's
    ''' transaction. When transaction is Nothing it begins one on its own connection and sets
    ''' tiene_transaction so that it commits. When a transaction is passed it never commits, leaving
    ''' that to the caller, but on a failed check or an exception it still calls Rollback on that
    ''' transaction. A caller that passes a transaction must therefore expect it to be ended after a
    ''' 0 result or an exception.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As BusinessEntities.Voucher_BE, transaction As System.Data.Common.DbTransaction) As Integer

        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand
        Dim dbCommanddetalle As Common.DbCommand
        Dim fila As Integer = 0
        Dim idvoucher As Integer = 0
        Dim Query, QueryDetalle As String
        Dim voucher As Integer = 0
        ' True only when this call created the transaction, and only then does this call commit
        ' it.
        Dim tiene_transaction As Boolean = False
        Try
            ' The connection is opened in every case. The commands below run on the connection of
            ' whichever transaction ends up being used.
            Using cnx As Common.DbConnection = db.CreateConnection
                cnx.Open()
                If IsNothing(transaction) Then
                    transaction = cnx.BeginTransaction
                    tiene_transaction = True
                End If
                Try
                    BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_VOUCHER", transaction)
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, TelviZo.DataAccess.Auditoria_DAO.Accion.NUEVO_VOUCHER, BE.Glosa, transaction) Then
                            Query = "SELECT TOP 1 ISNULL(voucher,0) AS voucher FROM cabecera_voucher WITH (UPDLOCK, HOLDLOCK) WHERE anio='" & BE.Anio & "' AND mes='" & BE.Mes & "' AND idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND codigo_libro='" & Escapar(BE.Codigo_Libro) & "' AND ISNULL(voucher,0)>0 ORDER BY voucher DESC"
                            dbCommand = db.GetSqlStringCommand(Query)
                            dbCommand.CommandTimeout = 100000000
                            Using dr As Common.DbDataReader = db.ExecuteReader(dbCommand, transaction)
                                If dr.HasRows = True Then
                                    Do While dr.Read
                                        voucher = dr("voucher") + 1

                                    Loop
                                Else
                                    voucher = 1

                                End If
                                dr.Close()
                            End Using

                            dbCommand.Dispose()
                            Query = ""
                            Query = "INSERT INTO cabecera_voucher "
                            Query &= "(idempresa,anio,mes,codigo_libro,fecha,glosa,tipo_cambio,codigo_estado,idauditoria,anulado,flag_automatico,por_mayorizar,asiento_automatico,flag_asiento_venta,flag_asiento_cobranza,flag_asiento_letraxcobrar,flag_asiento_cierre_pos,flag_asiento_adelanto,moneda,codigo_moneda,voucher) "
                            Query &= "VALUES "
                            Query &= "("
                            Query &= "'" & ConfigurationManager.AppSettings("idempresa") & "',"
                            Query &= "'" & BE.Anio & "',"
                            Query &= "'" & BE.Mes & "',"
                            Query &= "'" & Escapar(BE.Codigo_Libro) & "',"
                            Query &= "'" & Definiciones.MiFecha(BE.Fecha.Date) & "',"
                            Query &= "'" & Escapar(BE.Glosa) & "',"
                            Query &= "'" & BE.Tipo_Cambio & "',"
                            Query &= "'04',"
                            Query &= "'" & BE.IdAuditoria & "',"
                            Query &= "'N',"
                            Query &= "'" & Escapar(BE.Flag_Automatico) & "',"
                            Query &= "'N',"
                            Query &= "'N','N','N','N','N','N',"
                            Query &= "'" & Escapar(BE.Moneda) & "',"
                            Query &= "'" & Escapar(BE.Codigo_Moneda) & "',"
                            Query &= "'" & voucher & "') "
                            dbCommand = db.GetSqlStringCommand(Query)
                            dbCommand.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                                dbCommand.Dispose()
                                Query = ""
                                Query = "SELECT @@IDENTITY"
                                dbCommand = db.GetSqlStringCommand(Query)
                                dbCommand.CommandTimeout = 100000000
                                idvoucher = db.ExecuteScalar(dbCommand, transaction)
                                QueryDetalle = ""
                                If Not IsNothing(BE.Detalles) Then
                                    For Each item As Voucher_BE.DetalleBE In BE.Detalles
                                        ' Lines whose Moneda is D are saved with moneda $. The
                                        ' first Nuevo overload and the bulk-copy overload store
                                        ' Moneda exactly as given.
                                        If item.Moneda = "D" Then
                                            item.Moneda = "$"
                                        End If
                                        fila += 1
                                        QueryDetalle = QueryDetalle & "" &
                                                "INSERT INTO detalle_voucher (" &
                                                "idvoucher,secuencia," &
                                                "partida," &
                                                "codigo_concepto," &
                                                "cuenta," &
                                                "tipo_persona," &
                                                "idpersona," &
                                                "glosa,codigo_moneda," &
                                                "codigo_documento," &
                                                "documento," &
                                                "centro_costo," &
                                                "dh,fecha," &
                                                "importe_soles,importe_dolares," &
                                                "costeado,es_pago," &
                                                "es_retencion,autocompletar, " &
                                                "moneda,tipo_cambio," &
                                                "flag_inafecto,flag_afecto," &
                                                "analitico,flag_documento_anulado," &
                                                "fecha_vencimiento," &
                                                "idproyecto," &
                                                "secuencia_origen," &
                                                "idanexo) " &
                                                "VALUES " &
                                                "(" &
                                                "'" & idvoucher & "'," &
                                                "'" & item.Secuencia & "'," &
                                                "" & IIf(item.Partida = "", "NULL", "'" & Escapar(item.Partida) & "'") & "," &
                                                "" & IIf(item.Codigo_Concepto = 0, "NULL", "'" & item.Codigo_Concepto & "'") & "," &
                                                "" & IIf(item.Cuenta = "", "NULL", "'" & Escapar(item.Cuenta) & "'") & "," &
                                                "" & IIf(item.Tipo_Persona = 0, "NULL", "'" & item.Tipo_Persona & "'") & "," &
                                                "" & IIf(item.IdPersona = 0, "NULL", "'" & item.IdPersona & "'") & "," &
                                                "'" & Escapar(item.Glosa) & "','" & Escapar(item.Codigo_Moneda) & "'," &
                                                "" & IIf(item.Codigo_Documento = "", "NULL", "'" & Escapar(item.Codigo_Documento) & "'") & "," &
                                                "" & IIf(item.Documento = "", "NULL", "'" & Escapar(item.Documento) & "'") & "," &
                                                "" & IIf(item.Centro_Costo = "", "NULL", "'" & Escapar(item.Centro_Costo) & "'") & "," &
                                                "'" & Escapar(item.DH) & "','" & Definiciones.MiFecha(item.Fecha.Date) & "'," &
                                                "'" & Math.Abs(item.Importe_Soles) & "','" & Math.Abs(item.Importe_Dolares) & "'," &
                                                "'N','N'," &
                                                "'N','N'," &
                                                "'" & Escapar(item.Moneda) & "','" & item.Tipo_Cambio & "'," &
                                                "'" & Escapar(item.Flag_Inafecto) & "','" & Escapar(item.Flag_Afecto) & "'," &
                                                "'" & Escapar(item.Analitico) & "','N'," &
                                                "" & IIf(item.Fecha_Vencimiento = Nothing, "NULL", "'" & Definiciones.MiFecha(item.Fecha_Vencimiento.Date) & "'") & "," &
                                                "" & IIf(item.IdProyecto = 0, "NULL", "'" & item.IdProyecto & "'") & "," &
                                                "'" & item.Secuencia & "'," &
                                                "" & IIf(item.IdAnexo = 0, "NULL", "'" & item.IdAnexo & "'") & "); "
                                    Next
                                End If
                                If QueryDetalle <> "" Then
                                    dbCommanddetalle = db.GetSqlStringCommand(QueryDetalle)
                                    dbCommanddetalle.CommandTimeout = 100000000
                                    If db.ExecuteNonQuery(dbCommanddetalle, transaction) = fila Then
                                        QueryDetalle = ""
                                        dbCommanddetalle.Dispose()
                                        QueryDetalle = "EXEC USP_CON_VOUCHR_MAY " & idvoucher & ",0"
                                        dbCommanddetalle = db.GetSqlStringCommand(QueryDetalle)
                                        dbCommanddetalle.CommandTimeout = 100000000
                                        If db.ExecuteScalar(dbCommanddetalle, transaction) = 0 Then
                                            ' Commit happens here only when this call owns the
                                            ' transaction. Otherwise the new idvoucher is returned
                                            ' with the work still pending in the caller's
                                            ' transaction.
                                            If tiene_transaction Then transaction.Commit()
                                            Return idvoucher
                                        End If
                                    End If
                                Else
                                    ' Unlike the self-contained overload, this header-only path
                                    ' does not run the procedure again after the commit.
                                    QueryDetalle = "EXEC USP_CON_VOUCHR_MAY " & idvoucher & ",0"
                                    dbCommanddetalle = db.GetSqlStringCommand(QueryDetalle)
                                    dbCommanddetalle.CommandTimeout = 100000000
                                    If db.ExecuteScalar(dbCommanddetalle, transaction) = 0 Then
                                        If tiene_transaction Then transaction.Commit()

                                        Return idvoucher
                                    End If
                                End If
                            End If

                        End If

                    End If
                    ' This Rollback also runs for a caller-owned transaction, so after a 0 result
                    ' the caller's earlier work in that transaction is undone as well.
                    transaction.Rollback()
                    Return 0
                Catch e As Exception
                    transaction.Rollback()
                    Throw New Exception(e.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Follows the transaction handling of Nuevo(BE, transaction) and also stores line Moneda D as
    ''' $. The header, however, ignores BE.Codigo_Libro and BE.Flag_Automatico. The returned value,
    ''' the audit steps and the procedure check are the same as in that overload.
    ''' </summary>
    Public Shared Function Nuevo_Credito(ByVal BE As BusinessEntities.Voucher_BE, transaction As System.Data.Common.DbTransaction) As Integer

        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand
        Dim dbCommanddetalle As Common.DbCommand
        Dim fila As Integer = 0
        Dim idvoucher As Integer = 0
        Dim Query, QueryDetalle As String
        Dim voucher As Integer = 0
        Dim tiene_transaction As Boolean = False
        Try
            Using cnx As Common.DbConnection = db.CreateConnection
                cnx.Open()
                If IsNothing(transaction) Then
                    transaction = cnx.BeginTransaction
                    tiene_transaction = True
                End If
                Try
                    BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_VOUCHER", transaction)
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, TelviZo.DataAccess.Auditoria_DAO.Accion.NUEVO_VOUCHER, BE.Glosa, transaction) Then
                            Query = "SELECT TOP 1 ISNULL(voucher,0) AS voucher FROM cabecera_voucher WITH (UPDLOCK, HOLDLOCK) WHERE anio='" & BE.Anio & "' AND mes='" & BE.Mes & "' AND idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND codigo_libro='" & Escapar(BE.Codigo_Libro) & "' AND ISNULL(voucher,0)>0 ORDER BY voucher DESC"
                            dbCommand = db.GetSqlStringCommand(Query)
                            dbCommand.CommandTimeout = 100000000
                            Using dr As Common.DbDataReader = db.ExecuteReader(dbCommand, transaction)
                                If dr.HasRows = True Then
                                    Do While dr.Read
                                        voucher = dr("voucher") + 1

                                    Loop
                                Else
                                    voucher = 1

                                End If
                                dr.Close()
                            End Using

                            dbCommand.Dispose()
                            Query = ""
                            Query = "INSERT INTO cabecera_voucher "
                            Query &= "(idempresa,anio,mes,codigo_libro,fecha,glosa,tipo_cambio,codigo_estado,idauditoria,anulado,flag_automatico,por_mayorizar,asiento_automatico,flag_asiento_venta,flag_asiento_cobranza,flag_asiento_letraxcobrar,flag_asiento_cierre_pos,flag_asiento_adelanto,moneda,codigo_moneda,voucher) "
                            Query &= "VALUES "
                            Query &= "("
                            Query &= "'" & ConfigurationManager.AppSettings("idempresa") & "',"
                            Query &= "'" & BE.Anio & "',"
                            Query &= "'" & BE.Mes & "',"
                            ' The stored header always gets the fixed book code '001' instead of
                            ' the value in BE.Codigo_Libro.
                            Query &= "'001',"
                            Query &= "'" & Definiciones.MiFecha(BE.Fecha.Date) & "',"
                            Query &= "'" & Escapar(BE.Glosa) & "',"
                            Query &= "'" & BE.Tipo_Cambio & "',"
                            Query &= "'04',"
                            Query &= "'" & BE.IdAuditoria & "',"
                            Query &= "'N',"
                            ' flag_automatico is always written as 'S' here, whatever
                            ' BE.Flag_Automatico holds.
                            Query &= "'S',"
                            Query &= "'N',"
                            Query &= "'N','N','N','N','N','N',"
                            Query &= "'" & Escapar(BE.Moneda) & "',"
                            Query &= "'" & Escapar(BE.Codigo_Moneda) & "',"
                            Query &= "'" & voucher & "') "
                            dbCommand = db.GetSqlStringCommand(Query)
                            dbCommand.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                                dbCommand.Dispose()
                                Query = ""
                                Query = "SELECT @@IDENTITY"
                                dbCommand = db.GetSqlStringCommand(Query)
                                dbCommand.CommandTimeout = 100000000
                                idvoucher = db.ExecuteScalar(dbCommand, transaction)
                                QueryDetalle = ""
                                If Not IsNothing(BE.Detalles) Then
                                    For Each item As Voucher_BE.DetalleBE In BE.Detalles
                                        If item.Moneda = "D" Then
                                            item.Moneda = "$"
                                        End If
                                        fila += 1
                                        QueryDetalle = QueryDetalle & "" &
                                                "INSERT INTO detalle_voucher (" &
                                                "idvoucher,secuencia," &
                                                "partida," &
                                                "codigo_concepto," &
                                                "cuenta," &
                                                "tipo_persona," &
                                                "idpersona," &
                                                "glosa,codigo_moneda," &
                                                "codigo_documento," &
                                                "documento," &
                                                "centro_costo," &
                                                "dh,fecha," &
                                                "importe_soles,importe_dolares," &
                                                "costeado,es_pago," &
                                                "es_retencion,autocompletar, " &
                                                "moneda,tipo_cambio," &
                                                "flag_inafecto,flag_afecto," &
                                                "analitico,flag_documento_anulado," &
                                                "fecha_vencimiento," &
                                                "idproyecto," &
                                                "secuencia_origen," &
                                                "idanexo) " &
                                                "VALUES " &
                                                "(" &
                                                "'" & idvoucher & "'," &
                                                "'" & item.Secuencia & "'," &
                                                "" & IIf(item.Partida = "", "NULL", "'" & Escapar(item.Partida) & "'") & "," &
                                                "" & IIf(item.Codigo_Concepto = 0, "NULL", "'" & item.Codigo_Concepto & "'") & "," &
                                                "" & IIf(item.Cuenta = "", "NULL", "'" & Escapar(item.Cuenta) & "'") & "," &
                                                "" & IIf(item.Tipo_Persona = 0, "NULL", "'" & item.Tipo_Persona & "'") & "," &
                                                "" & IIf(item.IdPersona = 0, "NULL", "'" & item.IdPersona & "'") & "," &
                                                "'" & Escapar(item.Glosa) & "','" & Escapar(item.Codigo_Moneda) & "'," &
                                                "" & IIf(item.Codigo_Documento = "", "NULL", "'" & Escapar(item.Codigo_Documento) & "'") & "," &
                                                "" & IIf(item.Documento = "", "NULL", "'" & Escapar(item.Documento) & "'") & "," &
                                                "" & IIf(item.Centro_Costo = "", "NULL", "'" & Escapar(item.Centro_Costo) & "'") & "," &
                                                "'" & Escapar(item.DH) & "','" & Definiciones.MiFecha(item.Fecha.Date) & "'," &
                                                "'" & Math.Abs(item.Importe_Soles) & "','" & Math.Abs(item.Importe_Dolares) & "'," &
                                                "'N','N'," &
                                                "'N','N'," &
                                                "'" & Escapar(item.Moneda) & "','" & item.Tipo_Cambio & "'," &
                                                "'" & Escapar(item.Flag_Inafecto) & "','" & Escapar(item.Flag_Afecto) & "'," &
                                                "'" & Escapar(item.Analitico) & "','N'," &
                                                "" & IIf(item.Fecha_Vencimiento = Nothing, "NULL", "'" & Definiciones.MiFecha(item.Fecha_Vencimiento.Date) & "'") & "," &
                                                "" & IIf(item.IdProyecto = 0, "NULL", "'" & item.IdProyecto & "'") & "," &
                                                "'" & item.Secuencia & "'," &
                                                "" & IIf(item.IdAnexo = 0, "NULL", "'" & item.IdAnexo & "'") & "); "
                                    Next
                                End If
                                If QueryDetalle <> "" Then
                                    dbCommanddetalle = db.GetSqlStringCommand(QueryDetalle)
                                    dbCommanddetalle.CommandTimeout = 100000000
                                    If db.ExecuteNonQuery(dbCommanddetalle, transaction) = fila Then
                                        QueryDetalle = ""
                                        dbCommanddetalle.Dispose()
                                        QueryDetalle = "EXEC USP_CON_VOUCHR_MAY " & idvoucher & ",0"
                                        dbCommanddetalle = db.GetSqlStringCommand(QueryDetalle)
                                        dbCommanddetalle.CommandTimeout = 100000000
                                        If db.ExecuteScalar(dbCommanddetalle, transaction) = 0 Then
                                            If tiene_transaction Then transaction.Commit()
                                            Return idvoucher
                                        End If
                                    End If
                                Else
                                    QueryDetalle = "EXEC USP_CON_VOUCHR_MAY " & idvoucher & ",0"
                                    dbCommanddetalle = db.GetSqlStringCommand(QueryDetalle)
                                    dbCommanddetalle.CommandTimeout = 100000000
                                    If db.ExecuteScalar(dbCommanddetalle, transaction) = 0 Then
                                        If tiene_transaction Then transaction.Commit()

                                        Return idvoucher
                                    End If
                                End If
                            End If

                        End If

                    End If
                    transaction.Rollback()
                    Return 0
                Catch e As Exception
                    transaction.Rollback()
                    Throw New Exception(e.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a voucher entirely inside the caller's transaction and never commits, rolls back or
    ''' begins a transaction itself, so a 0 result leaves the decision to the caller. It adds eleven
    ''' link columns to the header, from idprovision to idfinanciamiento. Ten of them become NULL
    ''' when their argument is 0 or empty. The secuencia column instead takes Secuencia only when
    ''' Chequera is True, and is NULL otherwise.
    ''' </summary>
    Public Shared Function Nuevo(BE As Voucher_BE, IdProvision As Integer, IdCompensacion As Integer, Codigo_Banco As String, Cuenta_Banco As String, Secuencia As Integer, Cheque As Integer, IdTransaccion As Integer, Movimiento As Integer, Codigo_Transferencia As Integer, IdLiquidacion As Integer, IdFinanciamiento As Integer, Chequera As Boolean, transaction As Common.DbTransaction) As Integer

        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand
        Dim dbCommanddetalle As Common.DbCommand
        Dim fila As Integer = 0
        Dim idvoucher As Integer = 0

        Dim Query, QueryDetalle As String
        Dim voucher As Integer = 0
        Try
            ' A Nothing BE returns 0 before any audit row is written.
            If IsNothing(BE) Then Return 0
            ' BE.IdAuditoria is always replaced by a fresh audit id, even when the caller already
            ' set one.
            BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_VOUCHER", transaction)
            If BE.IdAuditoria > 0 Then
                If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, TelviZo.DataAccess.Auditoria_DAO.Accion.NUEVO_VOUCHER, BE.Glosa, transaction) Then
                    Query = "SELECT TOP 1 ISNULL(voucher,0) AS voucher FROM cabecera_voucher WITH (UPDLOCK, HOLDLOCK) WHERE anio='" & BE.Anio & "' AND mes='" & BE.Mes & "' AND idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND codigo_libro='" & Escapar(BE.Codigo_Libro) & "' AND ISNULL(voucher,0)>0 ORDER BY voucher DESC"
                    dbCommand = db.GetSqlStringCommand(Query)
                    dbCommand.CommandTimeout = 100000000
                    Using dr As Common.DbDataReader = db.ExecuteReader(dbCommand, transaction)
                        If dr.HasRows = True Then
                            Do While dr.Read
                                voucher = dr("voucher") + 1
                            Loop
                        Else
                            voucher = 1
                        End If
                        dr.Close()
                    End Using
                    dbCommand.Dispose()
                    Query = ""
                    ' The values must line up position by position with the column list. The 'N'
                    ' after the six asiento flags shares a line with moneda, so count values
                    ' carefully when adding a column.
                    Query = "INSERT INTO cabecera_voucher " &
                        "(idempresa,anio,mes,codigo_libro,fecha,glosa,tipo_cambio,codigo_estado,idauditoria,anulado,flag_automatico,por_mayorizar,asiento_automatico,flag_asiento_venta,flag_asiento_cobranza,flag_asiento_letraxcobrar,flag_asiento_cierre_pos,flag_asiento_adelanto,moneda,codigo_moneda,voucher,idprovision,idcompensacion,codigo_banco,cuenta_banco,secuencia,cheque,idtransaccion,movimiento,codigo_transferencia,idliquidacion,idfinanciamiento) " &
                        "VALUES " &
                        "(" &
                        "'" & ConfigurationManager.AppSettings("idempresa") & "'," &
                        "'" & BE.Anio & "'," &
                        "'" & BE.Mes & "'," &
                        "'" & Escapar(BE.Codigo_Libro) & "'," &
                        "'" & Definiciones.MiFecha(BE.Fecha.Date) & "'," &
                        "'" & Escapar(BE.Glosa) & "'," &
                        "'" & BE.Tipo_Cambio & "'," &
                        "'04'," &
                        "'" & BE.IdAuditoria & "'," &
                        "'N'," &
                        "'" & Escapar(BE.Flag_Automatico) & "'," &
                        "'N','N'," &
                        "'N','N'," &
                        "'N','N'," &
                        "'N','" & Escapar(BE.Moneda) & "'," &
                        "'" & Escapar(BE.Codigo_Moneda) & "'," &
                        "'" & voucher & "'," &
                        "" & IIf(IdProvision = 0, "NULL", "'" & IdProvision & "'") & "," &
                        "" & IIf(IdCompensacion = 0, "NULL", "'" & IdCompensacion & "'") & "," &
                        "" & IIf(Codigo_Banco = "", "NULL", "'" & Escapar(Codigo_Banco) & "'") & "," &
                        "" & IIf(Cuenta_Banco = "", "NULL", "'" & Escapar(Cuenta_Banco) & "'") & "," &
                        "" & IIf(Chequera = False, "NULL", "'" & Secuencia & "'") & "," &
                        "" & IIf(Cheque = 0, "NULL", "'" & Cheque & "'") & "," &
                        "" & IIf(IdTransaccion = 0, "NULL", "'" & IdTransaccion & "'") & "," &
                        "" & IIf(Movimiento = 0, "NULL", "'" & Movimiento & "'") & "," &
                        "" & IIf(Codigo_Transferencia = 0, "NULL", "'" & Codigo_Transferencia & "'") & "," &
                        "" & IIf(IdLiquidacion = 0, "NULL", "'" & IdLiquidacion & "'") & "," &
                        "" & IIf(IdFinanciamiento = 0, "NULL", "'" & IdFinanciamiento & "'") & ") "
                    dbCommand = db.GetSqlStringCommand(Query)
                    dbCommand.CommandTimeout = 100000000
                    If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                        dbCommand.Dispose()
                        Query = ""
                        Query = "SELECT @@IDENTITY"
                        dbCommand = db.GetSqlStringCommand(Query)
                        dbCommand.CommandTimeout = 100000000
                        idvoucher = db.ExecuteScalar(dbCommand, transaction)
                        QueryDetalle = ""

                        ' BE.Detalles is iterated without a Nothing check. It must be set and hold
                        ' at least one line, because the batch built here is executed without
                        ' checking for an empty text.
                        For Each item As Voucher_BE.DetalleBE In BE.Detalles
                            fila += 1
                            QueryDetalle = QueryDetalle & "" &
                                    "INSERT INTO detalle_voucher (" &
                                    "idvoucher,secuencia," &
                                    "partida," &
                                    "codigo_concepto," &
                                    "cuenta," &
                                    "tipo_persona," &
                                    "idpersona," &
                                    "glosa,codigo_moneda," &
                                    "codigo_documento," &
                                    "documento," &
                                    "centro_costo," &
                                    "dh,fecha," &
                                    "importe_soles,importe_dolares," &
                                    "costeado,es_pago," &
                                    "es_retencion,autocompletar, " &
                                    "moneda,tipo_cambio," &
                                    "flag_inafecto,flag_afecto," &
                                    "analitico,flag_documento_anulado," &
                                    "fecha_vencimiento," &
                                    "idproyecto," &
                                    "secuencia_origen," &
                                    "idanexo) " &
                                    "VALUES " &
                                    "(" &
                                    "'" & idvoucher & "'," &
                                    "'" & item.Secuencia & "'," &
                                    "" & IIf(item.Partida = "", "NULL", "'" & Escapar(item.Partida) & "'") & "," &
                                    "" & IIf(item.Codigo_Concepto = 0, "NULL", "'" & item.Codigo_Concepto & "'") & "," &
                                    "" & IIf(item.Cuenta = "", "NULL", "'" & Escapar(item.Cuenta) & "'") & "," &
                                    "" & IIf(item.Tipo_Persona = 0, "NULL", "'" & item.Tipo_Persona & "'") & "," &
                                    "" & IIf(item.IdPersona = 0, "NULL", "'" & item.IdPersona & "'") & "," &
                                    "'" & Escapar(item.Glosa) & "','" & Escapar(item.Codigo_Moneda) & "'," &
                                    "" & IIf(item.Codigo_Documento = "", "NULL", "'" & Escapar(item.Codigo_Documento) & "'") & "," &
                                    "" & IIf(item.Documento = "", "NULL", "'" & Escapar(item.Documento) & "'") & "," &
                                    "" & IIf(item.Centro_Costo = "", "NULL", "'" & Escapar(item.Centro_Costo) & "'") & "," &
                                    "'" & Escapar(item.DH) & "','" & Definiciones.MiFecha(item.Fecha.Date) & "'," &
                                    "'" & Math.Abs(item.Importe_Soles) & "','" & Math.Abs(item.Importe_Dolares) & "'," &
                                    "'N','N'," &
                                    "'N','N'," &
                                    "'" & Escapar(item.Moneda) & "','" & item.Tipo_Cambio & "'," &
                                    "'" & Escapar(item.Flag_Inafecto) & "','" & Escapar(item.Flag_Afecto) & "'," &
                                    "'" & Escapar(item.Analitico) & "','N'," &
                                    "" & IIf(item.Fecha_Vencimiento = Nothing, "NULL", "'" & Definiciones.MiFecha(item.Fecha_Vencimiento.Date) & "'") & "," &
                                    "" & IIf(item.IdProyecto = 0, "NULL", "'" & item.IdProyecto & "'") & "," &
                                    "'" & item.Secuencia & "'," &
                                    "" & IIf(item.IdAnexo = 0, "NULL", "'" & item.IdAnexo & "'") & "); "
                        Next
                        dbCommanddetalle = db.GetSqlStringCommand(QueryDetalle)
                        dbCommanddetalle.CommandTimeout = 100000000
                        ' Uses >= instead of the exact match in the other overloads, so a batch
                        ' that reports more affected rows than lines is still accepted.
                        If db.ExecuteNonQuery(dbCommanddetalle, transaction) >= fila Then
                            QueryDetalle = ""
                            dbCommanddetalle.Dispose()
                            QueryDetalle = "EXEC USP_CON_VOUCHR_MAY " & idvoucher & ",0"
                            dbCommanddetalle = db.GetSqlStringCommand(QueryDetalle)
                            dbCommanddetalle.CommandTimeout = 100000000
                            ' Returning idvoucher here leaves the header, lines and audit rows
                            ' pending in the caller's transaction, with no commit.
                            If db.ExecuteScalar(dbCommanddetalle, transaction) = 0 Then
                                Return idvoucher
                            End If
                        End If

                    End If
                End If
            End If

            ' Returns 0 without a rollback, so the caller must roll back or otherwise deal with
            ' any statements already executed in its transaction.
            Return 0
        Catch e As Exception
            Throw New Exception(e.Message)
        End Try

    End Function
    ''' <summary>
    ''' Loads one header into a new Voucher_BE. When no row matches it returns that unfilled object,
    ''' not Nothing. Null columns get defaults: 0 for numbers, empty text for codes, N for
    ''' flag_automatico, Nothing for Fecha and 01 for Codigo_Moneda, although the query already
    ''' derives codigo_moneda from moneda when it is null. Lines and the moneda column are not
    ''' loaded.
    ''' </summary>
    Public Shared Function Obtener_Cabecera(ByVal IdVoucher As Integer) As BusinessEntities.Voucher_BE
        Dim dbCommand As Common.DbCommand
        ' with (nolock) reads uncommitted data, so a header that is still being saved can be
        ' returned before its transaction commits.
        Dim Query As String = "SELECT idvoucher,anio,mes,codigo_libro,fecha,glosa,tipo_cambio,codigo_estado,idauditoria,flag_automatico,voucher,ISNULL(codigo_moneda,CASE WHEN ISNULL(moneda,'S')='S' THEN '01' ELSE '02' END) AS codigo_moneda FROM cabecera_voucher with (nolock) WHERE idvoucher='" & IdVoucher & "'"
        Dim db As Database = New SqlDatabase(General.Conexion)
        dbCommand = db.GetSqlStringCommand(Query)
        Dim BE As New BusinessEntities.Voucher_BE
        Try
            dbCommand.CommandTimeout = 100000000
            ' db opens a connection for the reader, and the Using block disposes the reader, which
            ' ends that use of the connection.
            Using dr As Common.DbDataReader = db.ExecuteReader(dbCommand)
                If dr.HasRows = True Then
                    Do While dr.Read

                        BE.IdVoucher = IIf(IsDBNull(dr("idvoucher")) = True, 0, dr("idvoucher"))
                        BE.Anio = IIf(IsDBNull(dr("anio")) = True, 0, dr("anio"))
                        BE.Mes = IIf(IsDBNull(dr("mes")) = True, 0, dr("mes"))
                        BE.Codigo_Libro = IIf(IsDBNull(dr("codigo_libro")) = True, "", dr("codigo_libro"))
                        ' IIf evaluates both branches, so the column is read even when it is null.
                        ' For fecha, the Nothing branch becomes DateTime.MinValue when assigned to
                        ' the Date property.
                        BE.Fecha = IIf(IsDBNull(dr("fecha")) = True, Nothing, dr("fecha"))
                        BE.Glosa = IIf(IsDBNull(dr("glosa")) = True, "", dr("glosa"))
                        BE.Tipo_Cambio = IIf(IsDBNull(dr("tipo_cambio")) = True, 0.0, dr("tipo_cambio"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")) = True, "", dr("codigo_estado"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")) = True, 0, dr("idauditoria"))
                        BE.Flag_Automatico = IIf(IsDBNull(dr("flag_automatico")) = True, "N", dr("flag_automatico"))
                        BE.Voucher = IIf(IsDBNull(dr("voucher")) = True, 0, dr("voucher"))
                        BE.Codigo_Moneda = IIf(IsDBNull(dr("codigo_moneda")) = True, "01", dr("codigo_moneda"))
                    Loop
                    ' If several rows matched, the fields hold the values of the last row read.
                    Return BE
                End If
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the audit id stored on a header, or 0 when the voucher does not exist or has none.
    ''' Actualiza, Anula and Migra create a new audit id when they are given 0.
    ''' </summary>
    Public Shared Function Obtener_IdAuditoria(ByVal IdVoucher As Integer) As Integer
        Dim dbCommand As Common.DbCommand
        Dim Query As String = "SELECT ISNULL(idauditoria,0) AS idauditoria FROM cabecera_voucher WHERE idvoucher='" & IdVoucher & "'"
        Dim db As Database = New SqlDatabase(General.Conexion)
        dbCommand = db.GetSqlStringCommand(Query)
        Dim IdAuditoria As Integer
        Try
            dbCommand.CommandTimeout = 100000000
            Using dr As Common.DbDataReader = db.ExecuteReader(dbCommand)
                If dr.HasRows = True Then
                    Do While dr.Read
                        IdAuditoria = IIf(IsDBNull(dr("idauditoria")) = True, 0, dr("idauditoria"))
                    Loop
                    Return IdAuditoria
                End If
            End Using
            IdAuditoria = 0
            Return IdAuditoria
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the sequential voucher number of a header, not its identity id. A result of 0 covers
    ''' both a missing voucher and an unnumbered one.
    ''' </summary>
    Public Shared Function Obtener_Voucher(ByVal IdVoucher As Integer) As Integer
        Dim dbCommand As Common.DbCommand
        Dim Query As String = "SELECT ISNULL(voucher,0) AS voucher FROM cabecera_voucher WHERE idvoucher='" & IdVoucher & "'"
        Dim db As Database = New SqlDatabase(General.Conexion)
        dbCommand = db.GetSqlStringCommand(Query)
        Dim voucher As Integer
        Try
            dbCommand.CommandTimeout = 100000000
            Using dr As Common.DbDataReader = db.ExecuteReader(dbCommand)
                If dr.HasRows = True Then
                    Do While dr.Read
                        voucher = IIf(IsDBNull(dr("voucher")) = True, 0, dr("voucher"))
                    Loop
                    Return voucher
                End If
            End Using
            voucher = 0
            Return voucher
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Rewrites an existing voucher inside the caller's transaction. It updates the header, deletes
    ''' all its lines, bulk-inserts BE.Detalles again and runs USP_CON_VOUCHR_MAY, returning
    ''' BE.IdVoucher only when that procedure returns 0. It never commits or rolls back. connection
    ''' must be the open connection that owns transaction, because SqlBulkCopy requires its external
    ''' transaction to belong to the connection it writes through.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As BusinessEntities.Voucher_BE, transaction As Data.Common.DbTransaction, connection As Data.Common.DbConnection) As Integer
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand
        Dim dbCommanddetalle As Common.DbCommand
        Dim Query As String
        Dim QueryDetalleDT As String
        Dim DT As New DataTable
        Try
            If IsNothing(BE) Then Return 0
            ' An IdAuditoria of 0 means the voucher has no audit record yet. A nonzero value is
            ' reused, so successive changes accumulate under the same audit id.
            If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_VOUCHER", transaction)
            If BE.IdAuditoria > 0 Then
                ' The MODIFICACION_VOUCHER movement is written before the header changes, and the
                ' shared transaction keeps both together.
                If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, TelviZo.DataAccess.Auditoria_DAO.Accion.MODIFICACION_VOUCHER, BE.Glosa, transaction) Then
                    ' The idvoucher=0 select gives a DataTable with the full column layout of
                    ' detalle_voucher in table order. New line rows are added to it. This matters
                    ' because SqlBulkCopy without column mappings maps columns by position.
                    QueryDetalleDT = "SELECT * FROM detalle_voucher WHERE idvoucher=0"
                    dbCommanddetalle = db.GetSqlStringCommand(QueryDetalleDT)
                    dbCommanddetalle.CommandTimeout = 100000000
                    DT = db.ExecuteDataSet(dbCommanddetalle, transaction).Tables(0)
                    ' Unlike the other Actualiza overloads, this one cleans the header glosa with
                    ' Definiciones.TextoLimpio and also writes flag_automatico. anio, mes,
                    ' codigo_libro and the voucher number are left unchanged.
                    Query = "UPDATE cabecera_voucher SET " &
                        "fecha='" & Definiciones.MiFecha(BE.Fecha.Date) & "'," &
                        "glosa='" & Escapar(Definiciones.TextoLimpio(BE.Glosa)) & "'," &
                        "tipo_cambio='" & BE.Tipo_Cambio & "'," &
                        "moneda='" & Escapar(BE.Moneda) & "'," &
                        "flag_automatico='" & Escapar(BE.Flag_Automatico) & "'," &
                        "idauditoria='" & BE.IdAuditoria & "'," &
                        "codigo_moneda='" & Escapar(BE.Codigo_Moneda) & "' " &
                        "WHERE idvoucher='" & BE.IdVoucher & "' "
                    dbCommand = db.GetSqlStringCommand(Query)
                    dbCommand.CommandTimeout = 100000000
                    ' Lines are replaced only after the header update hits exactly one row, so a
                    ' nonexistent IdVoucher returns 0 before any line is deleted.
                    If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                        QueryDetalleDT = ""
                        dbCommanddetalle.Dispose()
                        QueryDetalleDT = "" &
                            "DELETE FROM detalle_voucher WHERE idvoucher='" & BE.IdVoucher & "' "
                        dbCommanddetalle = db.GetSqlStringCommand(QueryDetalleDT)
                        dbCommanddetalle.CommandTimeout = 100000000
                        ' The row count of the delete is not checked, so a voucher with no
                        ' previous lines goes through the same path.
                        db.ExecuteNonQuery(dbCommanddetalle, transaction)
                        ' Each row gets secuencia_origen equal to its secuencia and absolute
                        ' amounts, as in the SQL inserts. This path also fills area_trabajo,
                        ' area_trabajo_gasto_aprobacion, codigo_usuario_gasto_aprobacion and
                        ' codigo_producto, which the batch INSERTs of the Nuevo methods leave out.
                        For Each item As Voucher_BE.DetalleBE In BE.Detalles
                            Dim dr2 As DataRow
                            dr2 = DT.NewRow
                            ' The header id comes from BE.IdVoucher, the same id whose header was
                            ' just updated.
                            dr2.Item("idvoucher") = BE.IdVoucher
                            dr2.Item("secuencia") = item.Secuencia
                            dr2.Item("partida") = IIf(item.Partida = "", DBNull.Value, item.Partida)
                            dr2.Item("codigo_concepto") = IIf(item.Codigo_Concepto = 0, DBNull.Value, item.Codigo_Concepto)
                            dr2.Item("cuenta") = IIf(item.Cuenta = "", DBNull.Value, item.Cuenta)
                            dr2.Item("tipo_persona") = IIf(item.Tipo_Persona = 0, DBNull.Value, item.Tipo_Persona)
                            dr2.Item("idpersona") = IIf(item.IdPersona = 0, DBNull.Value, item.IdPersona)
                            dr2.Item("glosa") = Definiciones.TextoLimpio(item.Glosa)
                            dr2.Item("codigo_moneda") = item.Codigo_Moneda
                            dr2.Item("codigo_documento") = IIf(item.Codigo_Documento = "", DBNull.Value, item.Codigo_Documento)
                            dr2.Item("documento") = IIf(item.Documento = "", DBNull.Value, item.Documento)
                            dr2.Item("centro_costo") = IIf(item.Centro_Costo = "", DBNull.Value, item.Centro_Costo)
                            dr2.Item("dh") = item.DH
                            dr2.Item("fecha") = item.Fecha.Date
                            dr2.Item("importe_soles") = Math.Abs(item.Importe_Soles)
                            dr2.Item("importe_dolares") = Math.Abs(item.Importe_Dolares)
                            dr2.Item("costeado") = "N"
                            dr2.Item("es_pago") = "N"
                            dr2.Item("es_retencion") = "N"
                            dr2.Item("autocompletar") = "N"
                            dr2.Item("moneda") = item.Moneda
                            dr2.Item("tipo_cambio") = item.Tipo_Cambio
                            dr2.Item("flag_inafecto") = item.Flag_Inafecto
                            dr2.Item("flag_afecto") = item.Flag_Afecto
                            dr2.Item("analitico") = item.Analitico
                            dr2.Item("flag_documento_anulado") = "N"
                            ' A Fecha_Vencimiento equal to Nothing, that is DateTime.MinValue, is
                            ' stored as DBNull. Otherwise only its Date part is kept.
                            dr2.Item("fecha_vencimiento") = IIf(item.Fecha_Vencimiento = Nothing, DBNull.Value, item.Fecha_Vencimiento.Date)
                            dr2.Item("idproyecto") = IIf(item.IdProyecto = 0, DBNull.Value, item.IdProyecto)
                            dr2.Item("secuencia_origen") = item.Secuencia
                            dr2.Item("idanexo") = IIf(item.IdAnexo = 0, DBNull.Value, item.IdAnexo)
                            dr2.Item("area_trabajo") = IIf(item.Area_trabajo = 0, DBNull.Value, item.Area_trabajo)
                            dr2.Item("area_trabajo_gasto_aprobacion") = IIf(item.Area_Trabajo_Gasto_Aprobacion = 0, DBNull.Value, item.Area_Trabajo_Gasto_Aprobacion)
                            dr2.Item("codigo_usuario_gasto_aprobacion") = IIf(item.Codigo_Usuario_Gasto_Aprobacion = "", DBNull.Value, item.Codigo_Usuario_Gasto_Aprobacion)
                            dr2.Item("codigo_producto") = IIf(item.Codigo_producto = "", DBNull.Value, item.Codigo_producto)
                            DT.Rows.Add(dr2)
                        Next
                        DT.AcceptChanges()
                        Dim bulkCopy As New SqlClient.SqlBulkCopy(connection, SqlClient.SqlBulkCopyOptions.Default, transaction)
                        ' Rows are sent in groups of 200. Every group runs inside the caller's
                        ' transaction, so none of them is committed on its own.
                        bulkCopy.BatchSize = 200
                        bulkCopy.DestinationTableName = "DETALLE_VOUCHER"
                        bulkCopy.WriteToServer(DT)
                        QueryDetalleDT = ""
                        dbCommanddetalle.Dispose()
                        QueryDetalleDT = "EXEC USP_CON_VOUCHR_MAY " & BE.IdVoucher & ",0"
                        dbCommanddetalle = db.GetSqlStringCommand(QueryDetalleDT)
                        dbCommanddetalle.CommandTimeout = 100000000
                        ' The procedure sees the newly copied lines because it runs on the same
                        ' transaction.
                        If db.ExecuteScalar(dbCommanddetalle, transaction) = 0 Then
                            Return BE.IdVoucher
                        End If
                    End If
                End If
            End If
            Return 0
        Catch e As Exception
            Throw New Exception(e.Message)
        End Try
    End Function

    ''' <summary>
    ''' Self-contained version of the rewrite. It begins its own transaction, commits and returns
    ''' True on success, and rolls back and returns False when any check fails. Unlike the
    ''' caller-transaction overloads, it also writes codigo_libro from BE. It does not write
    ''' flag_automatico, and it stores glosa, for both header and lines, without TextoLimpio. BE is
    ''' not checked for Nothing.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As BusinessEntities.Voucher_BE) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand
        Dim dbCommanddetalle As Common.DbCommand
        Dim Query As String
        Dim QueryDetalleDT As String
        Dim DT As New DataTable

        Try
            Using cnx As Common.DbConnection = db.CreateConnection
                cnx.Open()
                Dim transaction As System.Data.Common.DbTransaction = cnx.BeginTransaction
                Try
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_VOUCHER", transaction)
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, TelviZo.DataAccess.Auditoria_DAO.Accion.MODIFICACION_VOUCHER, BE.Glosa, transaction) Then
                            QueryDetalleDT = "SELECT * FROM detalle_voucher WHERE idvoucher=0"
                            dbCommanddetalle = db.GetSqlStringCommand(QueryDetalleDT)
                            dbCommanddetalle.CommandTimeout = 100000000
                            ' The layout query runs without the transaction, on a separate
                            ' connection managed by db, so it holds no locks of the update that
                            ' follows.
                            DT = db.ExecuteDataSet(dbCommanddetalle).Tables(0)
                            Query = "UPDATE cabecera_voucher SET " &
                                "fecha='" & Definiciones.MiFecha(BE.Fecha.Date) & "'," &
                                "glosa='" & Escapar(BE.Glosa) & "'," &
                                "tipo_cambio='" & BE.Tipo_Cambio & "'," &
                                "moneda='" & Escapar(BE.Moneda) & "'," &
                                "idauditoria='" & BE.IdAuditoria & "'," &
                                "codigo_moneda='" & Escapar(BE.Codigo_Moneda) & "' ," &
                                "codigo_libro='" & Escapar(BE.Codigo_Libro) & "' " &
                                "WHERE idvoucher='" & BE.IdVoucher & "' "
                            dbCommand = db.GetSqlStringCommand(Query)
                            dbCommand.CommandTimeout = 100000000
                            ' Exactly one updated header is required before the old lines are
                            ' removed. Otherwise control falls through to rollback and False.
                            If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                                QueryDetalleDT = ""
                                dbCommanddetalle.Dispose()
                                QueryDetalleDT = "" &
                                    "DELETE FROM detalle_voucher WHERE idvoucher='" & BE.IdVoucher & "' "
                                dbCommanddetalle = db.GetSqlStringCommand(QueryDetalleDT)
                                dbCommanddetalle.CommandTimeout = 100000000
                                db.ExecuteNonQuery(dbCommanddetalle, transaction)
                                For Each item As Voucher_BE.DetalleBE In BE.Detalles
                                    Dim dr2 As DataRow
                                    dr2 = DT.NewRow
                                    dr2.Item("idvoucher") = BE.IdVoucher
                                    dr2.Item("secuencia") = item.Secuencia
                                    dr2.Item("partida") = IIf(item.Partida = "", DBNull.Value, item.Partida)
                                    dr2.Item("codigo_concepto") = IIf(item.Codigo_Concepto = 0, DBNull.Value, item.Codigo_Concepto)
                                    dr2.Item("cuenta") = IIf(item.Cuenta = "", DBNull.Value, item.Cuenta)
                                    dr2.Item("tipo_persona") = IIf(item.Tipo_Persona = 0, DBNull.Value, item.Tipo_Persona)
                                    dr2.Item("idpersona") = IIf(item.IdPersona = 0, DBNull.Value, item.IdPersona)
                                    dr2.Item("glosa") = item.Glosa
                                    dr2.Item("codigo_moneda") = item.Codigo_Moneda
                                    dr2.Item("codigo_documento") = IIf(item.Codigo_Documento = "", DBNull.Value, item.Codigo_Documento)
                                    dr2.Item("documento") = IIf(item.Documento = "", DBNull.Value, item.Documento)
                                    dr2.Item("centro_costo") = IIf(item.Centro_Costo = "", DBNull.Value, item.Centro_Costo)
                                    dr2.Item("dh") = item.DH
                                    dr2.Item("fecha") = item.Fecha.Date
                                    dr2.Item("importe_soles") = Math.Abs(item.Importe_Soles)
                                    dr2.Item("importe_dolares") = Math.Abs(item.Importe_Dolares)
                                    dr2.Item("costeado") = "N"
                                    dr2.Item("es_pago") = "N"
                                    dr2.Item("es_retencion") = "N"
                                    dr2.Item("autocompletar") = "N"
                                    dr2.Item("moneda") = item.Moneda
                                    dr2.Item("tipo_cambio") = item.Tipo_Cambio
                                    dr2.Item("flag_inafecto") = item.Flag_Inafecto
                                    dr2.Item("flag_afecto") = item.Flag_Afecto
                                    dr2.Item("analitico") = item.Analitico
                                    dr2.Item("flag_documento_anulado") = "N"
                                    dr2.Item("fecha_vencimiento") = IIf(item.Fecha_Vencimiento = Nothing, DBNull.Value, item.Fecha_Vencimiento.Date)
                                    dr2.Item("idproyecto") = IIf(item.IdProyecto = 0, DBNull.Value, item.IdProyecto)
                                    dr2.Item("secuencia_origen") = item.Secuencia
                                    dr2.Item("idanexo") = IIf(item.IdAnexo = 0, DBNull.Value, item.IdAnexo)
                                    dr2.Item("area_trabajo") = IIf(item.Area_trabajo = 0, DBNull.Value, item.Area_trabajo)
                                    dr2.Item("area_trabajo_gasto_aprobacion") = IIf(item.Area_Trabajo_Gasto_Aprobacion = 0, DBNull.Value, item.Area_Trabajo_Gasto_Aprobacion)
                                    dr2.Item("codigo_usuario_gasto_aprobacion") = IIf(item.Codigo_Usuario_Gasto_Aprobacion = "", DBNull.Value, item.Codigo_Usuario_Gasto_Aprobacion)
                                    dr2.Item("codigo_producto") = IIf(item.Codigo_producto = "", DBNull.Value, item.Codigo_producto)
                                    DT.Rows.Add(dr2)
                                Next
                                DT.AcceptChanges()
                                ' The bulk copy writes through cnx, the connection that began the
                                ' transaction, as SqlBulkCopy requires.
                                Dim bulkCopy As New SqlClient.SqlBulkCopy(cnx, SqlClient.SqlBulkCopyOptions.Default, transaction)
                                bulkCopy.BatchSize = 200
                                bulkCopy.DestinationTableName = "DETALLE_VOUCHER"
                                bulkCopy.WriteToServer(DT)

                                QueryDetalleDT = ""
                                dbCommanddetalle.Dispose()
                                QueryDetalleDT = "EXEC USP_CON_VOUCHR_MAY " & BE.IdVoucher & ",0"
                                dbCommanddetalle = db.GetSqlStringCommand(QueryDetalleDT)
                                dbCommanddetalle.CommandTimeout = 100000000
                                ' True is returned only after the in-transaction procedure call
                                ' returns 0 and the commit is done. The procedure then runs once
                                ' more outside any transaction, and that outcome does not change
                                ' the returned True.
                                If db.ExecuteScalar(dbCommanddetalle, transaction) = 0 Then
                                    transaction.Commit()
                                    dbCommand.Dispose()
                                    dbCommand = db.GetSqlStringCommand("exec USP_CON_VOUCHR_MAY " & BE.IdVoucher & ",0")
                                    dbCommand.CommandTimeout = 100000000
                                    db.ExecuteNonQuery(dbCommand)
                                    dbCommand.Dispose()
                                    Return True
                                End If

                            End If
                        End If
                    End If
                    transaction.Rollback()
                    Return False
                Catch e As Exception
                    transaction.Rollback()
                    Throw New Exception(e.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the header and lines in the caller's transaction like the bulk-copy overload, but
    ''' sends the lines as a batch of INSERT statements, so it needs no connection argument. The
    ''' header update writes neither flag_automatico nor codigo_libro. It returns BE.IdVoucher when
    ''' the batch affects exactly one row per line and the procedure returns 0. Otherwise it returns
    ''' 0 without a rollback, leaving cleanup to the caller.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As BusinessEntities.Voucher_BE, transaction As Data.Common.DbTransaction) As Integer
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand
        Dim dbCommanddetalle As Common.DbCommand
        Dim fila As Integer = 0
        Dim Query, QueryDetalle As String
        Try
            If IsNothing(BE) Then Return 0
            If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_VOUCHER", transaction)
            If BE.IdAuditoria > 0 Then
                If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, TelviZo.DataAccess.Auditoria_DAO.Accion.MODIFICACION_VOUCHER, BE.Glosa, transaction) Then
                    Query = "UPDATE cabecera_voucher SET " &
                        "fecha='" & Definiciones.MiFecha(BE.Fecha.Date) & "'," &
                        "glosa='" & Escapar(BE.Glosa) & "'," &
                        "tipo_cambio='" & BE.Tipo_Cambio & "'," &
                        "moneda='" & Escapar(BE.Moneda) & "'," &
                        "idauditoria='" & BE.IdAuditoria & "'," &
                        "codigo_moneda='" & Escapar(BE.Codigo_Moneda) & "' " &
                        "WHERE idvoucher='" & BE.IdVoucher & "' "
                    dbCommand = db.GetSqlStringCommand(Query)
                    dbCommand.CommandTimeout = 100000000
                    If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                        QueryDetalle = ""
                        QueryDetalle = "DELETE FROM detalle_voucher WHERE idvoucher='" & BE.IdVoucher & "' "
                        dbCommanddetalle = db.GetSqlStringCommand(QueryDetalle)
                        dbCommanddetalle.CommandTimeout = 100000000
                        ' Old lines are deleted before the new batch is built. If the batch later
                        ' fails, only the caller's rollback brings them back.
                        db.ExecuteNonQuery(dbCommanddetalle, transaction)
                        QueryDetalle = ""
                        dbCommanddetalle.Dispose()
                        ' BE.Detalles must be set and hold at least one line, since the batch
                        ' built here is executed without checking for an empty text.
                        For Each item As Voucher_BE.DetalleBE In BE.Detalles
                            fila += 1
                            ' This INSERT includes area_trabajo through codigo_producto, so its
                            ' rows match those of the bulk-copy path. Text values are escaped
                            ' because they are embedded in the SQL.
                            QueryDetalle = QueryDetalle & "" &
                                    "INSERT INTO detalle_voucher (" &
                                    "idvoucher,secuencia," &
                                    "partida," &
                                    "codigo_concepto," &
                                    "cuenta," &
                                    "tipo_persona," &
                                    "idpersona," &
                                    "glosa,codigo_moneda," &
                                    "codigo_documento," &
                                    "documento," &
                                    "centro_costo," &
                                    "dh,fecha," &
                                    "importe_soles,importe_dolares," &
                                    "costeado,es_pago," &
                                    "es_retencion,autocompletar, " &
                                    "moneda,tipo_cambio," &
                                    "flag_inafecto,flag_afecto," &
                                    "analitico,flag_documento_anulado," &
                                    "fecha_vencimiento," &
                                    "idproyecto," &
                                    "secuencia_origen," &
                                    "idanexo,area_trabajo,area_trabajo_gasto_aprobacion,codigo_usuario_gasto_aprobacion,codigo_producto) " &
                                    "VALUES " &
                                    "(" &
                                    "'" & BE.IdVoucher & "'," &
                                    "'" & item.Secuencia & "'," &
                                    "" & IIf(item.Partida = "", "NULL", "'" & Escapar(item.Partida) & "'") & "," &
                                    "" & IIf(item.Codigo_Concepto = 0, "NULL", "'" & item.Codigo_Concepto & "'") & "," &
                                    "" & IIf(item.Cuenta = "", "NULL", "'" & Escapar(item.Cuenta) & "'") & "," &
                                    "" & IIf(item.Tipo_Persona = 0, "NULL", "'" & item.Tipo_Persona & "'") & "," &
                                    "" & IIf(item.IdPersona = 0, "NULL", "'" & item.IdPersona & "'") & "," &
                                    "'" & Escapar(item.Glosa) & "','" & Escapar(item.Codigo_Moneda) & "'," &
                                    "" & IIf(item.Codigo_Documento = "", "NULL", "'" & Escapar(item.Codigo_Documento) & "'") & "," &
                                    "" & IIf(item.Documento = "", "NULL", "'" & Escapar(item.Documento) & "'") & "," &
                                    "" & IIf(item.Centro_Costo = "", "NULL", "'" & Escapar(item.Centro_Costo) & "'") & "," &
                                    "'" & Escapar(item.DH) & "','" & Definiciones.MiFecha(item.Fecha.Date) & "'," &
                                    "'" & Math.Abs(item.Importe_Soles) & "','" & Math.Abs(item.Importe_Dolares) & "'," &
                                    "'N','N'," &
                                    "'N','N'," &
                                    "'" & Escapar(item.Moneda) & "','" & item.Tipo_Cambio & "'," &
                                    "'" & Escapar(item.Flag_Inafecto) & "','" & Escapar(item.Flag_Afecto) & "'," &
                                    "'" & Escapar(item.Analitico) & "','N'," &
                                    "" & IIf(item.Fecha_Vencimiento = Nothing, "NULL", "'" & Definiciones.MiFecha(item.Fecha_Vencimiento.Date) & "'") & "," &
                                    "" & IIf(item.IdProyecto = 0, "NULL", "'" & item.IdProyecto & "'") & "," &
                                    "'" & item.Secuencia & "'," &
                                    "" & IIf(item.IdAnexo = 0, "NULL", "'" & item.IdAnexo & "'") & "," &
                                    "" & IIf(item.Area_trabajo = 0, "NULL", "'" & item.Area_trabajo & "'") & "," &
                                    "" & IIf(item.Area_Trabajo_Gasto_Aprobacion = 0, "NULL", "'" & item.Area_Trabajo_Gasto_Aprobacion & "'") & "," &
                                    "" & IIf(item.Codigo_Usuario_Gasto_Aprobacion = "", "NULL", "'" & Escapar(item.Codigo_Usuario_Gasto_Aprobacion) & "'") & "," &
                                    "" & IIf(item.Codigo_producto = "", "NULL", "'" & Escapar(item.Codigo_producto) & "'") & "); "
                        Next
                        dbCommanddetalle = db.GetSqlStringCommand(QueryDetalle)
                        dbCommanddetalle.CommandTimeout = 100000000
                        ' The batch must affect exactly as many rows as there are lines. Any
                        ' mismatch returns 0 with the delete already executed in the caller's
                        ' transaction.
                        If db.ExecuteNonQuery(dbCommanddetalle, transaction) = fila Then
                            QueryDetalle = ""
                            dbCommanddetalle.Dispose()
                            QueryDetalle = "EXEC USP_CON_VOUCHR_MAY " & BE.IdVoucher & ",0"
                            dbCommanddetalle = db.GetSqlStringCommand(QueryDetalle)
                            dbCommanddetalle.CommandTimeout = 100000000
                            If db.ExecuteScalar(dbCommanddetalle, transaction) = 0 Then
                                Return BE.IdVoucher
                            End If
                        End If

                    End If

                End If

            End If
            Return 0
        Catch e As Exception
            Throw New Exception(e.Message)
        End Try
    End Function

    ''' <summary>
    ''' Marks a voucher annulled in its own transaction by setting anulado to 'S' and codigo_estado
    ''' to '05'. Lines are kept, but both Listar functions report zero amounts for it from then on.
    ''' It returns True only when exactly one header was updated, so a nonexistent IdVoucher rolls
    ''' back the audit movement and returns False.
    ''' </summary>
    Public Shared Function Anula(ByVal IdVoucher As Integer, IdAuditoria As Integer) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand
        Dim Query As String = ""

        Try
            Using cnx As Common.DbConnection = db.CreateConnection
                cnx.Open()
                Dim transaction As System.Data.Common.DbTransaction = cnx.BeginTransaction
                Try
                    If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_VOUCHER", transaction)
                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, TelviZo.DataAccess.Auditoria_DAO.Accion.ANULACION_VOUCHER, "ANULACION DE UN ASIENTO CONTABLE", transaction) Then
                            ' Only the annulled flag, state code and audit id change. The voucher
                            ' number and lines stay as they were.
                            Query = "UPDATE cabecera_voucher SET anulado='S',idauditoria='" & IdAuditoria & "',codigo_estado='05' WHERE idvoucher='" & IdVoucher & "' "
                            dbCommand = db.GetSqlStringCommand(Query)
                            dbCommand.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                                transaction.Commit()
                                Return True
                            End If
                        End If
                    End If
                    transaction.Rollback()
                    Return False
                Catch e As Exception
                    transaction.Rollback()
                    Throw New Exception(e.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs the same update as the self-contained Anula but in the caller's transaction, with no
    ''' commit or rollback. An IdVoucher of 0 returns True without doing anything, so callers can
    ''' pass an unset voucher link without checking it first. Glosa is appended to the audit text
    ''' after POR.
    ''' </summary>
    Public Shared Function Anula(ByVal IdVoucher As Integer, IdAuditoria As Integer, Glosa As String, transaction As System.Data.Common.DbTransaction) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand
        Dim Query As String = ""
        Try
            If IdVoucher = 0 Then Return True
            If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_VOUCHER", transaction)
            If IdAuditoria > 0 Then
                If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, TelviZo.DataAccess.Auditoria_DAO.Accion.ANULACION_VOUCHER, "ANULACION DE UN ASIENTO CONTABLE POR " & Glosa, transaction) Then
                    Query = "UPDATE cabecera_voucher SET anulado='S',idauditoria='" & IdAuditoria & "',codigo_estado='05' WHERE idvoucher='" & IdVoucher & "' "
                    dbCommand = db.GetSqlStringCommand(Query)
                    dbCommand.CommandTimeout = 100000000
                    If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                        Return True
                    End If
                End If
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Physically deletes a voucher's lines and then its header in one batch inside the caller's
    ''' transaction, and writes no audit movement. An IdVoucher of 0 returns True. Otherwise True
    ''' means the two deletes together removed at least one row: a header with three lines reports
    ''' 4, while a voucher that is already gone reports 0 and returns False.
    ''' </summary>
    Public Shared Function Extorna(ByVal IdVoucher As Integer, transaction As System.Data.Common.DbTransaction) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand
        Dim Query As String = ""
        Try
            If IdVoucher = 0 Then Return True
            Query = "DELETE FROM detalle_voucher WHERE idvoucher='" & IdVoucher & "'; DELETE FROM cabecera_voucher WHERE idvoucher='" & IdVoucher & "'"
            dbCommand = db.GetSqlStringCommand(Query)
            dbCommand.CommandTimeout = 100000000
            If db.ExecuteNonQuery(dbCommand, transaction) >= 1 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sets flag_migrado to 'S' on one header in its own transaction, reusing or creating an audit
    ''' id and logging a MODIFICACION_VOUCHER movement. It rolls back and returns False when the
    ''' header does not exist. No other method in this class reads flag_migrado.
    ''' </summary>
    Public Shared Function Migra(ByVal IdVoucher As Integer, IdAuditoria As Integer) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand
        Dim Query As String = ""

        Try
            Using cnx As Common.DbConnection = db.CreateConnection
                cnx.Open()
                Dim transaction As System.Data.Common.DbTransaction = cnx.BeginTransaction
                Try
                    If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_VOUCHER", transaction)
                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, TelviZo.DataAccess.Auditoria_DAO.Accion.MODIFICACION_VOUCHER, "MIGRACION DE UN ASIENTO CONTABLE", transaction) Then
                            Query = "UPDATE cabecera_voucher SET flag_migrado='S',idauditoria='" & IdAuditoria & "' WHERE idvoucher='" & IdVoucher & "' "
                            dbCommand = db.GetSqlStringCommand(Query)
                            dbCommand.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                                transaction.Commit()
                                Return True
                            End If
                        End If
                    End If
                    transaction.Rollback()
                    Return False
                Catch e As Exception
                    transaction.Rollback()
                    Throw New Exception(e.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns, in soles, the H amounts minus the D amounts over the lines of non-annulled vouchers
    ''' for one year, account and analitico. Each amount is signed +1 for D and -1 otherwise, then
    ''' the sum is negated: H 500 and D 200 give (200 - 500) * -1 = 300. Any dh other than D,
    ''' including null, counts on the H side. Only headers whose anulado is exactly 'N' count, so a
    ''' null anulado is excluded. With no matching lines SUM is null, which becomes 0.
    ''' </summary>
    Public Shared Function buscarSaldoAnticipo(ByVal anio As Integer, cuenta As String, analitico As String) As Decimal
        Dim dbCommand As Common.DbCommand
        Dim _Saldo As Decimal = 0
        Dim Query As String = "select saldo= (sum(importe_soles * case when b.DH='D' then 1 else -1 end))*-1 from cabecera_voucher a inner join detalle_voucher b on a.idvoucher = b.idvoucher  where @1=a.anio and cuenta=@2 and analitico=@3 and anulado='N' "
        Dim db As Database = New SqlDatabase(General.Conexion)
        dbCommand = db.GetSqlStringCommand(Query)
        ' Unlike the rest of the class, values here are bound as parameters, so cuenta and
        ' analitico need no escaping. @1 is compared with a.anio.
        dbCommand.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
        dbCommand.Parameters("@1").Value = anio
        dbCommand.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
        dbCommand.Parameters("@2").Value = cuenta
        dbCommand.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.VarChar))
        dbCommand.Parameters("@3").Value = analitico
        Try
            dbCommand.CommandTimeout = 100000000
            Using dr As Common.DbDataReader = db.ExecuteReader(dbCommand)
                If dr.HasRows = True Then
                    Do While dr.Read
                        ' IIf returns either 0 or the column value as Object, and the assignment
                        ' converts both to Decimal.
                        _Saldo = IIf(IsDBNull(dr("saldo")) = True, 0, dr("saldo"))
                    Loop
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return _Saldo
    End Function


    ''' <summary>
    ''' The most complete creation path, run inside a caller's transaction and connection. It adds
    ''' creation stamps and six more link columns, codigo_cierre_caja through idrendicion, to the
    ''' header, and writes lines with SqlBulkCopy, including area_trabajo through codigo_producto.
    ''' It never commits or rolls back, and returns the new idvoucher when the procedure returns 0,
    ''' otherwise 0. connection must own transaction, because the bulk copy writes through it.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As BusinessEntities.Voucher_BE, IdProvision As Integer, IdCompensacion As Integer, Codigo_Banco As String, Cuenta_Banco As String, Secuencia As Integer, Cheque As Integer, IdTransaccion As Integer, Movimiento As Integer, Codigo_Transferencia As Integer, IdLiquidacion As Integer, IdFinanciamiento As Integer, Chequera As Boolean, Codigo_Cierre_Caja As Integer, transaction As System.Data.Common.DbTransaction, connection As Data.Common.DbConnection, IdAdelanto As Integer, IdCredito As Integer, Id_Prestamo_Proyecto As Integer, Id_Amortizacion As Integer, IdRendicion As Integer) As Integer
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand
        Dim dbCommanddetalle As Common.DbCommand
        Dim idvoucher As Integer = 0
        Dim Query, QueryDetalleDT As String
        Dim voucher As Integer = 0
        Dim DT As New DataTable
        Try
            ' A Nothing BE makes the call return 0 before any audit row is created.
            If IsNothing(BE) Then Return 0
            ' A new audit id is always created here, replacing any value already on BE.
            BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_VOUCHER", transaction)
            If BE.IdAuditoria > 0 Then
                If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, TelviZo.DataAccess.Auditoria_DAO.Accion.NUEVO_VOUCHER, BE.Glosa, transaction) Then
                    ' Uses the same empty-layout select as Actualiza, but here it is read inside
                    ' the caller's transaction.
                    QueryDetalleDT = "SELECT * FROM detalle_voucher WHERE idvoucher=0"
                    dbCommanddetalle = db.GetSqlStringCommand(QueryDetalleDT)
                    dbCommanddetalle.CommandTimeout = 100000000
                    DT = db.ExecuteDataSet(dbCommanddetalle, transaction).Tables(0)

                    ' The range lock taken here is held until the caller ends its transaction, so
                    ' other creations in the same book wait for that long.
                    Query = "SELECT TOP 1 ISNULL(voucher,0) AS voucher FROM cabecera_voucher WITH (UPDLOCK, HOLDLOCK) WHERE anio='" & BE.Anio & "' AND mes='" & BE.Mes & "' AND idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND codigo_libro='" & Escapar(BE.Codigo_Libro) & "' AND ISNULL(voucher,0)>0 ORDER BY voucher DESC"
                    dbCommand = db.GetSqlStringCommand(Query)
                    dbCommand.CommandTimeout = 100000000
                    Using dr As Common.DbDataReader = db.ExecuteReader(dbCommand, transaction)
                        If dr.HasRows = True Then
                            Do While dr.Read
                                voucher = dr("voucher") + 1
                            Loop
                        Else
                            voucher = 1
                        End If
                        dr.Close()
                    End Using
                    dbCommand.Dispose()
                    Query = ""
                    ' A Codigo_Libro that is Nothing or empty, which VB compares as equal, is
                    ' stored as NULL. glosa is cleaned with TextoLimpio before escaping.
                    ' usuario_creacion comes from the usuario_id app setting and maquina_creacion
                    ' from Definiciones.Maquina. fecha_creacion is the server's GETDATE(), not the
                    ' client clock.
                    Query = "INSERT INTO cabecera_voucher " _
                        & "(idempresa,anio,mes,codigo_libro,fecha,glosa,tipo_cambio,codigo_estado,idauditoria,anulado,flag_automatico,por_mayorizar,asiento_automatico,flag_asiento_venta,flag_asiento_cobranza,flag_asiento_letraxcobrar,flag_asiento_cierre_pos,flag_asiento_adelanto,moneda,codigo_moneda,voucher,idprovision,idcompensacion,codigo_banco,cuenta_banco,secuencia,cheque,idtransaccion,movimiento,codigo_transferencia,idliquidacion,idfinanciamiento," &
                        "usuario_creacion,maquina_creacion,fecha_creacion,codigo_cierre_caja,idadelanto,idcredito,id_prestamo_proyecto,id_amortizacion,idrendicion) " _
                        & "VALUES " _
                        & "(" _
                        & "'" & ConfigurationManager.AppSettings("idempresa") & "'," _
                        & "'" & BE.Anio & "'," _
                        & "'" & BE.Mes & "'," _
                        & "" & IIf(BE.Codigo_Libro = Nothing, "NULL", "'" & Escapar(BE.Codigo_Libro) & "'") & ",'" _
                        & "" & Definiciones.MiFecha(BE.Fecha.Date) & "'," _
                        & "'" & Escapar(Definiciones.TextoLimpio(BE.Glosa)) & "'," _
                        & "'" & BE.Tipo_Cambio & "'," _
                        & "'04'," _
                        & "'" & BE.IdAuditoria & "'," _
                        & "'N'," _
                        & "'" & Escapar(BE.Flag_Automatico) & "'," _
                        & "'N','N'," _
                        & "'N','N'," _
                        & "'N','N'," _
                        & "'N','" & Escapar(BE.Moneda) & "'," _
                        & "'" & Escapar(BE.Codigo_Moneda) & "'," _
                        & "'" & voucher & "'," _
                        & "" & IIf(IdProvision = 0, "NULL", "'" & IdProvision & "'") & "," _
                        & "" & IIf(IdCompensacion = 0, "NULL", "'" & IdCompensacion & "'") & "," _
                        & "" & IIf(Codigo_Banco = "", "NULL", "'" & Escapar(Codigo_Banco) & "'") & "," _
                        & "" & IIf(Cuenta_Banco = "", "NULL", "'" & Escapar(Cuenta_Banco) & "'") & "," _
                        & "" & IIf(Chequera = False, "NULL", "'" & Secuencia & "'") & "," _
                        & "" & IIf(Cheque = 0, "NULL", "'" & Cheque & "'") & "," _
                        & "" & IIf(IdTransaccion = 0, "NULL", "'" & IdTransaccion & "'") & "," _
                        & "" & IIf(Movimiento = 0, "NULL", "'" & Movimiento & "'") & "," _
                        & "" & IIf(Codigo_Transferencia = 0, "NULL", "'" & Codigo_Transferencia & "'") & "," _
                        & "" & IIf(IdLiquidacion = 0, "NULL", "'" & IdLiquidacion & "'") & "," _
                        & "" & IIf(IdFinanciamiento = 0, "NULL", "'" & IdFinanciamiento & "'") & "," _
                        & "'" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & TelviZo.BusinessEntities.Definiciones.Maquina & "',GETDATE()," _
                        & "" & IIf(Codigo_Cierre_Caja = 0, "NULL", "'" & Codigo_Cierre_Caja & "'") & "," _
                        & "" & IIf(IdAdelanto = 0, "NULL", "'" & IdAdelanto & "'") & "," _
                        & "" & IIf(IdCredito = 0, "NULL", "'" & IdCredito & "'") & "," _
                        & "" & IIf(Id_Prestamo_Proyecto = 0, "NULL", "'" & Id_Prestamo_Proyecto & "'") & "," _
                        & "" & IIf(Id_Amortizacion = 0, "NULL", "'" & Id_Amortizacion & "'") & "," _
                        & "" & IIf(IdRendicion = 0, "NULL", "'" & IdRendicion & "'") & "); "
                    dbCommand = db.GetSqlStringCommand(Query)
                    dbCommand.CommandTimeout = 100000000
                    ' Exactly one inserted header is required before the identity is read and the
                    ' lines are built.
                    If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                        dbCommand.Dispose()
                        Query = ""
                        Query = "SELECT @@IDENTITY"
                        dbCommand = db.GetSqlStringCommand(Query)
                        dbCommand.CommandTimeout = 100000000
                        ' idvoucher fills each new DataRow, which links the bulk-copied lines to
                        ' the header just inserted.
                        idvoucher = db.ExecuteScalar(dbCommand, transaction)
                        ' BE.Detalles is iterated without a Nothing check, so the caller must
                        ' always supply the list.
                        For Each item As Voucher_BE.DetalleBE In BE.Detalles
                            Dim dr2 As DataRow
                            dr2 = DT.NewRow
                            dr2.Item("idvoucher") = idvoucher
                            dr2.Item("secuencia") = item.Secuencia
                            dr2.Item("partida") = IIf(item.Partida = "", DBNull.Value, item.Partida)
                            dr2.Item("codigo_concepto") = IIf(item.Codigo_Concepto = 0, DBNull.Value, item.Codigo_Concepto)
                            dr2.Item("cuenta") = IIf(item.Cuenta = "", DBNull.Value, item.Cuenta)
                            dr2.Item("tipo_persona") = IIf(item.Tipo_Persona = 0, DBNull.Value, item.Tipo_Persona)
                            dr2.Item("idpersona") = IIf(item.IdPersona = 0, DBNull.Value, item.IdPersona)
                            dr2.Item("glosa") = TelviZo.BusinessEntities.Definiciones.TextoLimpio(item.Glosa)
                            dr2.Item("codigo_moneda") = item.Codigo_Moneda
                            dr2.Item("codigo_documento") = IIf(item.Codigo_Documento = "", DBNull.Value, item.Codigo_Documento)
                            dr2.Item("documento") = IIf(item.Documento = "", DBNull.Value, item.Documento)
                            dr2.Item("centro_costo") = IIf(item.Centro_Costo = "", DBNull.Value, item.Centro_Costo)
                            dr2.Item("dh") = item.DH
                            dr2.Item("fecha") = item.Fecha.Date
                            dr2.Item("importe_soles") = Math.Abs(item.Importe_Soles)
                            dr2.Item("importe_dolares") = Math.Abs(item.Importe_Dolares)
                            dr2.Item("costeado") = "N"
                            dr2.Item("es_pago") = "N"
                            dr2.Item("es_retencion") = "N"
                            dr2.Item("autocompletar") = "N"
                            dr2.Item("moneda") = item.Moneda
                            dr2.Item("tipo_cambio") = item.Tipo_Cambio
                            dr2.Item("flag_inafecto") = item.Flag_Inafecto
                            dr2.Item("flag_afecto") = item.Flag_Afecto
                            dr2.Item("analitico") = item.Analitico
                            dr2.Item("flag_documento_anulado") = "N"
                            dr2.Item("fecha_vencimiento") = IIf(item.Fecha_Vencimiento = Nothing, DBNull.Value, item.Fecha_Vencimiento.Date)
                            dr2.Item("idproyecto") = IIf(item.IdProyecto = 0, DBNull.Value, item.IdProyecto)
                            dr2.Item("secuencia_origen") = item.Secuencia
                            dr2.Item("idanexo") = IIf(item.IdAnexo = 0, DBNull.Value, item.IdAnexo)
                            dr2.Item("area_trabajo") = IIf(item.Area_trabajo = 0, DBNull.Value, item.Area_trabajo)
                            dr2.Item("area_trabajo_gasto_aprobacion") = IIf(item.Area_Trabajo_Gasto_Aprobacion = 0, DBNull.Value, item.Area_Trabajo_Gasto_Aprobacion)
                            dr2.Item("codigo_usuario_gasto_aprobacion") = IIf(item.Codigo_Usuario_Gasto_Aprobacion = "", DBNull.Value, item.Codigo_Usuario_Gasto_Aprobacion)
                            dr2.Item("codigo_producto") = IIf(item.Codigo_producto = "", DBNull.Value, item.Codigo_producto)
                            DT.Rows.Add(dr2)
                        Next
                        DT.AcceptChanges()
                        Dim bulkCopy As New SqlClient.SqlBulkCopy(connection, SqlClient.SqlBulkCopyOptions.Default, transaction)
                        bulkCopy.BatchSize = 200
                        bulkCopy.DestinationTableName = "DETALLE_VOUCHER"
                        bulkCopy.WriteToServer(DT)

                        QueryDetalleDT = ""
                        dbCommanddetalle.Dispose()
                        QueryDetalleDT = "EXEC USP_CON_VOUCHR_MAY " & idvoucher & ",0"
                        dbCommanddetalle = db.GetSqlStringCommand(QueryDetalleDT)
                        dbCommanddetalle.CommandTimeout = 100000000
                        ' A procedure result of 0 returns the id with everything still uncommitted
                        ' in the caller's transaction.
                        If db.ExecuteScalar(dbCommanddetalle, transaction) = 0 Then
                            Return idvoucher
                        End If
                    End If
                End If
            End If
            ' A 0 result can leave a header already inserted in the caller's transaction, and the
            ' caller decides whether to roll back.
            Return 0
        Catch e As Exception
            Throw New Exception(e.Message)
        End Try

    End Function

    ''' <summary>
    ''' Doubles every single quote so a value can sit inside a '...' SQL literal built by
    ''' concatenation: a'b appears in the statement as 'a''b'. It does not add the surrounding
    ''' quotes. Numbers and dates in this class are concatenated without it.
    ''' </summary>
    Private Shared Function Escapar(ByVal Valor As String) As String
        Return Replace(Valor, "'", "''")
    End Function

End Class
