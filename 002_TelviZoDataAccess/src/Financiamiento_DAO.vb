Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Imports System.Data.Common
Imports System.Data.SqlClient

''' <summary>
''' Keeps financing records in three tables: a header (financiamiento_cabecera), its lines
''' (financiamiento_detalle) and its instalments (financiamiento_cuotas). The listing methods and
''' Obtener_Cabecera each run one read query on a fresh SqlDatabase built from General.Conexion.
''' Nuevo, Actualiza and Anula each open one connection and one transaction. They hand that
''' transaction to the audit, provision, document-transaction and voucher DAOs, so those writes and
''' this class's own statements commit or roll back together. Inside each write method, any step
''' that returns False or 0, or an unexpected row count, leads to a rollback and a False or 0
''' result; an exception also rolls back and is rethrown. Actualiza and Anula read the saved lines
''' through Listar_Todos_Detalles to choose which provision and document-transaction movements to
''' reverse.
''' </summary>
Public Class Financiamiento_DAO

    ''' <summary>
    ''' Returns one row per header of the company named by the "idempresa" app setting, joined by
    ''' LEFT JOIN to person, state, project and voucher, so a header with no voucher or project
    ''' still appears. The total is split by currency: codigo_moneda '01' puts total in
    ''' importe_soles and 0.0 in importe_dolares, '02' does the reverse, and any other code yields
    ''' 0.0 in both. comprobante joins voucher month, book code and voucher number with hyphens; a
    ''' header with no voucher gives '00-000-0000'.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera(ByVal Anio As Integer, ByVal Mes As Integer) As DataTable

        Dim cmd As DbCommand
        Dim BaseDatos As SqlDatabase
        Dim Sql As String

        Sql = "SELECT a.idfinanciamiento,b.persona,a.fecha,a.glosa,a.tipo_cambio,a.codigo_estado,c.estado,ISNULL(a.idauditoria,0) AS idauditoria,d.proyecto,importe_soles=CASE WHEN a.codigo_moneda='01' THEN a.total ELSE 0.0 END,importe_dolares=CASE WHEN a.codigo_moneda='02' THEN a.total ELSE 0.0 END,ISNULL(a.idvoucher,0) AS idvoucher,ISNULL(dbo.FormatNum(e.voucher,'0000'),'0000') AS voucher,(ISNULL(dbo.FormatNum(e.mes,'00'),'00')+'-'+ISNULL(e.codigo_libro,'000')+'-'+ISNULL(dbo.FormatNum(e.voucher,'0000'),'0000')) AS comprobante,ISNULL(e.idauditoria,0) AS idauditoria_vou " & _
              "FROM financiamiento_cabecera a LEFT JOIN m_personas b ON a.idpersona=b.idpersona LEFT JOIN m_estados c ON a.codigo_estado=c.codigo_estado LEFT JOIN proyectos d ON a.idproyecto=d.idproyecto LEFT JOIN cabecera_voucher e ON a.idvoucher=e.idvoucher WHERE a.idempresa='" & Configuration.ConfigurationManager.AppSettings("idempresa") & "' "

        ' The year and month filters are independent, and a value of 0 or less skips a filter.
        ' Anio = 0 with Mes = 3 lists the third month of every year, Anio = 0 with Mes = 0 lists
        ' every header of the company, and a positive Anio with Mes = 0 lists that whole year.
        If Anio > 0 Then
            Sql = Sql & "AND YEAR(a.fecha)='" & Anio & "' "
        End If
        If Mes > 0 Then
            Sql = Sql & "AND MONTH(a.fecha)='" & Mes & "' "
        End If

        ' Sorting is on the formatted voucher text, so headers without a voucher all carry '0000'
        ' and come together at one end of the list.
        Sql = Sql & "ORDER BY ISNULL(dbo.FormatNum(e.voucher,'0000'),'0000')"

        ' Every method builds its own SqlDatabase from General.Conexion, so no connection or
        ' command is shared between calls.
        BaseDatos = New SqlDatabase(General.Conexion)

        cmd = BaseDatos.GetSqlStringCommand(Sql)

        Try
            ' CommandTimeout is in seconds; the same value is set on every command in this class.
            cmd.CommandTimeout = 100000000

            ' The query returns a single result set, so only the first table of the DataSet is
            ' used.
            Return BaseDatos.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the original message; the original
            ' exception type is not passed on.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns every line of one financing with NULL columns mapped to defaults ('' for text, 0 or
    ''' 0.0 for numbers, 'N' for no_registrado). These defaults match the NULLs that Nuevo and
    ''' Actualiza write for empty or zero values, so a saved line reads back as it was entered.
    ''' Actualiza and Anula filter this table on no_registrado, idprovision and idtransaccion to
    ''' choose the movements they reverse.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(ByVal IdFinanciamiento As Integer) As DataTable

        Dim cmd As DbCommand
        Dim BaseDatos As SqlDatabase
        Dim Sql As String

        ' codigo, descripcion and tipo follow one priority: a non-empty partida wins, then a
        ' non-zero codigo_concepto, then a non-empty cuenta, and otherwise all three are ''. For
        ' example, partida '', codigo_concepto 7 and cuenta filled gives codigo '7', the concept's
        ' description and tipo 'CONCEPTO'. An account description is looked up through
        ' plan_contable_empresa_anio, using the header's company and the year of the header date.
        ' doc is '' when either the document abbreviation or the number is NULL.
        Sql = "SELECT a.idfinanciamiento,a.secuencia,a.glosa,a.tipo_cambio,a.importe,ISNULL(a.cuenta,'') AS cuenta,a.dh,ISNULL(a.partida,'') AS partida,ISNULL(a.dtc,0.0) AS dtc,ISNULL(a.codigo_concepto,0) AS codigo_concepto,a.tipo_persona,a.idpersona,b.persona,ISNULL((c.abreviado + ' ' + a.documento),'') AS doc,ISNULL(a.codigo_documento,'') AS codigo_documento,ISNULL(a.documento,'') AS documento,ISNULL(a.idprovision,0) AS idprovision,ISNULL(a.idtransaccion,0) AS idtransaccion,a.codigo_moneda,ISNULL(a.centro_costo,'') AS centro_costo,ISNULL(a.no_registrado,'N') AS no_registrado,a.analitico,a.fecha_emision,a.total_soles,a.total_dolares,a.retencion_soles,a.retencion_dolares,codigo=CASE WHEN ISNULL(a.partida,'')='' THEN CASE WHEN ISNULL(a.codigo_concepto,0)=0 THEN CASE WHEN ISNULL(a.cuenta,'')='' THEN '' ELSE ISNULL(a.cuenta,'') END ELSE CAST(a.codigo_concepto AS VARCHAR) END ELSE ISNULL(a.partida,'') END,descripcion=CASE WHEN ISNULL(a.partida,'')='' THEN CASE WHEN ISNULL(a.codigo_concepto,0)=0 THEN CASE WHEN ISNULL(a.cuenta,'')='' THEN '' ELSE ISNULL(h.descripcion,'') END ELSE ISNULL(g.descripcion,'') END ELSE ISNULL(f.partida_nombre,'') END,tipo=CASE WHEN ISNULL(a.partida,'')='' THEN CASE WHEN ISNULL(a.codigo_concepto,0)=0 THEN CASE WHEN ISNULL(a.cuenta,'')='' THEN '' ELSE 'CUENTA' END ELSE 'CONCEPTO' END ELSE 'PARTIDA' END,ISNULL(a.idanexo,0) AS idanexo,ISNULL(i.anexo,'') AS anexo FROM financiamiento_detalle a LEFT JOIN m_personas b ON a.idpersona=b.idpersona LEFT JOIN documentos c ON a.codigo_documento=c.codigo_documento LEFT JOIN m_partidas f ON a.partida=f.partida LEFT JOIN concepto_contable g ON a.codigo_concepto=g.codigo_concepto LEFT JOIN financiamiento_cabecera x ON a.idfinanciamiento=x.idfinanciamiento LEFT JOIN plan_contable_empresa_anio z ON x.idempresa=z.idempresa AND YEAR(x.fecha)=z.anio LEFT JOIN plan_contable h ON a.cuenta=h.cuenta AND z.idplancontable=h.idplancontable LEFT JOIN plan_contable_anexo i ON a.idanexo=i.idanexo WHERE a.idfinanciamiento='" & IdFinanciamiento & "'"

        BaseDatos = New SqlDatabase(General.Conexion)

        cmd = BaseDatos.GetSqlStringCommand(Sql)

        Try

            cmd.CommandTimeout = 100000000

            Return BaseDatos.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the instalments of one financing, with dias computed by DATEDIFF in days from issue
    ''' to due date. An instalment issued on the 1st and due on the 31st of the same month gives 30.
    ''' The query has no ORDER BY, so it does not fix the row order.
    ''' </summary>
    Public Shared Function Listar_Todos_Cuotas(ByVal IdFinanciamiento As Integer) As DataTable

        Dim cmd As DbCommand
        Dim BaseDatos As SqlDatabase
        Dim Sql As String

        ' idfinanciamiento is compared as a quoted literal; SQL Server converts it back to the
        ' column's type when comparing.
        Sql = "SELECT idfinanciamiento,cuota,fecha_emision,fecha_vence,documento,importe,idprovision," & _
              "DATEDIFF(DAY,fecha_emision,fecha_vence) AS dias " & _
              "FROM financiamiento_cuotas WHERE idfinanciamiento='" & IdFinanciamiento & "' "

        BaseDatos = New SqlDatabase(General.Conexion)

        cmd = BaseDatos.GetSqlStringCommand(Sql)

        Try

            cmd.CommandTimeout = 100000000

            Return BaseDatos.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates a new financing in one transaction and returns its new id, or 0 when any step
    ''' reports failure. The order is fixed. First the audit record and movement type 1. Next, the
    ''' next id is computed. Then provisions, provision movements, document-transaction movements
    ''' and the voucher are created, each given that id. The header is inserted after them because
    ''' it stores the voucher id, and the lines and instalments come last.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Financiamiento_BE, ByVal BE_Prov_Mov As List(Of Provision_BE.MovimientoBE), ByVal Be_Vou As Voucher_BE, ByVal BE_Prov As List(Of Provision_BE), ByVal BE_Doc_Mov As List(Of Documento_Transaccion_BE.MovimientoBE)) As Integer

        Dim db As New SqlDatabase(General.Conexion)

        ' Fila and Fila_Cuo count the INSERT statements queued for lines and instalments, so the
        ' row counts returned by each batch can be checked against them.
        Dim Fila As Integer = 0
        Dim Fila_Cuo As Integer = 0

        Dim IdFinanciamiento As Integer = 0
        Dim IdVoucher As Integer = 0

        Try

            Using Conexion As DbConnection = db.CreateConnection()

                Conexion.Open()

                Using Transaccion As DbTransaction = Conexion.BeginTransaction()

                    Try

                        ' A caller that already holds an audit id reuses it; otherwise a new audit
                        ' record is requested inside the same transaction and written back into
                        ' BE.IdAuditoria.
                        If BE.IdAuditoria = 0 Then
                            BE.IdAuditoria = Auditoria_DAO.Nuevo("FINANCIAMIENTO_CABECERA", Transaccion)
                        End If

                        ' An audit id of 0 or less, or a failed audit movement, skips every write
                        ' and ends at the rollback below.
                        If BE.IdAuditoria > 0 Then

                            If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Glosa, Transaccion) Then

                                'PRIMER COMANDO TRANSACCION'
                                '**************************'

                                Dim Sql1 As String = "SELECT TOP 1 idfinanciamiento FROM financiamiento_cabecera WITH (UPDLOCK, HOLDLOCK) ORDER BY idfinanciamiento DESC"
                                ' The next id is the highest existing idfinanciamiento plus one
                                ' (highest 57 gives 58), and 1 when the table is empty. The query
                                ' is not filtered by idempresa, so all companies share one
                                ' numbering. UPDLOCK with HOLDLOCK keeps the lock until the
                                ' transaction ends, so a concurrent Nuevo running the same SELECT
                                ' waits instead of reading the same maximum.
                                Dim cmd1 As DbCommand = db.GetSqlStringCommand(Sql1)
                                cmd1.CommandTimeout = 100000000

                                Using Resultado1 As DbDataReader = db.ExecuteReader(cmd1, Transaccion)

                                    If Resultado1.HasRows Then
                                        ' TOP 1 returns at most one row, so this loop runs once at
                                        ' most.
                                        While Resultado1.Read
                                            IdFinanciamiento = Resultado1("idfinanciamiento") + 1
                                        End While
                                    Else
                                        IdFinanciamiento = 1
                                    End If

                                    ' The reader must be closed before further commands run on
                                    ' this connection, since one connection cannot execute a new
                                    ' command while a reader is still open on it.
                                    Resultado1.Close()
                                End Using

                                cmd1.Dispose()

                                ' Sql1 is cleared here and reused later for the header INSERT.
                                Sql1 = ""

                                'GENERACION DE LA PROVISION'
                                '**************************'

                                If Provision_DAO.Nuevo(BE_Prov, 0, IdFinanciamiento, False, Transaccion) Then

                                    ' Provisions, their movements and the document-transaction
                                    ' movements are created in that order, each given the new
                                    ' IdFinanciamiento and the open transaction. A False from any
                                    ' of them skips the rest and rolls back everything, including
                                    ' the audit entry.
                                    If Provision_DAO.Nuevo_Movimiento(BE_Prov_Mov, 0, 0, 0, IdFinanciamiento, False, Transaccion) Then

                                        If Documento_Transaccion_DAO.Nuevo_Movimiento(BE_Doc_Mov, 0, 0, 0, IdFinanciamiento, False, Transaccion) Then

                                            ' The voucher is created before the header because the
                                            ' header row stores its idvoucher; a result of 0 or
                                            ' less is treated as failure.
                                            IdVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, 0, "", "", 0, 0, 0, 0, 0, 0, IdFinanciamiento, False, Transaccion)

                                            If IdVoucher > 0 Then

                                                ' The header is inserted with codigo_estado fixed to
                                                ' '04' and idempresa taken from the app setting. An
                                                ' IdProyecto of 0 is stored as NULL, and only the
                                                ' date part of BE.Fecha is formatted through
                                                ' Definiciones.MiFecha. Text values have their
                                                ' apostrophes doubled so they stay inside their
                                                ' quotes.
                                                Sql1 = "INSERT INTO financiamiento_cabecera (idempresa,idfinanciamiento,tipo_cambio,codigo_moneda,glosa,idauditoria,codigo_estado,idproyecto,fecha,total,retencion,tipo_persona,idpersona,flag_retencion,idvoucher) " & _
                                                       "VALUES ('" & Configuration.ConfigurationManager.AppSettings("idempresa") & "'," & _
                                                       "'" & IdFinanciamiento & "','" & BE.Tipo_Cambio & "'," & _
                                                       "'" & Replace(BE.Codigo_Moneda, "'", "''") & "','" & Replace(BE.Glosa, "'", "''") & "'," & _
                                                       "'" & BE.IdAuditoria & "','04'," & _
                                                       "" & IIf(BE.IdProyecto = 0, "NULL", "'" & BE.IdProyecto & "'") & "," & "'" & Definiciones.MiFecha(BE.Fecha.Date) & "'," & _
                                                       "'" & BE.Total & "','" & BE.Retencion & "'," & _
                                                       "'" & BE.Tipo_Persona & "','" & BE.IdPersona & "'," & _
                                                       "'" & Replace(BE.Flag_Retencion, "'", "''") & "','" & IdVoucher & "'); "

                                                Dim cmd2 As DbCommand = db.GetSqlStringCommand(Sql1)
                                                cmd2.CommandTimeout = 100000000

                                                ' Exactly one inserted row is required; any other
                                                ' count ends at the rollback.
                                                If db.ExecuteNonQuery(cmd2, Transaccion) = 1 Then

                                                    'SEGUNDO COMANDO TRANSACCION'
                                                    '***************************'

                                                    Dim Sql2 As String = ""
                                                    ' Sql2 and Sql3 collect one INSERT per line and per
                                                    ' instalment into a single semicolon-separated batch
                                                    ' each, so each batch runs as one command.
                                                    Dim Sql3 As String = ""

                                                    ' Each line adds one INSERT and one to Fila. With
                                                    ' three lines the batch holds three INSERTs, and
                                                    ' ExecuteNonQuery, which sums the affected rows,
                                                    ' must return 3.
                                                    For Each Item_Det As Financiamiento_BE.DetalleBE In BE.Detalles

                                                        Fila += 1

                                                        ' Empty text values and zero ids become NULL. This
                                                        ' applies to partida, codigo_concepto, cuenta,
                                                        ' codigo_documento, documento, idprovision,
                                                        ' centro_costo, idtransaccion and idanexo.
                                                        ' Listar_Todos_Detalles maps those NULLs back to ''
                                                        ' or 0 when reading.
                                                        Sql2 = Sql2 & "INSERT INTO financiamiento_detalle (" & _
                                                               "idfinanciamiento,secuencia," & _
                                                               "partida," & _
                                                               "codigo_concepto," & _
                                                               "cuenta," & _
                                                               "tipo_persona,idpersona," & _
                                                               "glosa,tipo_cambio," & _
                                                                "codigo_documento," & _
                                                                "documento," & _
                                                                "idprovision," & _
                                                                "codigo_moneda," & _
                                                                "centro_costo," & _
                                                             "dh,importe,no_registrado," & _
                                                             "retencion_soles,retencion_dolares," & _
                                                             "total_soles,total_dolares," & _
                                                           "analitico,fecha_emision," & _
                                                           "dtc," & _
                                                           "idtransaccion," & _
                                                           "idanexo) " & _
                                                               "VALUES ('" & IdFinanciamiento & "','" & Item_Det.Secuencia & "'," & _
                                                               "" & IIf(Item_Det.Partida = "", "NULL", "'" & Replace(Item_Det.Partida, "'", "''") & "'") & "," & _
                                                               "" & IIf(Item_Det.Codigo_Concepto = 0, "NULL", "'" & Item_Det.Codigo_Concepto & "'") & "," & _
                                                               "" & IIf(Item_Det.Cuenta = "", "NULL", "'" & Replace(Item_Det.Cuenta, "'", "''") & "'") & "," & _
                                                               "'" & Item_Det.Tipo_Persona & "','" & Item_Det.IdPersona & "'," & _
                                                               "'" & Replace(Item_Det.Glosa, "'", "''") & "','" & Item_Det.Tipo_Cambio & "'," & _
                                                               "" & IIf(Item_Det.Codigo_Documento = "", "NULL", "'" & Replace(Item_Det.Codigo_Documento, "'", "''") & "'") & "," & _
                                                               "" & IIf(Item_Det.Documento = "", "NULL", "'" & Replace(Item_Det.Documento, "'", "''") & "'") & "," & _
                                                               "" & IIf(Item_Det.IdProvision = 0, "NULL", "'" & Item_Det.IdProvision & "'") & "," & _
                                                               "'" & Replace(Item_Det.Codigo_Moneda, "'", "''") & "'," & _
                                                               "" & IIf(Item_Det.Centro_Costo = "", "NULL", "'" & Replace(Item_Det.Centro_Costo, "'", "''") & "'") & "," & _
                                                               "'" & Replace(Item_Det.DH, "'", "''") & "','" & Item_Det.Importe & "','" & Replace(Item_Det.No_Registrado, "'", "''") & "'," & _
                                                                "'" & Item_Det.Retencion_Soles & "','" & Item_Det.Retencion_Dolares & "'," & _
                                                                "'" & Item_Det.Total_Soles & "','" & Item_Det.Total_Dolares & "'," & _
                                                                "'" & Replace(Item_Det.Analitico, "'", "''") & "','" & Definiciones.MiFecha(Item_Det.Fecha_Emision.Date) & "'," & _
                                                                "'" & Item_Det.DTC & "'," & _
                                                                "" & IIf(Item_Det.IdTransaccion = 0, "NULL", "'" & Item_Det.IdTransaccion & "'") & "," & _
                                                                "" & IIf(Item_Det.IdAnexo = 0, "NULL", "'" & Item_Det.IdAnexo & "'") & "); "

                                                    Next

                                                    ' Instalments get the same treatment: one INSERT
                                                    ' each, counted in Fila_Cuo, with both dates reduced
                                                    ' to their date part before formatting.
                                                    For Each Item_Cuo As Financiamiento_BE.CuotaBE In BE.Cuotas

                                                        Fila_Cuo += 1

                                                        Sql3 = Sql3 & "INSERT INTO financiamiento_cuotas " & _
                                                                      "(idfinanciamiento,cuota,documento,importe,fecha_emision,fecha_vence) VALUES " & _
                                                                      "('" & IdFinanciamiento & "','" & Item_Cuo.Cuota & "','" & Replace(Item_Cuo.Documento, "'", "''") & "','" & Item_Cuo.Importe & "','" & Definiciones.MiFecha(Item_Cuo.Fecha_Emision.Date) & "','" & Definiciones.MiFecha(Item_Cuo.Fecha_Vence.Date) & "'); "
                                                    Next

                                                    Dim cmd3 As DbCommand = db.GetSqlStringCommand(Sql2)
                                                    cmd3.CommandTimeout = 100000000

                                                    If db.ExecuteNonQuery(cmd3, Transaccion) = Fila Then

                                                        Dim cmd4 As DbCommand = db.GetSqlStringCommand(Sql3)
                                                        cmd4.CommandTimeout = 100000000

                                                        ' When there are no instalments, Fila_Cuo is 0 and
                                                        ' OrElse short-circuits, so the empty Sql3 batch is
                                                        ' never executed. Otherwise the affected-row count
                                                        ' must equal the number of instalments.
                                                        If Fila_Cuo = 0 OrElse db.ExecuteNonQuery(cmd4, Transaccion) = Fila_Cuo Then
                                                            ' This is the only commit in the method, reached
                                                            ' only after the audit, provision, document,
                                                            ' voucher, header, line and instalment steps have
                                                            ' all passed their checks.
                                                            Transaccion.Commit()
                                                            Return IdFinanciamiento
                                                        End If

                                                    End If

                                                End If

                                            End If

                                        End If

                                    End If

                                End If

                            End If

                        End If

                        ' Every failed check falls through to here. The transaction is undone and
                        ' 0 is returned, which callers must treat as failure because real ids
                        ' start at 1.
                        Transaccion.Rollback()
                        Return 0

                    Catch ex As Exception
                        ' The rollback runs before the rethrow so that no partial financing,
                        ' provision or voucher rows survive an exception.
                        Transaccion.Rollback()
                        Throw New Exception(ex.Message)
                    End Try

                End Using

            End Using
        Catch ex As Exception
            ' Catches failures in opening the connection or starting the transaction as well as
            ' errors rethrown from the inner block, and again passes on only the message.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Loads one header into a new Financiamiento_BE, mapping NULL columns to 0, 0.0, "", the
    ''' default Date value, or "N" for flag_retencion. When no row matches, the returned object has
    ''' IdFinanciamiento = 0 rather than Nothing, so callers test that field. If several rows
    ''' matched, the last one read would win.
    ''' </summary>
    Public Shared Function Obtener_Cabecera(ByVal IdFinanciamiento As Integer) As Financiamiento_BE

        Dim cmd As DbCommand
        Dim BaseDatos As SqlDatabase
        Dim Sql As String
        Dim BE_Financiamiento As New Financiamiento_BE

        Sql = "SELECT idfinanciamiento,tipo_cambio,idauditoria,codigo_estado,idproyecto,fecha,glosa,tipo_persona,idpersona,codigo_moneda,idvoucher,total,retencion,flag_retencion FROM financiamiento_cabecera WHERE idfinanciamiento='" & IdFinanciamiento & "'"

        BaseDatos = New SqlDatabase(General.Conexion)

        cmd = BaseDatos.GetSqlStringCommand(Sql)

        Try

            cmd.CommandTimeout = 100000000

            Using Resultado As DbDataReader = BaseDatos.ExecuteReader(cmd)

                If Resultado.HasRows Then
                    While Resultado.Read

                        ' IIf evaluates both branches before choosing one, so each line reads the
                        ' column twice; the Object result is converted implicitly to the
                        ' property's type.
                        BE_Financiamiento.IdFinanciamiento = IIf(IsDBNull(Resultado("idfinanciamiento")), 0, Resultado("idfinanciamiento"))
                        BE_Financiamiento.Tipo_Cambio = IIf(IsDBNull(Resultado("tipo_cambio")), 0.0, Resultado("tipo_cambio"))
                        BE_Financiamiento.IdAuditoria = IIf(IsDBNull(Resultado("idauditoria")), 0, Resultado("idauditoria"))
                        BE_Financiamiento.Codigo_Estado = IIf(IsDBNull(Resultado("codigo_estado")), "", Resultado("codigo_estado"))
                        BE_Financiamiento.IdProyecto = IIf(IsDBNull(Resultado("idproyecto")), 0, Resultado("idproyecto"))
                        ' Assigning Nothing to a Date property stores the default Date value, not
                        ' a null.
                        BE_Financiamiento.Fecha = IIf(IsDBNull(Resultado("fecha")), Nothing, Resultado("fecha"))
                        BE_Financiamiento.Glosa = IIf(IsDBNull(Resultado("glosa")), "", Resultado("glosa"))
                        BE_Financiamiento.Tipo_Persona = IIf(IsDBNull(Resultado("tipo_persona")), 0, Resultado("tipo_persona"))
                        BE_Financiamiento.IdPersona = IIf(IsDBNull(Resultado("idpersona")), 0, Resultado("idpersona"))
                        BE_Financiamiento.Codigo_Moneda = IIf(IsDBNull(Resultado("codigo_moneda")), "", Resultado("codigo_moneda"))
                        BE_Financiamiento.IdVoucher = IIf(IsDBNull(Resultado("idvoucher")), 0, Resultado("idvoucher"))
                        BE_Financiamiento.Total = IIf(IsDBNull(Resultado("total")), 0.0, Resultado("total"))
                        BE_Financiamiento.Retencion = IIf(IsDBNull(Resultado("retencion")), 0.0, Resultado("retencion"))
                        BE_Financiamiento.Flag_Retencion = IIf(IsDBNull(Resultado("flag_retencion")), "N", Resultado("flag_retencion"))

                    End While

                    ' Returning inside the Using block still disposes the reader.
                    Return BE_Financiamiento

                End If

            End Using

            ' Only reached when the query returns no row.
            BE_Financiamiento.IdFinanciamiento = 0

            Return BE_Financiamiento

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Replaces an existing financing in one transaction and returns True only after commit. It
    ''' records audit movement type 2. It then reverses the provisions and re-creates them, reverses
    ''' the movements attached to the saved lines and creates the new ones, and updates or creates
    ''' the voucher. Finally it updates the header and deletes and reinserts all lines and
    ''' instalments. BE.IdFinanciamiento must name an existing header, because the header UPDATE
    ''' must touch exactly one row.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Financiamiento_BE, ByVal BE_Prov_Mov As List(Of Provision_BE.MovimientoBE), ByVal Be_Vou As Voucher_BE, ByVal BE_Prov As List(Of Provision_BE), ByVal BE_Doc_Mov As List(Of Documento_Transaccion_BE.MovimientoBE)) As Boolean

        Dim db As New SqlDatabase(General.Conexion)

        Dim Fila As Integer = 0
        Dim Fila_Cuo As Integer = 0
        Dim Tabla As New DataTable

        Try

            Using Conexion As DbConnection = db.CreateConnection()

                Conexion.Open()

                Using Transaccion As DbTransaction = Conexion.BeginTransaction()

                    Try

                        'PRIMER COMANDO TRANSACCION'
                        '**************************'

                        If BE.IdAuditoria = 0 Then
                            BE.IdAuditoria = Auditoria_DAO.Nuevo("FINANCIAMIENTO_CABECERA", Transaccion)
                        End If

                        If BE.IdAuditoria > 0 Then

                            If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Glosa, Transaccion) Then

                                'INACTIVO LA PROVISION QUE ESTABA PREVIAMENTE GENERADA'
                                '*****************************************************'

                                If Provision_DAO.Extorna(0, BE.IdFinanciamiento, "", "", 0, 0, False, Transaccion) Then

                                    'GENERACION DE LA PROVISION'
                                    '**************************'

                                    If Provision_DAO.Nuevo(BE_Prov, 0, BE.IdFinanciamiento, False, Transaccion) Then

                                        'INACTIVO LOS MOVIMIENTOS QUE TUVIERA LA PROVISION'
                                        '************************************************'

                                        Tabla = Listar_Todos_Detalles(BE.IdFinanciamiento)

                                        ' Tabla holds the lines as last saved, because it is read
                                        ' before the DELETE further down. The filter keeps lines
                                        ' with no_registrado 'N' and a provision: a line with
                                        ' idprovision 12 is selected, while one saved with NULL
                                        ' (read as 0) is not.
                                        Dim Fila1() As DataRow = Tabla.Select("no_registrado='N' AND idprovision>0")

                                        If Provision_DAO.Extorna_Movimiento(Fila1, "", "", 0, 0, 0, 0, BE.IdFinanciamiento, False, Transaccion) Then

                                            'GENERACION DE LOS MOVIMIENTOS DE LA PROVISION'
                                            '*********************************************'

                                            If Provision_DAO.Nuevo_Movimiento(BE_Prov_Mov, 0, 0, 0, BE.IdFinanciamiento, False, Transaccion) Then

                                                'INACTIVO LOS MOVIMIENTOS DE DOCUMENTO TRANSACCION'
                                                '************************************************'

                                                Dim Fila2() As DataRow = Tabla.Select("no_registrado='N' AND idtransaccion>0")

                                                ' The same saved lines are filtered again, this time
                                                ' for lines linked to a document transaction, so
                                                ' their movements are reversed before the new ones
                                                ' are created.
                                                If Documento_Transaccion_DAO.Extorna_Movimiento(Fila2, "", "", 0, 0, 0, 0, BE.IdFinanciamiento, False, Transaccion) Then

                                                    'GENERACION DE LOS MOVIMIENTOS DE DOCUMENTO TRANSACCION'
                                                    '*****************************************************'

                                                    If Documento_Transaccion_DAO.Nuevo_Movimiento(BE_Doc_Mov, 0, 0, 0, BE.IdFinanciamiento, False, Transaccion) Then

                                                        'ACTUALIZA E INSERTA EL VOUCHER'
                                                        '******************************'

                                                        If BE.IdVoucher > 0 Then
                                                            ' An existing voucher is updated and a missing one
                                                            ' (IdVoucher 0) is created. Either way, the returned
                                                            ' value replaces BE.IdVoucher and doubles as the
                                                            ' success test below.
                                                            BE.IdVoucher = Voucher_DAO.Actualiza(Be_Vou, Transaccion)
                                                        Else
                                                            BE.IdVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, 0, "", "", 0, 0, 0, 0, 0, 0, BE.IdFinanciamiento, False, Transaccion)
                                                        End If

                                                        ' A voucher id of 0 or less stops the update before
                                                        ' the header is touched.
                                                        If BE.IdVoucher > 0 Then

                                                            'SEGUNDO COMANDO TRANSACCION'
                                                            '***************************'

                                                            Dim Sql As String = "UPDATE financiamiento_cabecera SET total='" & BE.Total & "'," & _
                                                                      "retencion='" & BE.Retencion & "'," & _
                                                                      "flag_retencion='" & Replace(BE.Flag_Retencion, "'", "''") & "'," & _
                                                                      "tipo_cambio='" & BE.Tipo_Cambio & "'," & _
                                                                      "glosa='" & Replace(BE.Glosa, "'", "''") & "'," & _
                                                                      "fecha='" & Definiciones.MiFecha(BE.Fecha.Date) & "'," & _
                                                                      "tipo_persona='" & BE.Tipo_Persona & "'," & _
                                                                      "idpersona='" & BE.IdPersona & "'," & _
                                                                      "codigo_moneda='" & Replace(BE.Codigo_Moneda, "'", "''") & "'," & _
                                                                      "idproyecto=" & IIf(BE.IdProyecto = 0, "NULL", "'" & BE.IdProyecto & "'") & "," & _
                                                                      "idauditoria='" & BE.IdAuditoria & "'," & _
                                                                      "idvoucher='" & BE.IdVoucher & "' " & _
                                                                      "WHERE idfinanciamiento='" & BE.IdFinanciamiento & "' "

                                                            ' The UPDATE rewrites every editable header field,
                                                            ' including idauditoria and idvoucher. It leaves
                                                            ' idempresa and codigo_estado unchanged.
                                                            Dim cmd1 As DbCommand = db.GetSqlStringCommand(Sql)

                                                            cmd1.CommandTimeout = 100000000

                                                            ' Exactly one header row must be updated; zero means
                                                            ' the id does not exist, and the method rolls back.
                                                            If db.ExecuteNonQuery(cmd1, Transaccion) = 1 Then

                                                                ' Lines and instalments are replaced wholesale
                                                                ' rather than matched row by row, so secuencia and
                                                                ' cuota values come entirely from the caller's
                                                                ' lists.
                                                                Sql = "DELETE FROM financiamiento_detalle WHERE idfinanciamiento='" & BE.IdFinanciamiento & "'; " & _
                                                                      "DELETE FROM financiamiento_cuotas WHERE idfinanciamiento='" & BE.IdFinanciamiento & "'; "

                                                                Dim cmd2 As DbCommand = db.GetSqlStringCommand(Sql)
                                                                cmd2.CommandTimeout = 100000000
                                                                ' The DELETE's row count is not checked, because a
                                                                ' financing may have no lines or no instalments left
                                                                ' to remove.
                                                                db.ExecuteNonQuery(cmd2, Transaccion)

                                                                'TERCER COMANDO TRANSACCION'
                                                                '**************************'

                                                                Dim Sql1 As String = ""
                                                                Dim Sql2 As String = ""

                                                                ' The line INSERTs are built exactly as in Nuevo,
                                                                ' using the existing BE.IdFinanciamiento in place of
                                                                ' a new id.
                                                                For Each Item_Det As Financiamiento_BE.DetalleBE In BE.Detalles

                                                                    Fila += 1

                                                                    Sql1 = Sql1 & "INSERT INTO financiamiento_detalle (" & _
                                                                           "idfinanciamiento,secuencia," & _
                                                                           "partida," & _
                                                                           "codigo_concepto," & _
                                                                           "cuenta," & _
                                                                           "tipo_persona,idpersona," & _
                                                                           "glosa,tipo_cambio," & _
                                                                            "codigo_documento," & _
                                                                            "documento," & _
                                                                            "idprovision," & _
                                                                            "codigo_moneda," & _
                                                                            "centro_costo," & _
                                                                         "dh,importe,no_registrado," & _
                                                                         "retencion_soles,retencion_dolares," & _
                                                                         "total_soles,total_dolares," & _
                                                                       "analitico,fecha_emision," & _
                                                                       "dtc," & _
                                                                       "idtransaccion," & _
                                                                       "idanexo) " & _
                                                                           "VALUES ('" & BE.IdFinanciamiento & "','" & Item_Det.Secuencia & "'," & _
                                                                           "" & IIf(Item_Det.Partida = "", "NULL", "'" & Replace(Item_Det.Partida, "'", "''") & "'") & "," & _
                                                                           "" & IIf(Item_Det.Codigo_Concepto = 0, "NULL", "'" & Item_Det.Codigo_Concepto & "'") & "," & _
                                                               "" & IIf(Item_Det.Cuenta = "", "NULL", "'" & Replace(Item_Det.Cuenta, "'", "''") & "'") & "," & _
                                                               "'" & Item_Det.Tipo_Persona & "','" & Item_Det.IdPersona & "'," & _
                                                               "'" & Replace(Item_Det.Glosa, "'", "''") & "','" & Item_Det.Tipo_Cambio & "'," & _
                                                               "" & IIf(Item_Det.Codigo_Documento = "", "NULL", "'" & Replace(Item_Det.Codigo_Documento, "'", "''") & "'") & "," & _
                                                               "" & IIf(Item_Det.Documento = "", "NULL", "'" & Replace(Item_Det.Documento, "'", "''") & "'") & "," & _
                                                                    "" & IIf(Item_Det.IdProvision = 0, "NULL", "'" & Item_Det.IdProvision & "'") & "," & _
                                                                    "'" & Replace(Item_Det.Codigo_Moneda, "'", "''") & "'," & _
                                                                    "" & IIf(Item_Det.Centro_Costo = "", "NULL", "'" & Replace(Item_Det.Centro_Costo, "'", "''") & "'") & "," & _
                                                                    "'" & Replace(Item_Det.DH, "'", "''") & "','" & Item_Det.Importe & "','" & Replace(Item_Det.No_Registrado, "'", "''") & "'," & _
                                                                    "'" & Item_Det.Retencion_Soles & "','" & Item_Det.Retencion_Dolares & "'," & _
                                                                    "'" & Item_Det.Total_Soles & "','" & Item_Det.Total_Dolares & "'," & _
                                                                    "'" & Replace(Item_Det.Analitico, "'", "''") & "','" & Definiciones.MiFecha(Item_Det.Fecha_Emision.Date) & "'," & _
                                                                "'" & Item_Det.DTC & "'," & _
                                                        "" & IIf(Item_Det.IdTransaccion = 0, "NULL", "'" & Item_Det.IdTransaccion & "'") & "," & _
                                                        "" & IIf(Item_Det.IdAnexo = 0, "NULL", "'" & Item_Det.IdAnexo & "'") & "); "

                                                                Next

                                                                ' The instalment INSERTs are built the same way;
                                                                ' Fila_Cuo again counts them for the check below.
                                                                For Each Item_Cuo As Financiamiento_BE.CuotaBE In BE.Cuotas

                                                                    Fila_Cuo += 1

                                                                    Sql2 = Sql2 & "INSERT INTO financiamiento_cuotas " & _
                                                                                  "(idfinanciamiento,cuota,documento,importe,fecha_emision,fecha_vence) VALUES " & _
                                                                                  "('" & BE.IdFinanciamiento & "','" & Item_Cuo.Cuota & "','" & Replace(Item_Cuo.Documento, "'", "''") & "','" & Item_Cuo.Importe & "','" & Definiciones.MiFecha(Item_Cuo.Fecha_Emision.Date) & "','" & Definiciones.MiFecha(Item_Cuo.Fecha_Vence.Date) & "'); "
                                                                Next

                                                                Dim cmd3 As DbCommand = db.GetSqlStringCommand(Sql1)
                                                                cmd3.CommandTimeout = 100000000

                                                                ' The batch of line INSERTs must report as many
                                                                ' affected rows as lines queued.
                                                                If db.ExecuteNonQuery(cmd3, Transaccion) = Fila Then

                                                                    Dim cmd4 As DbCommand = db.GetSqlStringCommand(Sql2)
                                                                    cmd4.CommandTimeout = 100000000

                                                                    ' An empty instalment list skips its batch through
                                                                    ' OrElse; otherwise the affected-row count must
                                                                    ' equal the number of instalments.
                                                                    If Fila_Cuo = 0 OrElse db.ExecuteNonQuery(cmd4, Transaccion) = Fila_Cuo Then
                                                                        Transaccion.Commit()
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

                        ' Any failed step returns False after undoing the audit, provision,
                        ' voucher, header and line changes made so far in this transaction.
                        Transaccion.Rollback()
                        Return False

                    Catch ex As Exception
                        Transaccion.Rollback()
                        Throw New Exception(ex.Message)
                    End Try

                End Using

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Voids a financing without deleting it. It records audit movement type 5, reverses the
    ''' provisions and the movements tied to its saved lines, sets codigo_estado to '05', then voids
    ''' the voucher using IdVoucher and IdAuditoria_Vou. IdAuditoria is passed ByVal, so an audit id
    ''' created here is not returned to the caller. True is returned only after all steps pass and
    ''' the commit runs.
    ''' </summary>
    Public Shared Function Anula(ByVal IdFinanciamiento As Integer, ByVal IdAuditoria As Integer, ByVal IdVoucher As Integer, ByVal IdAuditoria_Vou As Integer) As Boolean

        Dim cmd As DbCommand
        Dim BaseDatos As New SqlDatabase(General.Conexion)
        Dim Sql As String
        Dim Tabla As New DataTable

        Sql = ""

        Try

            Using Conexion As DbConnection = BaseDatos.CreateConnection()

                Conexion.Open()

                Using Transaccion As DbTransaction = Conexion.BeginTransaction()

                    Try

                        If IdAuditoria = 0 Then
                            IdAuditoria = Auditoria_DAO.Nuevo("FINANCIAMIENTO_CABECERA", Transaccion)
                        End If

                        If IdAuditoria > 0 Then

                            If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 5, "ANULACION DEL FINANCIAMIENTO #" & IdFinanciamiento, Transaccion) Then

                                ' The saved lines are read before anything is reversed, so the
                                ' movement filters below see the rows as they stood before this
                                ' call.
                                Tabla = Listar_Todos_Detalles(IdFinanciamiento)

                                If Provision_DAO.Extorna(0, IdFinanciamiento, "", "", 0, 0, False, Transaccion) Then

                                    'INACTIVO LOS MOVIMIENTOS QUE TUVIERA LAS PROVISIONES'
                                    '***************************************************'

                                    Dim Fila1() As DataRow = Tabla.Select("no_registrado='N' AND idprovision>0")

                                    If Provision_DAO.Extorna_Movimiento(Fila1, "", "", 0, 0, 0, 0, IdFinanciamiento, False, Transaccion) Then

                                        'INACTIVO LOS MOVIMIENTOS DE DOCUMENTO TRANSACCION'
                                        '************************************************'

                                        Dim Fila2() As DataRow = Tabla.Select("no_registrado='N' AND idtransaccion>0")

                                        If Documento_Transaccion_DAO.Extorna_Movimiento(Fila2, "", "", 0, 0, 0, 0, IdFinanciamiento, False, Transaccion) Then

                                            'ANULO EL FINANCIAMIENTO'
                                            '**********************'

                                            Sql = "UPDATE financiamiento_cabecera SET idauditoria='" & IdAuditoria & "',codigo_estado='05' WHERE idfinanciamiento='" & IdFinanciamiento & "'"

                                            ' The header keeps its lines and instalments; only its
                                            ' state and audit id change, which is how a voided
                                            ' financing stays listable by Listar_Todos_Cabecera.
                                            cmd = BaseDatos.GetSqlStringCommand(Sql)

                                            cmd.CommandTimeout = 100000000
                                            ' Exactly one header row must change; an unknown
                                            ' IdFinanciamiento updates none and leads to the
                                            ' rollback.
                                            If BaseDatos.ExecuteNonQuery(cmd, Transaccion) = 1 Then

                                                'ANULO EL VOUCHER'
                                                '****************'

                                                If Voucher_DAO.Anula(IdVoucher, IdAuditoria_Vou, "LA ANULACION DEL FINANCIAMIENTO #" & IdFinanciamiento, Transaccion) Then
                                                    ' The voucher is voided last and inside the same
                                                    ' transaction, so a failure there also undoes the
                                                    ' header state change and the reversed movements.
                                                    Transaccion.Commit()
                                                    Return True
                                                End If

                                            End If

                                        End If

                                    End If

                                End If

                            End If

                        End If

                        ' Reached when any step above reports failure; nothing from this call is
                        ' kept, and False is returned.
                        Transaccion.Rollback()
                        Return False

                    Catch ex As Exception
                        Transaccion.Rollback()
                        Throw New Exception(ex.Message)
                    End Try

                End Using

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
