' Reads and writes membership records for the company named in the codigo_empresa app setting.
' Each membership has a header row in membresia_cabecera, child attendance rows in
' membresia_asistencia and payment rows in membresia_movimiento. The list and lookup functions
' each build one SELECT, run it through an Enterprise Library SqlDatabase on General.Conexion, and
' return a DataTable, a count, a code or a filled Membresia_BE. The writing functions open one
' connection and one transaction, obtain or reuse an audit id through Auditoria_DAO, and log a
' movement. They then run their statements in a fixed order and commit only when every
' affected-row count matches what was expected, rolling back otherwise. Nuevo and Actualiza also
' save a schedule through Horario_DAO and, for automatically numbered documents, advance the
' numero_actual counter in m_cuenta_banco inside the same transaction.
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports TelviZo.BusinessEntities

''' <summary>
''' Every member is Shared and creates its own SqlDatabase, so calls share no in-memory state. They
''' meet only through the database tables and the configured company code.
''' </summary>
Public Class Membresia_DAO

    ''' <summary>
    ''' Returns one row per membership header with student name, program, course, state, signed
    ''' amounts and a printable document number. Every filter is optional. The date range applies
    ''' only when both dates differ from the default Date. The bank filter applies only when both
    ''' bank strings are non-empty. The admission filter applies only when Codigo_Admision is above
    ''' zero.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date, ByVal Codigo_Admision As Integer) As DataTable
        Dim SQL As String = "SELECT a.codigo_membresia,"
        SQL = SQL + "a.codigo_admision,"
        SQL = SQL + "a.fecha,"
        SQL = SQL + "b.codigo_alumno,"
        ' With SQL Server's default null handling, + concatenation yields NULL if any part is
        ' NULL. Because b comes from a LEFT JOIN, alumno is NULL when no m_admision row matches
        ' the admission code.
        SQL = SQL + "(b.apellido_paterno+' '+b.apellido_materno+' '+b.nombres) AS alumno,"
        SQL = SQL + "a.codigo_matricula,"
        SQL = SQL + "a.fecha_inicio,"
        SQL = SQL + "a.fecha_fin,"
        SQL = SQL + "d.programa,"
        SQL = SQL + "e.curso,"
        SQL = SQL + "a.codigo_estado,"
        SQL = SQL + "f.estado,"
        ' Amounts become zero for state '05' and are negated for document code '003'. The state
        ' test comes first, so a '003' row in state '05' still shows 0. Example: importe_total 100
        ' with document '003' and another state gives -100.
        SQL = SQL + "importe_total=CASE WHEN a.codigo_estado='05' THEN 0.0 WHEN a.codigo_documento='003' THEN a.importe_total*-1 ELSE a.importe_total END,"
        SQL = SQL + "importe_impuesto=CASE WHEN a.codigo_estado='05' THEN 0.0 WHEN a.codigo_documento='003' THEN a.importe_impuesto*-1 ELSE a.importe_impuesto END,"
        SQL = SQL + "importe_acuenta=CASE WHEN a.codigo_estado='05' THEN 0.0 WHEN a.codigo_documento='003' THEN a.importe_acuenta*-1 ELSE a.importe_acuenta END,"
        ' saldo repeats both CASE expressions because an alias cannot be referenced inside the
        ' same SELECT list. Example: total 100 and acuenta 30 give 70. With document '003' they
        ' give -100 - (-30) = -70. In state '05' the result is 0 - 0 = 0.
        SQL = SQL + "saldo=(CASE WHEN a.codigo_estado='05' THEN 0.0 WHEN a.codigo_documento='003' THEN a.importe_total*-1 ELSE a.importe_total END) - "
        SQL = SQL + "(CASE WHEN a.codigo_estado='05' THEN 0.0 WHEN a.codigo_documento='003' THEN a.importe_acuenta*-1 ELSE a.importe_acuenta END),"
        SQL = SQL + "a.tipo_cambio,"
        ' The two-letter prefix depends on codigo_documento ('001', '002' or '003') and on whether
        ' flag_docmanual holds 'True', one pair of prefixes per code. Any other code, including
        ' NULL, makes the CASE return NULL, and the + concatenation then turns the whole documento
        ' column NULL.
        SQL = SQL + "documento=CASE a.codigo_documento WHEN '001' THEN CASE WHEN a.flag_docmanual='True' THEN 'FT' ELSE 'TF' END WHEN '002' THEN CASE WHEN a.flag_docmanual='True' THEN 'BV' ELSE 'TB' END WHEN '003' THEN CASE WHEN a.flag_docmanual='True' THEN 'NC' ELSE 'TN' END END + ' ' + "
        ' Series and number are padded by dbo.FormatNum with the patterns '000' and '0000000',
        ' then joined with a hyphen after the prefix and a space.
        SQL = SQL + " dbo.FormatNum(a.numero_serie,'000') + '-' + " &
                " dbo.FormatNum(a.numero_documento,'0000000'),"
        ' Headers without an audit id report 0 instead of NULL, so callers can test the value
        ' numerically.
        SQL = SQL + "ISNULL(a.idauditoria,0) AS idauditoria "
        SQL = SQL + "FROM membresia_cabecera a "
        SQL = SQL + "LEFT JOIN m_admision b ON a.codigo_admision=b.codigo_admision "
        SQL = SQL + "LEFT JOIN matricula_curso c ON a.codigo_empresa=c.codigo_empresa AND a.codigo_matricula=c.codigo_matricula "
        SQL = SQL + "LEFT JOIN m_programas d ON c.codigo_programa=d.codigo_programa "
        SQL = SQL + "LEFT JOIN m_programas_cursos e ON c.codigo_programa=e.codigo_programa AND c.codigo_curso=e.codigo_curso "
        SQL = SQL + "LEFT JOIN m_estados f ON a.codigo_estado=f.codigo_estado "
        ' Rows are restricted to the company code read from the codigo_empresa app setting at the
        ' moment of the call.
        SQL = SQL + "WHERE a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
        ' Comparing a Date with Nothing compares it with the default Date value. Leaving either
        ' bound at its default therefore skips the range filter entirely.
        If Fecha_Incio <> Nothing And Fecha_Fin <> Nothing Then
            ' The start is truncated to midnight. The end is midnight of the last day plus 23
            ' hours 59 minutes, so records stamped on that last day up to 23:59 fall inside the
            ' BETWEEN.
            SQL = SQL + "AND a.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If
        ' In Visual Basic a Nothing string compares equal to "", so a null bank code or account
        ' counts as empty and disables this filter.
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            SQL = SQL + "AND a.codigo_banco=@codigo_banco AND a.cuenta_banco=@cuenta_banco "
        End If
        If Codigo_Admision > 0 Then
            SQL = SQL + "AND a.codigo_admision='" & Codigo_Admision & "' "
        End If
        ' The parameters are added under exactly the same condition that appended their
        ' placeholders. Changing one condition without the other would leave an unbound @ name in
        ' the text or an unused parameter on the command.
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmdd As DbCommand = db.GetSqlStringCommand(SQL)
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            db.AddInParameter(cmdd, "@codigo_banco", DbType.AnsiString, Codigo_Banco)
            db.AddInParameter(cmdd, "@cuenta_banco", DbType.AnsiString, Cuenta_Banco)
        End If
        Try
            ' CommandTimeout is measured in seconds, so this value removes any practical
            ' client-side limit on how long the query may run.
            cmdd.CommandTimeout = 100000000
            ' ExecuteDataSet manages its own connection for this call. The SELECT yields a single
            ' result set, which becomes table 0.
            Dim ds As DataSet = db.ExecuteDataSet(cmdd)
            Return ds.Tables(0)
        Catch ex As Exception
            ' The caller receives a new plain Exception carrying only the original message. The
            ' original exception type and stack trace are not passed along; the other methods here
            ' follow the same pattern.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the payment rows of one membership within the configured company. importe_total
    ''' holds the converted amount and importe the stored one, so callers get both.
    ''' </summary>
    Public Shared Function Listar_Todos_Movimientos(ByVal Codigo_Admision As Integer, ByVal Codigo_Membresia As Integer) As DataTable
        ' When codigo_moneda is '02', the amount is multiplied by that row's tipo_cambio;
        ' otherwise it is left as stored. Example: 50 with tipo_cambio 3.5 gives importe_total 175
        ' while importe stays 50. forma_pagoventa and abreviado join lookup texts and become NULL
        ' when either LEFT JOIN finds no row.
        Dim SQL As String = "SELECT a.secuencia_membresia," &
                "a.fecha," &
                "a.tipo_cambio," &
                "a.codigo_forma_pagoventa," &
                "importe_total=CASE WHEN a.codigo_moneda='02' THEN a.importe_total * a.tipo_cambio ELSE a.importe_total END," &
                "a.importe_total AS importe," &
                "a.codigo_moneda," &
                "(b.forma_pagoventa + ' ' + c.abreviado) AS forma_pagoventa," &
                "(b.abreviado + ' ' + c.abreviado) AS abreviado " &
                "FROM membresia_movimiento a " &
                "LEFT JOIN m_forma_pagoventa b ON a.codigo_forma_pagoventa=b.codigo_forma_pagoventa " &
                "LEFT JOIN m_moneda c ON a.codigo_moneda=c.codigo_moneda " &
                "WHERE a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' " &
                "AND a.codigo_admision='" & Codigo_Admision & "' " &
                "AND a.codigo_membresia='" & Codigo_Membresia & "'"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmdd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmdd.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(cmdd)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the attendance rows of one membership, each repeating the header's audit id, or 0
    ''' when the header row is missing or has none. The write methods further down accept such an id
    ''' and create a fresh one when given 0.
    ''' </summary>
    Public Shared Function Listar_Todos_Asistencias(ByVal Codigo_Admision As Integer, ByVal Codigo_Membresia As Integer) As DataTable
        Dim SQL As String = "SELECT a.clase," &
                "a.flag_asistio," &
                "a.flag_reprogramo," &
                "a.codigo_matricula," &
                "a.fecha_inicio," &
                "a.fecha_fin," &
                "a.fecha_reprogramo_inicio," &
                "a.fecha_reprogramo_fin," &
                "ISNULL(b.idauditoria,0) AS idauditoria " &
                "FROM membresia_asistencia a " &
                "LEFT JOIN membresia_cabecera b ON a.codigo_empresa=b.codigo_empresa AND a.codigo_admision=b.codigo_admision AND a.codigo_membresia=b.codigo_membresia " &
                "WHERE a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' " &
                "AND a.codigo_admision='" & Codigo_Admision & "' " &
                "AND a.codigo_membresia='" & Codigo_Membresia & "'"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmdd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmdd.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(cmdd)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts membership headers of the company, narrowed by admission and by enrolment only when
    ''' those codes are above zero. With both at 0 it counts every header of the company.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal Codigo_Admision As Integer, ByVal Codigo_Matricula As Integer) As Integer
        Dim SQL As String = "SELECT COUNT(codigo_admision) FROM membresia_cabecera WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
        If Codigo_Admision > 0 Then
            SQL = SQL + "AND codigo_admision='" & Codigo_Admision & "' "
        End If
        If Codigo_Matricula > 0 Then
            SQL = SQL + "AND codigo_matricula='" & Codigo_Matricula & "' "
        End If
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmdd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmdd.CommandTimeout = 100000000
            ' A COUNT query always returns exactly one row, so ExecuteScalar yields a number, 0
            ' when nothing matches, and CInt never receives DBNull here.
            Return CInt(db.ExecuteScalar(cmdd))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a membership header with its attendance and payment rows in one transaction and
    ''' returns a display code. For a document numbered automatically here, the code is series and
    ''' number, e.g. '001-0000045'. Otherwise it is the new membership code padded to seven digits,
    ''' e.g. '0000012'. An empty string means some step did not affect the expected rows and nothing
    ''' was kept; database errors roll back and are rethrown.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Membresia_BE, ByVal BE_H As Horario_BE) As String
        Dim cmd As DbCommand
        Dim cmd1 As DbCommand
        Dim cmd2 As DbCommand
        Dim cmd3 As DbCommand
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        ' These count the attendance and payment INSERT statements appended below. The total
        ' affected rows of each batch must equal its count before the transaction may commit.
        Dim cont_reg_a As Integer = 0
        Dim cont_reg_m As Integer = 0
        Dim codigo_membresia As Integer = 0
        ' Series and document number written to the header. Both stay 0 when BE.Codigo_Documento
        ' is empty.
        Dim numero_seriehb As Integer = 0
        Dim numero_documentohb As Integer = 0
        Dim codigo_horario As Integer
        Dim SQL1 As String
        Dim SQL2 As String
        Dim SQL3 As String
        Dim SQL4 As String
        Try
            ' Every statement, including the audit and schedule calls that receive tr, runs on
            ' this one connection and transaction. They therefore commit or roll back together.
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()
                Try
                    ' A zero audit id means the entity has none yet. The new id is stored on BE
                    ' itself, so the caller's object keeps it after return, whatever the outcome.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("MEMBRESIA_CABECERA", tr)
                    End If
                    If BE.IdAuditoria > 0 Then
                        ' Logs action code 1 against the audit id. A False result skips every
                        ' later step and reaches the rollback at the end.
                        Dim flagok As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, "MATRICULA DE UN ALUMNO A UN CURSO", tr)
                        If flagok Then
                            ' The next membership code is the admission's highest existing code
                            ' plus one. UPDLOCK with HOLDLOCK keeps the read range locked until
                            ' the transaction ends, so two concurrent inserts for the same
                            ' admission wait on each other instead of both picking the same code.
                            ' Example: existing codes 1, 2 and 3 give 4.
                            SQL1 = "SELECT TOP 1 codigo_membresia " &
                                "FROM membresia_cabecera WITH (UPDLOCK, HOLDLOCK) " &
                                "WHERE codigo_admision='" & BE.Codigo_Admision & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' " &
                                "ORDER BY codigo_membresia DESC"
                            cmd = db.GetSqlStringCommand(SQL1)
                            cmd.CommandTimeout = 100000000
                            ' The reader runs inside the transaction and must be closed before the
                            ' next command uses the same connection, which the Close call and the
                            ' end of the Using block guarantee.
                            Using dr As DbDataReader = db.ExecuteReader(cmd, tr)
                                If dr.HasRows Then
                                    While dr.Read()
                                        ' TOP 1 with descending order returns at most one row, so
                                        ' this assignment happens once.
                                        codigo_membresia = dr("codigo_membresia") + 1
                                    End While
                                Else
                                    ' The admission has no header yet, so numbering for it starts
                                    ' at 1.
                                    codigo_membresia = 1
                                End If
                                dr.Close()
                            End Using
                            cmd.Dispose()
                            SQL1 = ""
                            ' Documents are numbered only when a document code is given. A manual
                            ' document keeps the series and number already on BE. Otherwise the
                            ' next number is read from the m_cuenta_banco row with flag_pos 'S'
                            ' that matches the bank code and account.
                            If BE.Codigo_Documento <> "" Then
                                If BE.Flag_DocManual Then
                                    numero_seriehb = BE.Numero_Serie
                                    numero_documentohb = BE.Numero_Documento
                                Else
                                    ' The lock hints keep this counter row locked for the rest of
                                    ' the transaction, so no other transaction can read the same
                                    ' numero_actual before the increment further down commits.
                                    ' Example: numero_actual 44 gives document number 45.
                                    SQL1 = "SELECT serie_documento AS serie,numero_actual " &
                                    "FROM m_cuenta_banco WITH (UPDLOCK, HOLDLOCK) " &
                                    "WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND flag_pos='S' " &
                                    "AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco "
                                    cmd = db.GetSqlStringCommand(SQL1)
                                    cmd.CommandTimeout = 100000000
                                    ' If(x, "") sends an empty string instead of a null reference
                                    ' when the property is Nothing. The same substitution is used
                                    ' for every text parameter in this class.
                                    db.AddInParameter(cmd, "@codigo_banco", DbType.AnsiString, If(BE.Codigo_Banco, ""))
                                    db.AddInParameter(cmd, "@cuenta_banco", DbType.AnsiString, If(BE.Cuenta_Banco, ""))
                                    Using dr As DbDataReader = db.ExecuteReader(cmd, tr)
                                        If dr.HasRows Then
                                            While dr.Read()
                                                numero_seriehb = dr("serie")
                                                numero_documentohb = dr("numero_actual") + 1
                                            End While
                                        Else
                                            ' No matching account row exists. The function leaves
                                            ' here with an empty string before anything has been
                                            ' committed.
                                            Return ""
                                        End If
                                        dr.Close()
                                    End Using
                                    cmd.Dispose()
                                    SQL1 = ""
                                End If
                            End If
                            ' The schedule row is created in the same transaction. Its code must
                            ' be positive to continue, and it is stored on the header row.
                            codigo_horario = Horario_DAO.Nuevo(BE_H, tr)
                            If codigo_horario > 0 Then
                                ' Inserts the header with the membership code, document numbers
                                ' and schedule code worked out above. motivo_anulacion starts
                                ' empty. Numbers and dates are embedded as literals, while text
                                ' codes go through the parameters bound just below.
                                SQL1 = "INSERT INTO membresia_cabecera (codigo_empresa,codigo_admision,codigo_membresia,fecha_inicio,fecha_fin,codigo_matricula,fecha,codigo_documento,codigo_moneda,porcentaje_impuesto,importe_subtotal,importe_impuesto,importe_descuento,importe_total,importe_acuenta,tipo_cambio,codigo_estado,porcentaje_descuento,motivo_anulacion,flag_docmanual,numero_serie,numero_documento,codigo_banco,cuenta_banco,descripcion_auxiliar,identidad_auxiliar,codigo_horario,horario_inicio,horario_fin,clases_mes,flag_dscto_precio,idauditoria) " +
                                "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & BE.Codigo_Admision & "','" & codigo_membresia & "'," &
                                "'" & Definiciones.MiFecha(BE.Fecha_Inicio.Date) & "','" & Definiciones.MiFecha(BE.Fecha_Fin.Date) & "'," &
                                "'" & BE.Codigo_Matricula & "','" & Definiciones.MiFecha(BE.Fecha.Date) & "',@codigo_documento,@codigo_moneda," &
                                "'" & BE.Porcentaje_Impuesto & "','" & BE.Importe_SubTotal & "','" & BE.Importe_Impuesto & "','" & BE.Importe_Descuento & "'," &
                                "'" & BE.Importe_Total & "','" & BE.Importe_ACuenta & "','" & BE.Tipo_Cambio & "'," &
                                "@codigo_estado,'" & BE.Porcentaje_Descuento & "','" & "" & "','" & BE.Flag_DocManual & "'," &
                                "'" & numero_seriehb & "','" & numero_documentohb & "',@codigo_banco,@cuenta_banco," &
                                "@descripcion_auxiliar,@identidad_auxiliar," &
                                IIf(codigo_horario = 0, "NULL", "'" & codigo_horario & "'") & "," &
                                "'" & Definiciones.MiFecha(BE.Horario_Inicio) & "','" & Definiciones.MiFecha(BE.Horario_Fin) & "'," &
                                "'" & BE.Clases_Mes & "',@flag_dscto_precio," &
                                "'" & BE.IdAuditoria & "') "
                                SQL2 = ""
                                SQL3 = ""
                                SQL4 = ""
                                cmd1 = db.GetSqlStringCommand(SQL1)
                                cmd1.CommandTimeout = 100000000
                                db.AddInParameter(cmd1, "@codigo_documento", DbType.AnsiString, If(BE.Codigo_Documento, ""))
                                db.AddInParameter(cmd1, "@codigo_moneda", DbType.AnsiString, If(BE.Codigo_Moneda, ""))
                                db.AddInParameter(cmd1, "@codigo_estado", DbType.AnsiString, If(BE.Codigo_Estado, ""))
                                db.AddInParameter(cmd1, "@codigo_banco", DbType.AnsiString, If(BE.Codigo_Banco, ""))
                                db.AddInParameter(cmd1, "@cuenta_banco", DbType.AnsiString, If(BE.Cuenta_Banco, ""))
                                db.AddInParameter(cmd1, "@descripcion_auxiliar", DbType.AnsiString, If(BE.Descripcion_Auxiliar, ""))
                                db.AddInParameter(cmd1, "@identidad_auxiliar", DbType.AnsiString, If(BE.Identidad_Auxiliar, ""))
                                db.AddInParameter(cmd1, "@flag_dscto_precio", DbType.AnsiString, If(BE.Flag_Dscto_Precio, ""))
                                ' Exactly one inserted header row is required; any other count
                                ' falls through to the rollback.
                                If db.ExecuteNonQuery(cmd1, tr) = 1 Then
                                    ' Every attendance INSERT is appended to one
                                    ' semicolon-separated batch, and cont_reg_a counts the
                                    ' statements so that the batch's summed row count can be
                                    ' checked.
                                    For Each det As Membresia_BE.AsistenciaBE In BE.Asistencias
                                        cont_reg_a = cont_reg_a + 1
                                        SQL2 = SQL2 & "INSERT INTO membresia_asistencia (codigo_empresa," &
                                        "codigo_admision," &
                                        "codigo_membresia," &
                                        "clase," &
                                        "fecha_inicio," &
                                        "fecha_fin," &
                                        "flag_asistio," &
                                        "flag_reprogramo," &
                                        "fecha_reprogramo_inicio," &
                                        "fecha_reprogramo_fin," &
                                        "codigo_matricula) " &
                                        "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "'," &
                                        "'" & BE.Codigo_Admision & "'," &
                                        "'" & codigo_membresia & "'," &
                                        "'" & det.Clase & "'," &
                                        "'" & Definiciones.MiFecha(det.Fecha_Inicio) & "'," &
                                        "'" & Definiciones.MiFecha(det.Fecha_Fin) & "'," &
                                        "'" & det.Flag_Asistio & "'," &
                                        "'" & det.Flag_Reprogramo & "'," &
                                        "'" & Definiciones.MiFecha(det.Fecha_Reprogramo_Inicio) & "'," &
                                        "'" & Definiciones.MiFecha(det.Fecha_Reprogramo_Fin) & "'," &
                                        "'" & det.Codigo_Matricula & "'); "
                                    Next
                                    ' Payment INSERTs are batched the same way. Their payment-form
                                    ' and currency codes use numbered placeholders such as
                                    ' @forma_pagoventa1, @moneda1 and @forma_pagoventa2, bound
                                    ' later when the batch runs after the counter update.
                                    For Each det As Membresia_BE.MovimientoBE In BE.Movimientos
                                        cont_reg_m = cont_reg_m + 1
                                        SQL3 = SQL3 & "INSERT INTO membresia_movimiento (codigo_empresa," &
                                        "codigo_admision," &
                                        "codigo_membresia," &
                                        "secuencia_membresia," &
                                        "fecha," &
                                        "tipo_cambio," &
                                        "codigo_forma_pagoventa," &
                                        "codigo_moneda," &
                                        "importe_total) " &
                                        "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "'," &
                                        "'" & BE.Codigo_Admision & "'," &
                                        "'" & codigo_membresia & "'," &
                                        "'" & det.Secuencia_Membresia & "'," &
                                        "'" & Definiciones.MiFecha(det.Fecha.Date) & "'," &
                                        "'" & det.Tipo_Cambio & "'," &
                                        "@forma_pagoventa" & cont_reg_m & "," &
                                        "@moneda" & cont_reg_m & "," &
                                        "'" & det.Importe_Total & "'); "
                                    Next
                                    ' The counter advances only for automatically numbered
                                    ' documents, mirroring the branch that read numero_actual
                                    ' above. Manual documents never touch m_cuenta_banco.
                                    If BE.Codigo_Documento <> "" And Not BE.Flag_DocManual Then
                                        SQL4 = "UPDATE m_cuenta_banco " &
                                        "SET numero_actual = numero_actual + 1 " &
                                        "WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND flag_pos='S' " &
                                        "AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco "
                                    End If
                                    ' With no attendance rows, no command is created. OrElse on
                                    ' the next line short-circuits, so cmd2 runs only when it was
                                    ' created.
                                    If SQL2 <> "" Then
                                        cmd2 = db.GetSqlStringCommand(SQL2)
                                        cmd2.CommandTimeout = 100000000
                                    End If
                                    ' An INSERT batch reports the sum of rows from all its
                                    ' statements, which must equal the number of statements
                                    ' appended.
                                    If SQL2 = "" OrElse (db.ExecuteNonQuery(cmd2, tr) = cont_reg_a) Then
                                        ' valor starts at 1 so the following check passes when no
                                        ' counter update is needed.
                                        Dim valor As Integer = 1
                                        If SQL4 <> "" Then
                                            cmd3 = db.GetSqlStringCommand(SQL4)
                                            cmd3.CommandTimeout = 100000000
                                            db.AddInParameter(cmd3, "@codigo_banco", DbType.AnsiString, If(BE.Codigo_Banco, ""))
                                            db.AddInParameter(cmd3, "@cuenta_banco", DbType.AnsiString, If(BE.Cuenta_Banco, ""))
                                            ' Exactly one account row must be updated. If the bank
                                            ' code and account match several flag_pos 'S' rows,
                                            ' the count differs and the whole transaction rolls
                                            ' back.
                                            valor = db.ExecuteNonQuery(cmd3, tr)
                                        End If
                                        If valor = 1 Then
                                            ' With no payments, the transaction commits now.
                                            ' Otherwise it commits only after the payment batch
                                            ' succeeds.
                                            If SQL3 = "" Then
                                                tr.Commit()
                                                If BE.Codigo_Documento <> "" And Not BE.Flag_DocManual Then
                                                    ' Format pads the series to three digits and the
                                                    ' number to seven: series 1 with number 45 gives
                                                    ' '001-0000045'.
                                                    Return (Format(numero_seriehb, "000") & "-" & Format(numero_documentohb, "0000000"))
                                                Else
                                                    Return Format(codigo_membresia, "0000000")
                                                End If
                                            Else
                                                ' Placeholders are bound by iterating BE.Movimientos
                                                ' again in the same order they were numbered, so
                                                ' indice equals the cont_reg_m used for each row.
                                                ' Reordering or filtering one loop but not the other
                                                ' would attach codes to the wrong payment.
                                                cmd3 = db.GetSqlStringCommand(SQL3)
                                                cmd3.CommandTimeout = 100000000
                                                Dim indice As Integer = 0
                                                For Each det As Membresia_BE.MovimientoBE In BE.Movimientos
                                                    indice = indice + 1
                                                    db.AddInParameter(cmd3, "@forma_pagoventa" & indice, DbType.AnsiString, If(det.Codigo_Forma_PagoVenta, ""))
                                                    db.AddInParameter(cmd3, "@moneda" & indice, DbType.AnsiString, If(det.Codigo_Moneda, ""))
                                                Next
                                                ' Every payment INSERT must report its row; any
                                                ' shortfall ends in the rollback below.
                                                If (db.ExecuteNonQuery(cmd3, tr) = cont_reg_m) Then
                                                    tr.Commit()
                                                    If BE.Codigo_Documento <> "" And Not BE.Flag_DocManual Then
                                                        Return (Format(numero_seriehb, "000") & "-" & Format(numero_documentohb, "0000000"))
                                                    Else
                                                        Return Format(codigo_membresia, "0000000")
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Reached whenever any check above fails. Nothing is kept, and the caller
                    ' receives an empty string.
                    tr.Rollback()
                    Return ""
                Catch ex As Exception
                    ' Work inside the transaction is rolled back before the message is rethrown.
                    ' The outer Catch wraps it once more, still keeping only the message.
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one membership header into a new Membresia_BE, replacing each database NULL with 0,
    ''' 0.0, an empty string, False, Nothing or "N" depending on the field. When no row matches, the
    ''' returned entity has Codigo_Admision 0, which tells the caller nothing was found.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Admision As Integer, ByVal Codigo_Membresia As Integer) As Membresia_BE
        Dim BE As Membresia_BE
        Dim SQL As String
        SQL = "SELECT codigo_admision," &
                "codigo_membresia," &
                "fecha_inicio," &
                "fecha_fin," &
                "fecha," &
                "codigo_documento," &
                "importe_total," &
                "tipo_cambio," &
                "porcentaje_descuento," &
                "codigo_estado," &
                "motivo_anulacion," &
                "numero_serie," &
                "numero_documento," &
                "flag_docmanual," &
                "codigo_banco," &
                "cuenta_banco," &
                "descripcion_auxiliar," &
                "identidad_auxiliar," &
                "codigo_horario," &
                "importe_subtotal," &
                "importe_impuesto," &
                "horario_inicio," &
                "horario_fin," &
                "clases_mes," &
                "idauditoria," &
                "codigo_matricula," &
                "porcentaje_impuesto," &
                "flag_dscto_precio," &
                "importe_descuento " &
                "FROM membresia_cabecera " &
                "WHERE codigo_admision='" & Codigo_Admision & "' " &
                "AND codigo_membresia='" & Codigo_Membresia & "' " &
                "AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "'"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmdd As DbCommand = db.GetSqlStringCommand(SQL)
        BE = New Membresia_BE
        Try
            cmdd.CommandTimeout = 100000000
            Using Dr As DbDataReader = db.ExecuteReader(cmdd)
                If Dr.HasRows Then
                    ' Company, admission and membership code select at most one header, so the
                    ' loop fills BE once.
                    While Dr.Read()
                        ' IIf evaluates both arguments, but reading a NULL column just returns
                        ' DBNull, so nothing fails there. The chosen Object value is converted
                        ' when assigned to each property.
                        BE.Codigo_Admision = IIf(IsDBNull(Dr("codigo_admision")), 0, Dr("codigo_admision"))
                        BE.Codigo_Membresia = IIf(IsDBNull(Dr("codigo_membresia")), 0, Dr("codigo_membresia"))
                        BE.Fecha_Inicio = IIf(IsDBNull(Dr("fecha_inicio")), Nothing, Dr("fecha_inicio"))
                        BE.Fecha_Fin = IIf(IsDBNull(Dr("fecha_fin")), Nothing, Dr("fecha_fin"))
                        BE.Fecha = IIf(IsDBNull(Dr("fecha")), Nothing, Dr("fecha"))
                        BE.Codigo_Documento = IIf(IsDBNull(Dr("codigo_documento")), "", Dr("codigo_documento"))
                        BE.Importe_Total = IIf(IsDBNull(Dr("importe_total")), 0.0, Dr("importe_total"))
                        BE.Tipo_Cambio = IIf(IsDBNull(Dr("tipo_cambio")), 0.0, Dr("tipo_cambio"))
                        BE.Porcentaje_Descuento = IIf(IsDBNull(Dr("porcentaje_descuento")), 0.0, Dr("porcentaje_descuento"))
                        BE.Codigo_Estado = IIf(IsDBNull(Dr("codigo_estado")), "", Dr("codigo_estado"))
                        BE.Motivo_Anulacion = IIf(IsDBNull(Dr("motivo_anulacion")), "", Dr("motivo_anulacion"))
                        BE.Numero_Serie = IIf(IsDBNull(Dr("numero_serie")), 0, Dr("numero_serie"))
                        BE.Numero_Documento = IIf(IsDBNull(Dr("numero_documento")), 0, Dr("numero_documento"))
                        BE.Flag_DocManual = IIf(IsDBNull(Dr("flag_docmanual")), False, Dr("flag_docmanual"))
                        BE.Codigo_Banco = IIf(IsDBNull(Dr("codigo_banco")), "", Dr("codigo_banco"))
                        BE.Cuenta_Banco = IIf(IsDBNull(Dr("cuenta_banco")), "", Dr("cuenta_banco"))
                        BE.Descripcion_Auxiliar = IIf(IsDBNull(Dr("descripcion_auxiliar")), "", Dr("descripcion_auxiliar"))
                        BE.Identidad_Auxiliar = IIf(IsDBNull(Dr("identidad_auxiliar")), "", Dr("identidad_auxiliar"))
                        BE.Codigo_Horario = IIf(IsDBNull(Dr("codigo_horario")), 0, Dr("codigo_horario"))
                        BE.Importe_SubTotal = IIf(IsDBNull(Dr("importe_subtotal")), 0.0, Dr("importe_subtotal"))
                        BE.Importe_Impuesto = IIf(IsDBNull(Dr("importe_impuesto")), 0.0, Dr("importe_impuesto"))
                        BE.Horario_Inicio = IIf(IsDBNull(Dr("horario_inicio")), Nothing, Dr("horario_inicio"))
                        BE.Horario_Fin = IIf(IsDBNull(Dr("horario_fin")), Nothing, Dr("horario_fin"))
                        BE.Clases_Mes = IIf(IsDBNull(Dr("clases_mes")), 0, Dr("clases_mes"))
                        BE.IdAuditoria = IIf(IsDBNull(Dr("idauditoria")), 0, Dr("idauditoria"))
                        BE.Codigo_Matricula = IIf(IsDBNull(Dr("codigo_matricula")), 0, Dr("codigo_matricula"))
                        BE.Porcentaje_Impuesto = IIf(IsDBNull(Dr("porcentaje_impuesto")), 0.0, Dr("porcentaje_impuesto"))
                        BE.Flag_Dscto_Precio = IIf(IsDBNull(Dr("flag_dscto_precio")), "N", Dr("flag_dscto_precio"))
                        BE.Importe_Descuento = IIf(IsDBNull(Dr("importe_descuento")), 0.0, Dr("importe_descuento"))
                    End While
                    Return BE
                End If
            End Using
            ' Reached only when the query returned no row; the empty entity is marked with
            ' admission code 0.
            BE.Codigo_Admision = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the highest membership code registered for the admission and enrolment. It returns 0
    ''' when there is none or the stored value is NULL.
    ''' </summary>
    Public Shared Function Obtener_Codigo_Membresia(ByVal Codigo_Admision As Integer, ByVal Codigo_Matricula As Integer) As Integer
        Dim SQL As String = "SELECT TOP 1 codigo_membresia " &
            "FROM membresia_cabecera " &
            "WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND codigo_admision='" & Codigo_Admision & "' " &
            "AND codigo_matricula='" & Codigo_Matricula & "' " &
            "ORDER BY codigo_membresia DESC"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmdd As DbCommand = db.GetSqlStringCommand(SQL)
        Dim Codigo_Membresia As Integer = 0
        Try
            cmdd.CommandTimeout = 100000000
            Using Dr As DbDataReader = db.ExecuteReader(cmdd)
                If Dr.HasRows Then
                    While Dr.Read()
                        Codigo_Membresia = IIf(IsDBNull(Dr("codigo_membresia")), 0, Dr("codigo_membresia"))
                    End While
                    Return Codigo_Membresia
                End If
            End Using
            Codigo_Membresia = 0
            Return Codigo_Membresia
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites an existing membership in one transaction. It updates the header, replaces all of
    ''' its attendance and payment rows, and updates its schedule through Horario_DAO. When a new
    ''' document number was drawn, it also advances the account counter. It returns True after a
    ''' commit and False after a rollback; the String return type turns these into the texts "True"
    ''' and "False".
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Membresia_BE, ByVal BE_H As Horario_BE) As String
        Dim cmd As DbCommand
        Dim cmd1 As DbCommand
        Dim cmd2 As DbCommand
        Dim cmd3 As DbCommand
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cont_reg_a As Integer = 0
        Dim cont_reg_m As Integer = 0
        Dim numero_seriehb As Integer = 0
        Dim numero_documentohb As Integer = 0
        Dim SQL1 As String
        Dim SQL2 As String
        Dim SQL3 As String
        Dim SQL4 As String
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                ' The header update, deletes, re-inserts, schedule update and counter increment
                ' share this connection and transaction, so they succeed or fail as one unit.
                Dim tr As DbTransaction = cn.BeginTransaction()
                Try
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("MEMBRESIA_CABECERA", tr)
                    End If
                    If BE.IdAuditoria > 0 Then
                        ' Logs action code 2 against the audit id. A False result leads straight
                        ' to the rollback.
                        Dim flagok As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, "MATRICULA DE UN ALUMNO A UN CURSO", tr)
                        If flagok Then
                            If BE.Codigo_Documento <> "" Then
                                If BE.Flag_DocManual Then
                                    numero_seriehb = BE.Numero_Serie
                                    numero_documentohb = BE.Numero_Documento
                                Else
                                    ' An automatic document whose series and number are both still
                                    ' 0 gets its number now. One that already has numbers keeps
                                    ' them, so saving the membership again does not consume
                                    ' another number from the counter.
                                    If BE.Numero_Serie = 0 And BE.Numero_Documento = 0 Then
                                        SQL2 = "SELECT serie_documento AS serie,numero_actual " &
                                        "FROM m_cuenta_banco " &
                                        "WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND flag_pos='S' " &
                                        "AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco "
                                        cmd2 = db.GetSqlStringCommand(SQL2)
                                        cmd2.CommandTimeout = 100000000
                                        db.AddInParameter(cmd2, "@codigo_banco", DbType.AnsiString, If(BE.Codigo_Banco, ""))
                                        db.AddInParameter(cmd2, "@cuenta_banco", DbType.AnsiString, If(BE.Cuenta_Banco, ""))
                                        Using dr As DbDataReader = db.ExecuteReader(cmd2, tr)
                                            If dr.HasRows Then
                                                While dr.Read()
                                                    numero_seriehb = dr("serie")
                                                    numero_documentohb = dr("numero_actual") + 1
                                                End While
                                            Else
                                                ' No matching account row exists, so the function
                                                ' leaves with an empty string before committing
                                                ' anything.
                                                Return ""
                                            End If
                                            dr.Close()
                                        End Using
                                        cmd2.Dispose()
                                        SQL2 = ""
                                    Else
                                        numero_seriehb = BE.Numero_Serie
                                        numero_documentohb = BE.Numero_Documento
                                    End If
                                End If
                            End If
                            ' Rows are matched by company, admission and membership code.
                            ' codigo_matricula, the bank fields, the auxiliary fields and the
                            ' schedule code are not in the SET list, so they keep their stored
                            ' values.
                            SQL1 = "UPDATE membresia_cabecera " &
                                "SET fecha_inicio='" & Definiciones.MiFecha(BE.Fecha_Inicio.Date) & "'," &
                                "fecha_fin='" & Definiciones.MiFecha(BE.Fecha_Fin.Date) & "'," &
                                "fecha='" & Definiciones.MiFecha(BE.Fecha.Date) & "'," &
                                "codigo_documento=@codigo_documento," &
                                "porcentaje_impuesto='" & BE.Porcentaje_Impuesto & "'," &
                                "importe_subtotal='" & BE.Importe_SubTotal & "'," &
                                "importe_impuesto='" & BE.Importe_Impuesto & "'," &
                                "importe_descuento='" & BE.Importe_Descuento & "'," &
                                "importe_total='" & BE.Importe_Total & "'," &
                                "importe_acuenta='" & BE.Importe_ACuenta & "'," &
                                "codigo_estado=@codigo_estado," &
                                "porcentaje_descuento='" & BE.Porcentaje_Descuento & "'," &
                                "flag_docmanual='" & BE.Flag_DocManual & "'," &
                                "numero_serie='" & numero_seriehb & "'," &
                                "numero_documento='" & numero_documentohb & "'," &
                                "horario_inicio='" & Definiciones.MiFecha(BE.Horario_Inicio) & "'," &
                                "horario_fin='" & Definiciones.MiFecha(BE.Horario_Fin) & "'," &
                                "clases_mes='" & BE.Clases_Mes & "'," &
                                "flag_dscto_precio=@flag_dscto_precio," &
                                "idauditoria='" & BE.IdAuditoria & "' " &
                                "WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' " &
                                "AND codigo_admision='" & BE.Codigo_Admision & "' " &
                                "AND codigo_membresia='" & BE.Codigo_Membresia & "' "
                            SQL2 = ""
                            SQL3 = ""
                            SQL4 = ""
                            cmd = db.GetSqlStringCommand(SQL1)
                            cmd.CommandTimeout = 100000000
                            db.AddInParameter(cmd, "@codigo_documento", DbType.AnsiString, If(BE.Codigo_Documento, ""))
                            db.AddInParameter(cmd, "@codigo_estado", DbType.AnsiString, If(BE.Codigo_Estado, ""))
                            db.AddInParameter(cmd, "@flag_dscto_precio", DbType.AnsiString, If(BE.Flag_Dscto_Precio, ""))
                            ' The header must be matched by exactly one row before any child rows
                            ' are touched.
                            If db.ExecuteNonQuery(cmd, tr) = 1 Then
                                'ELIMINAS LAS ASISTENCIAS ACTUALES
                                SQL2 = "DELETE FROM membresia_asistencia " &
                                "WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' " &
                                "AND codigo_admision='" & BE.Codigo_Admision & "' " &
                                "AND codigo_membresia='" & BE.Codigo_Membresia & "' "
                                cmd2 = db.GetSqlStringCommand(SQL2)
                                cmd2.CommandTimeout = 100000000
                                ' The delete's row count is not checked, so a membership with no
                                ' attendance rows passes. The full set is then rebuilt from
                                ' BE.Asistencias.
                                db.ExecuteNonQuery(cmd2, tr)
                                cmd2.Dispose()
                                SQL2 = ""
                                'GENERAS LAS ASISTENCIAS NUEVAS
                                For Each det As Membresia_BE.AsistenciaBE In BE.Asistencias
                                    cont_reg_a = cont_reg_a + 1
                                    ' Re-inserted attendance rows take the membership code already
                                    ' on BE, so they keep the same keys as the rows just deleted.
                                    SQL2 = SQL2 & "INSERT INTO membresia_asistencia (codigo_empresa," &
                                        "codigo_admision," &
                                        "codigo_membresia," &
                                        "clase," &
                                        "fecha_inicio," &
                                        "fecha_fin," &
                                        "flag_asistio," &
                                        "flag_reprogramo," &
                                        "fecha_reprogramo_inicio," &
                                        "fecha_reprogramo_fin," &
                                        "codigo_matricula) " &
                                        "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "'," &
                                        "'" & BE.Codigo_Admision & "'," &
                                        "'" & BE.Codigo_Membresia & "'," &
                                        "'" & det.Clase & "'," &
                                        "'" & Definiciones.MiFecha(det.Fecha_Inicio) & "'," &
                                        "'" & Definiciones.MiFecha(det.Fecha_Fin) & "'," &
                                        "'" & det.Flag_Asistio & "'," &
                                        "'" & det.Flag_Reprogramo & "'," &
                                        "'" & Definiciones.MiFecha(det.Fecha_Reprogramo_Inicio) & "'," &
                                        "'" & Definiciones.MiFecha(det.Fecha_Reprogramo_Fin) & "'," &
                                        "'" & det.Codigo_Matricula & "'); "
                                Next
                                'ELIMINAS LOS MOVIMIENTOS ACTUALES
                                SQL3 = "DELETE FROM membresia_movimiento " &
                                "WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' " &
                                "AND codigo_admision='" & BE.Codigo_Admision & "' " &
                                "AND codigo_membresia='" & BE.Codigo_Membresia & "' "
                                cmd3 = db.GetSqlStringCommand(SQL3)
                                cmd3.CommandTimeout = 100000000
                                ' As with attendance, the payment delete's count is ignored and
                                ' the rows are rebuilt from BE.Movimientos.
                                db.ExecuteNonQuery(cmd3, tr)
                                cmd3.Dispose()
                                SQL3 = ""
                                'GENERAS LOS MOVIMIENTOS NUEVOS
                                For Each det As Membresia_BE.MovimientoBE In BE.Movimientos
                                    cont_reg_m = cont_reg_m + 1
                                    ' Payment statements again use placeholders numbered by
                                    ' cont_reg_m, bound later from the same list in the same
                                    ' order.
                                    SQL3 = SQL3 & "INSERT INTO membresia_movimiento (codigo_empresa," &
                                        "codigo_admision," &
                                        "codigo_membresia," &
                                        "secuencia_membresia," &
                                        "fecha," &
                                        "tipo_cambio," &
                                        "codigo_forma_pagoventa," &
                                        "codigo_moneda," &
                                        "importe_total) " &
                                        "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "'," &
                                        "'" & BE.Codigo_Admision & "'," &
                                        "'" & BE.Codigo_Membresia & "'," &
                                        "'" & det.Secuencia_Membresia & "'," &
                                        "'" & Definiciones.MiFecha(det.Fecha.Date) & "'," &
                                        "'" & det.Tipo_Cambio & "'," &
                                        "@forma_pagoventa" & cont_reg_m & "," &
                                        "@moneda" & cont_reg_m & "," &
                                        "'" & det.Importe_Total & "'); "
                                Next
                                ' Uses the same condition as the read above, so only a freshly
                                ' drawn number advances the counter and numero_actual keeps pace
                                ' with the documents actually stored.
                                If BE.Codigo_Documento <> "" And Not BE.Flag_DocManual And BE.Numero_Serie = 0 And BE.Numero_Documento = 0 Then
                                    SQL4 = "UPDATE m_cuenta_banco " &
                                        "SET numero_actual = numero_actual + 1 " &
                                        "WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND flag_pos='S' " &
                                        "AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco "
                                End If
                                cmd1 = db.GetSqlStringCommand(SQL2)
                                cmd1.CommandTimeout = 100000000
                                ' The attendance batch must report as many inserted rows as
                                ' statements were built.
                                If (db.ExecuteNonQuery(cmd1, tr) = cont_reg_a) Then
                                    ' The schedule update runs in the same transaction. A False
                                    ' result leads to a rollback that also undoes the deletes
                                    ' above.
                                    If Horario_DAO.Actualiza(BE_H, tr) Then
                                        Dim valor As Integer = 1
                                        If SQL4 <> "" Then
                                            cmd3 = db.GetSqlStringCommand(SQL4)
                                            cmd3.CommandTimeout = 100000000
                                            db.AddInParameter(cmd3, "@codigo_banco", DbType.AnsiString, If(BE.Codigo_Banco, ""))
                                            db.AddInParameter(cmd3, "@cuenta_banco", DbType.AnsiString, If(BE.Cuenta_Banco, ""))
                                            valor = db.ExecuteNonQuery(cmd3, tr)
                                        End If
                                        ' valor is still 1 when no counter update was needed.
                                        If valor = 1 Then
                                            If SQL3 = "" Then
                                                tr.Commit()
                                                Return True
                                            Else
                                                ' cmd2 is reused for the payment batch, and its
                                                ' placeholders are bound in the order they were
                                                ' numbered.
                                                cmd2 = db.GetSqlStringCommand(SQL3)
                                                cmd2.CommandTimeout = 100000000
                                                Dim indice As Integer = 0
                                                For Each det As Membresia_BE.MovimientoBE In BE.Movimientos
                                                    indice = indice + 1
                                                    db.AddInParameter(cmd2, "@forma_pagoventa" & indice, DbType.AnsiString, If(det.Codigo_Forma_PagoVenta, ""))
                                                    db.AddInParameter(cmd2, "@moneda" & indice, DbType.AnsiString, If(det.Codigo_Moneda, ""))
                                                Next
                                                If (db.ExecuteNonQuery(cmd2, tr) = cont_reg_m) Then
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
                    ' Any failed check ends here. Because the deletes ran in this transaction, the
                    ' rollback restores the previous attendance and payment rows.
                    tr.Rollback()
                    Return False
                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Marks one class of a membership as attended, records the teacher and level, and stamps the
    ''' header with the audit id, all in one transaction. It returns True only when the
    ''' two-statement batch affects exactly two rows.
    ''' </summary>
    Public Shared Function Genera_Asistencia(ByVal Codigo_Admision As Integer, ByVal Codigo_Membresia As Integer, ByVal Clase As Integer, ByVal IdAuditoria As Integer, ByVal IdProfesor As Integer, ByVal Nivel As Integer) As Boolean
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim SQL As String
        Dim cmd As DbCommand
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()
                Try
                    ' When 0 is passed, a new audit id is created. Because the parameter is ByVal,
                    ' the new id reaches only the header row and is not handed back to the caller.
                    If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("MEMBRESIA_CABECERA", tr)
                    If IdAuditoria > 0 Then
                        ' Logs action code 16, with the class number appended to the description.
                        Dim flagok As Boolean = Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 16, "GENERACION DE ASISTENCIA A LA CLASE Nº: " & Clase, tr)
                        If flagok Then
                            ' flag_asistio receives the text form of True, and an IdProfesor or
                            ' Nivel of 0 is stored as NULL.
                            SQL = "UPDATE membresia_cabecera SET " &
                            "idauditoria='" & IdAuditoria & "' " &
                            "WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND " &
                            "codigo_admision='" & Codigo_Admision & "' AND codigo_membresia='" & Codigo_Membresia & "'; " &
                            "UPDATE membresia_asistencia SET " &
                            "flag_asistio='" & True & "'," &
                            "idprofesor=" & IIf(IdProfesor = 0, "NULL", "'" & IdProfesor & "'") & "," &
                            "nivel=" & IIf(Nivel = 0, "NULL", "'" & Nivel & "'") & "  " &
                            "WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND " &
                            "clase='" & Clase & "' AND codigo_admision='" & Codigo_Admision & "' AND " &
                            "codigo_membresia='" & Codigo_Membresia & "'; "
                            cmd = db.GetSqlStringCommand(SQL)
                            cmd.CommandTimeout = 100000000
                            ' Row counts from both UPDATEs are summed: one from the header and one
                            ' from the class's attendance row. A missing header or class gives
                            ' fewer, a class key matching several rows gives more, and either case
                            ' rolls back.
                            If db.ExecuteNonQuery(cmd, tr) = 2 Then
                                tr.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached when the audit id, the audit log or the row-count check fails.
                    tr.Rollback()
                    Return False
                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reverses Genera_Asistencia for one class. It clears the attended flag, empties teacher and
    ''' level, logs action code 11 and stamps the header with the audit id. It commits only when
    ''' exactly two rows are affected.
    ''' </summary>
    Public Shared Function Quita_Asistencia(ByVal Codigo_Admision As Integer, ByVal Codigo_Membresia As Integer, ByVal Clase As Integer, ByVal IdAuditoria As Integer) As Boolean
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim SQL As String
        Dim cmd As DbCommand
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()
                Try
                    If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("MEMBRESIA_CABECERA", tr)
                    If IdAuditoria > 0 Then
                        Dim flagok As Boolean = Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 11, "EXTORNACION DE ASISTENCIA A LA CLASE Nº: " & Clase, tr)
                        If flagok Then
                            ' Has the same two-statement shape as Genera_Asistencia: the header's
                            ' audit id is refreshed and the attendance row is reset to not
                            ' attended.
                            SQL = "UPDATE membresia_cabecera SET " &
                            "idauditoria='" & IdAuditoria & "' " &
                            "WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND " &
                            "codigo_admision='" & Codigo_Admision & "' AND codigo_membresia='" & Codigo_Membresia & "'; " &
                            "UPDATE membresia_asistencia SET " &
                            "flag_asistio='" & False & "',idprofesor=NULL,nivel=NULL " &
                            "WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND " &
                            "clase='" & Clase & "' AND codigo_admision='" & Codigo_Admision & "' AND " &
                            "codigo_membresia='" & Codigo_Membresia & "'; "
                            cmd = db.GetSqlStringCommand(SQL)
                            cmd.CommandTimeout = 100000000
                            ' Exactly one header row and one class row must be affected before
                            ' committing.
                            If db.ExecuteNonQuery(cmd, tr) = 2 Then
                                tr.Commit()
                                Return True
                            End If
                        End If
                    End If
                    tr.Rollback()
                    Return False
                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Moves one class to new start and end times by overwriting the fecha_inicio and fecha_fin of
    ''' its attendance row and setting flag_reprogramo, and logs action code 15. The
    ''' fecha_reprogramo columns are left as they are. It commits only when both the header and the
    ''' class row are updated, two rows in total.
    ''' </summary>
    Public Shared Function RePrograma(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal Codigo_Admision As Integer, ByVal Codigo_Membresia As Integer, ByVal Clase As Integer, ByVal IdAuditoria As Integer) As Boolean
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim SQL As String
        Dim cmd As DbCommand
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()
                Try
                    If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("MEMBRESIA_CABECERA", tr)
                    If IdAuditoria > 0 Then
                        Dim flagok As Boolean = Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 15, "RE-PROGRAMACION DE CLASE", tr)
                        If flagok Then
                            ' Dates go through Definiciones.MiFecha with their time parts kept,
                            ' because the class times matter here, whereas header dates elsewhere
                            ' pass through .Date first.
                            SQL = "UPDATE membresia_cabecera SET " &
                            "idauditoria='" & IdAuditoria & "' " &
                            "WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND " &
                            "codigo_admision='" & Codigo_Admision & "' AND codigo_membresia='" & Codigo_Membresia & "'; " &
                            "UPDATE membresia_asistencia SET " &
                            "fecha_inicio='" & Definiciones.MiFecha(Fecha_Inicio) & "'," &
                            "fecha_fin='" & Definiciones.MiFecha(Fecha_Fin) & "'," &
                            "flag_reprogramo='" & True & "' " &
                            "WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND " &
                            "clase='" & Clase & "' AND codigo_admision='" & Codigo_Admision & "' AND " &
                            "codigo_membresia='" & Codigo_Membresia & "'; "
                            cmd = db.GetSqlStringCommand(SQL)
                            cmd.CommandTimeout = 100000000
                            ' The sum of both UPDATE counts must be 2: the header plus exactly one
                            ' class row.
                            If db.ExecuteNonQuery(cmd, tr) = 2 Then
                                tr.Commit()
                                Return True
                            End If
                        End If
                    End If
                    tr.Rollback()
                    Return False
                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists the distinct time slots scheduled for an enrolment on one calendar day, numbered from
    ''' 1 and with a display label. The day is matched by comparing year, month and day of
    ''' fecha_inicio separately, so any time part in Fecha is ignored.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal Fecha As Date, ByVal Codigo_Matricula As Integer)
        ' GROUP BY on both dates merges rows from different memberships that share the same slot
        ' into one row, and ORDER BY makes indice follow start time.
        Dim SQL As String = "SELECT fecha_inicio," &
            "fecha_fin " &
            "FROM membresia_asistencia " &
            "WHERE YEAR(fecha_inicio)='" & Fecha.Year & "' " &
            "AND codigo_matricula='" & Codigo_Matricula & "' " &
            "AND MONTH(fecha_inicio)='" & Fecha.Month & "' " &
            "AND DAY(fecha_inicio)='" & Fecha.Day & "' " &
            "GROUP BY fecha_inicio,fecha_fin " &
            "ORDER BY fecha_inicio,fecha_fin"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmdd As DbCommand = db.GetSqlStringCommand(SQL)
        Dim dt As New DataTable
        Dim dc As New DataColumn
        Dim contador As Integer = 0
        Try
            cmdd.CommandTimeout = 100000000
            ' Only the first result table is kept and extended in memory; nothing is written back
            ' to the database.
            dt = db.ExecuteDataSet(cmdd).Tables(0)

            ' The two extra columns are added to the already filled table, so they start empty on
            ' every row.
            dc = New DataColumn
            dc.DataType = System.Type.GetType("System.Int32")
            dc.ColumnName = "indice"
            dt.Columns.Add(dc)

            dc = New DataColumn
            dc.DataType = System.Type.GetType("System.String")
            dc.ColumnName = "mostrar"
            dt.Columns.Add(dc)

            dt.AcceptChanges()

            For Each row As DataRow In dt.Rows
                contador = contador + 1
                ' indice runs 1, 2, 3 and so on in the sorted order of the slots.
                row("indice") = contador
                ' The 't' format is the current culture's short time pattern. Under a 24-hour
                ' culture, a slot from 08:00 to 09:30 shows as 'DE 08:00 A 09:30'.
                row("mostrar") = "DE " & Format(row("fecha_inicio"), "t") & " A " & Format(row("fecha_fin"), "t")
            Next

            ' Accepting changes again leaves every row Unchanged, so the added values do not show
            ' up as pending edits to a later GetChanges or data-adapter update.
            dt.AcceptChanges()

            ' The returned table holds fecha_inicio, fecha_fin, indice and mostrar, one row per
            ' distinct slot.
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
