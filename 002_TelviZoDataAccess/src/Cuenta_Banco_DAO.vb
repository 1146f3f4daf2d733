Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class Cuenta_Banco_DAO

    ''' <summary>
    ''' Counts the link rows that tie ledger account Cuenta to any bank account, limited to plans
    ''' registered for Anio. With Flag_Validar True the count runs only when the
    ''' flag_bloquear_cuenta_caja_banco setting is "S"; otherwise the method returns 0 without
    ''' touching the database. With Flag_Validar False the count always runs.
    ''' </summary>
    Public Shared Function Contar_Registro_Detalles(ByVal Anio As Integer, ByVal Cuenta As String, ByVal Flag_Validar As Boolean) As Integer
        If Flag_Validar Then
            ' A missing setting returns Nothing, and VB compares Nothing as an empty string, so
            ' Nothing <> "S" is True and the method returns 0.
            If System.Configuration.ConfigurationManager.AppSettings("flag_bloquear_cuenta_caja_banco") <> "S" Then Return 0
        End If
        Dim Comando As System.Data.Common.DbCommand
        ' The join is a LEFT JOIN, but the WHERE repeats a.idplancontable=b.idplancontable, and a
        ' NULL b never satisfies it. The effect is an inner join: only links whose plan is
        ' registered for Anio and the configured idempresa are counted.
        Dim Consulta As String = "SELECT COUNT(cuenta) FROM m_cuentabanco_cuenta a " & _
                                 "LEFT JOIN plan_contable_empresa_anio b ON a.idplancontable=b.idplancontable AND b.anio='" & Anio & "' AND b.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' WHERE a.idplancontable=b.idplancontable AND a.cuenta=@cuenta AND a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' "
        ' Each method creates its own SqlDatabase, so no connection or state is shared between
        ' calls.
        Dim BaseDatos As New SqlDatabase(General.Conexion)
        Comando = BaseDatos.GetSqlStringCommand(Consulta)
        Agregar_Parametro(BaseDatos, Comando, "@cuenta", Cuenta)
        Try
            ' CommandTimeout is in seconds; 100000000 seconds sets no practical limit on how long
            ' the query may run.
            Comando.CommandTimeout = 100000000
            ' COUNT always returns one row, so ExecuteScalar yields a number and CInt gets 0 when
            ' nothing matches.
            Return CInt(BaseDatos.ExecuteScalar(Comando))
        Catch ex As Exception
            ' Only the message is carried into the new Exception, so callers see the general type,
            ' not the original exception type or stack trace.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Lists bank and cash accounts for the configured idempresa with a display descripcion and the
    ''' sucursal name. The CASE uses the currency abbreviation plus the description when flag_pos is
    ''' 'S' or codigo_banco is '000'; otherwise it puts caja_banco in front. Example: caja_banco
    ''' "K", abreviado "M", descripcion "D" gives "K M D" in the second case and "M D" in the first.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Filtro As String) As DataTable
        Dim Comando As System.Data.Common.DbCommand
        Dim Consulta As String = "SELECT a.codigo_banco,a.cuenta_banco,descripcion=CASE WHEN a.flag_pos='S' OR a.codigo_banco='000' THEN (b.abreviado + ' ' + a.descripcion) ELSE (c.caja_banco + ' ' + b.abreviado + ' ' + a.descripcion) END,a.codigo_estado,ISNULL(a.idauditoria, 0) As idauditoria, a.serie_documento, a.numero_actual, a.serie_impresora, a.puerto_impresion, ISNULL(a.flag_ticket, 'N') as flag_ticket, a.flag_pos, a.observacion_documentos, d.sucursal " & _
                                 "FROM m_cuentabanco a with (nolock) LEFT JOIN m_moneda b with (nolock) ON a.codigo_moneda=b.codigo_moneda LEFT JOIN m_cajabanco c with (nolock) ON a.codigo_banco=c.codigo_banco LEFT JOIN m_sucursales d with (nolock) ON a.idsucursal=d.idsucursal WHERE a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' "
        ' Filtro is spliced in after "AND " exactly as given, so it must be a complete SQL
        ' condition that uses the aliases a, b, c or d. An empty string adds no condition.
        If Filtro <> "" Then Consulta = Consulta & "AND " & Filtro
        Dim BaseDatos As New SqlDatabase(General.Conexion)
        Comando = BaseDatos.GetSqlStringCommand(Consulta)
        Try
            Comando.CommandTimeout = 100000000
            ' ExecuteDataSet returns one table for this single SELECT; Tables(0) is that result.
            Return BaseDatos.ExecuteDataSet(Comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Lists every account whose codigo_estado is '01' or NULL, with its ledger link for
    ''' IdPlanContable. Accounts with no link still appear: cuenta is empty, idplancontable falls
    ''' back to the argument, and Anio is returned as a constant column.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(ByVal Filtro As String, ByVal IdPlanContable As Integer, ByVal Anio As Integer) As DataTable
        Dim Comando As System.Data.Common.DbCommand

        ' d is already joined on idplancontable, so when no link exists d and e are NULL and the
        ' ISNULL chain falls back to IdPlanContable. Example with 7: an unlinked account evaluates
        ' ISNULL(NULL,ISNULL(NULL,'7'))='7', which is true, so the account is kept.
        Dim Consulta As String = "SELECT a.codigo_banco,a.cuenta_banco,descripcion=CASE WHEN a.flag_pos='S' OR a.codigo_banco='000' THEN (b.abreviado + ' ' + a.descripcion) ELSE (c.caja_banco + ' ' + b.abreviado + ' ' + a.descripcion) END,e.descripcion AS cuenta_nombre,ISNULL(d.cuenta,'') AS cuenta,ISNULL(d.idplancontable," & IdPlanContable & ") AS idplancontable,d.codigo_estado,ISNULL(d.idauditoria,0) AS idauditoria," & Anio & " AS anio " & _
                                "FROM m_cuentabanco a with (nolock) LEFT JOIN m_moneda b with (nolock) ON a.codigo_moneda=b.codigo_moneda LEFT JOIN m_cajabanco c with (nolock) ON a.codigo_banco=c.codigo_banco LEFT JOIN m_cuentabanco_cuenta d with (nolock) ON a.codigo_banco=d.codigo_banco AND a.cuenta_banco=d.cuenta_banco AND a.idempresa=d.idempresa AND d.idplancontable='" & IdPlanContable & "' LEFT JOIN plan_contable e with (nolock) ON d.idplancontable=e.idplancontable AND d.cuenta=e.cuenta WHERE ISNULL(d.idplancontable,ISNULL(e.idplancontable,'" & IdPlanContable & "'))='" & IdPlanContable & "' AND a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND ISNULL(a.codigo_estado,'01')='01' "

        ' Unlike Listar_Todos, a trailing space is added so the ORDER BY below does not run into
        ' the caller's condition.
        If Filtro <> "" Then Consulta = Consulta & "AND " & Filtro & " "
        ' The ORDER BY repeats the CASE from the SELECT so rows sort by the descripcion shown.
        ' Edit both copies together.
        Consulta = Consulta & "ORDER BY (CASE WHEN a.flag_pos='S' OR a.codigo_banco='000' THEN (b.abreviado + ' ' + a.descripcion) ELSE (c.caja_banco + ' ' + b.abreviado + ' ' + a.descripcion) END)"
        Dim BaseDatos As New SqlDatabase(General.Conexion)
        Comando = BaseDatos.GetSqlStringCommand(Consulta)
        Try
            Comando.CommandTimeout = 100000000
            Return BaseDatos.ExecuteDataSet(Comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Inserts a new account under BE.Codigo_Banco and assigns it the next three-digit cuenta_banco
    ''' for that bank. The audit header, the audit movement, the number lookup and the INSERT all
    ''' run in one transaction. Returns True only after a commit.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Cuenta_Banco_BE) As Boolean
        Dim Comando As System.Data.Common.DbCommand
        Dim BaseDatos As New SqlDatabase(General.Conexion)
        Dim Sqltxts As String = ""
        Dim Numero_cajabanco_cuenta As String = ""
        Try
            Using cn As System.Data.Common.DbConnection = BaseDatos.CreateConnection
                cn.Open()
                Dim Tx As System.Data.Common.DbTransaction
                Tx = cn.BeginTransaction()
                Try
                    ' An IdAuditoria of 0 means the entity has no audit header yet. The new header
                    ' is requested with the same transaction object. If the returned id is not
                    ' positive, the method skips to the rollback and returns False.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("M_CUENTABANCO", Tx)
                    If BE.IdAuditoria > 0 Then
                        ' Inserts log movement code 1 and updates log code 2. A False result skips
                        ' the insert and ends in the rollback below.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Descripcion, Tx) = True Then

                            'Aterrizamos el correlativo de la cuenta de banco-caja
                            Sqltxts = "SELECT TOP 1 CAST(cuenta_banco AS INT) AS cuenta_banco FROM m_cuentabanco WHERE codigo_banco=@codigo_banco AND idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' ORDER BY CAST(cuenta_banco AS INT) DESC"
                            ' The lookup runs inside Tx, so it sees rows already written by this
                            ' transaction. The CAST to INT makes SQL Server raise an error if any
                            ' cuenta_banco for the bank is not numeric. That error is caught below
                            ' and the transaction is rolled back.
                            Comando = BaseDatos.GetSqlStringCommand(Sqltxts)
                            Comando.CommandTimeout = 100000000
                            Agregar_Parametro(BaseDatos, Comando, "@codigo_banco", BE.Codigo_Banco)
                            Using dr As System.Data.Common.DbDataReader = BaseDatos.ExecuteReader(Comando, Tx)
                                If dr.HasRows Then
                                    While dr.Read
                                        ' TOP 1 makes this loop run at most once. Example:
                                        ' existing numbers "001", "002" and "010" give a maximum
                                        ' of 10, so the new number is "011". Format "000" only
                                        ' pads, so a maximum of 999 yields "1000".
                                        Numero_cajabanco_cuenta = ((Val(dr("cuenta_banco")) + 1)).ToString("000")
                                    End While
                                Else
                                    ' A bank with no accounts yet starts at "001".
                                    Numero_cajabanco_cuenta = "001"
                                End If
                            End Using
                            ' The Using block has already closed the reader. A second command
                            ' cannot run on this connection while a reader is open unless MARS is
                            ' enabled.
                            Sqltxts = ""
                            Comando.Dispose()
                            ' idempresa, the computed number, IdAuditoria and Idsucursal are
                            ' concatenated into the SQL; all other values are parameters.
                            ' serie_documento and numero_actual are not listed, so they take
                            ' whatever the table supplies by default.
                            Sqltxts = "INSERT INTO m_cuentabanco (idempresa,codigo_banco,cuenta_banco,descripcion,codigo_moneda,flag_recibo,flag_chequera,flag_pos,flag_caja_chica,nombre_pc_caja,flag_cheque_gerencia,idauditoria,codigo_estado,flag_pago_masivo,idsucursal,flag_ticket,flag_touch_panel,serie_impresora,puerto_impresion,observacion_documentos) " & _
                                              "VALUES ('" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "',@codigo_banco,'" & Numero_cajabanco_cuenta & "',@descripcion,@codigo_moneda,@flag_recibo,@flag_chequera,@flag_pos,@flag_caja_chica,@nombre_pc_caja,@flag_cheque_gerencia,'" & BE.IdAuditoria & "',@codigo_estado,@flag_pago_masivo,'" & BE.Idsucursal & "',@flag_ticket,@flag_touch_panel,@serie_impresora,@puerto_impresion,@observacion_documentos)"

                            Comando = BaseDatos.GetSqlStringCommand(Sqltxts)
                            Comando.CommandTimeout = 100000000
                            Agregar_Parametro(BaseDatos, Comando, "@codigo_banco", BE.Codigo_Banco)
                            Agregar_Parametro(BaseDatos, Comando, "@descripcion", BE.Descripcion)
                            Agregar_Parametro(BaseDatos, Comando, "@codigo_moneda", BE.Codigo_Moneda)
                            Agregar_Parametro(BaseDatos, Comando, "@flag_recibo", BE.Flag_Recibo)
                            Agregar_Parametro(BaseDatos, Comando, "@flag_chequera", BE.Flag_Chequera)
                            Agregar_Parametro(BaseDatos, Comando, "@flag_pos", BE.Flag_Pos)
                            Agregar_Parametro(BaseDatos, Comando, "@flag_caja_chica", BE.Flag_Caja_Chica)
                            Agregar_Parametro(BaseDatos, Comando, "@nombre_pc_caja", BE.Nombre_PC_Caja)
                            Agregar_Parametro(BaseDatos, Comando, "@flag_cheque_gerencia", BE.Flag_Cheque_Gerencia)
                            Agregar_Parametro(BaseDatos, Comando, "@codigo_estado", BE.Codigo_Estado)
                            Agregar_Parametro(BaseDatos, Comando, "@flag_pago_masivo", BE.Flag_Pago_Masivo)
                            Agregar_Parametro(BaseDatos, Comando, "@flag_ticket", BE.Flag_ticket)
                            Agregar_Parametro(BaseDatos, Comando, "@flag_touch_panel", BE.Flag_Touch_Panel)
                            Agregar_Parametro(BaseDatos, Comando, "@serie_impresora", BE.Serie_Impresora)
                            Agregar_Parametro(BaseDatos, Comando, "@puerto_impresion", BE.Puerto_Impresion)
                            Agregar_Parametro(BaseDatos, Comando, "@observacion_documentos", BE.observacion_documentos)
                            ' Only exactly one affected row commits. Any other count falls through
                            ' to the rollback.
                            If BaseDatos.ExecuteNonQuery(Comando, Tx) = 1 Then
                                Tx.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached when no audit id was obtained, the movement was not logged, or the
                    ' INSERT did not affect exactly one row.
                    Tx.Rollback()
                    Return False
                Catch ex2 As Exception
                    ' Any failure inside the transaction rolls it back before the message is
                    ' rethrown. The outer Catch then wraps the message a second time.
                    Tx.Rollback()
                    Throw New Exception(ex2.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one account by bank code and account number for the configured idempresa. When nothing
    ''' matches, it returns a Cuenta_Banco_BE with Cuenta_Banco set to "" instead of Nothing.
    ''' Callers should test that field.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String) As Cuenta_Banco_BE
        Dim Comando As System.Data.Common.DbCommand
        Dim Consulta As String = "SELECT codigo_banco,cuenta_banco,descripcion,codigo_moneda,flag_recibo,flag_chequera,flag_pos,flag_caja_chica,nombre_pc_caja,flag_cheque_gerencia,idauditoria,codigo_estado,flag_pago_masivo,idsucursal,serie_documento,numero_actual ,flag_ticket,serie_impresora,flag_touch_panel,puerto_impresion,observacion_documentos ,serie_documento_electronico, numero_actual_electronico FROM m_cuentabanco WHERE codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' "
        Dim BaseDatos As New SqlDatabase(General.Conexion)
        Comando = BaseDatos.GetSqlStringCommand(Consulta)
        Agregar_Parametro(BaseDatos, Comando, "@codigo_banco", Codigo_Banco)
        Agregar_Parametro(BaseDatos, Comando, "@cuenta_banco", Cuenta_Banco)
        Dim BE As New Cuenta_Banco_BE
        Try
            Comando.CommandTimeout = 100000000
            Using dr As System.Data.Common.DbDataReader = BaseDatos.ExecuteReader(Comando)
                If dr.HasRows Then
                    ' If several rows matched, each pass overwrites the BE, so the last row read
                    ' wins.
                    While dr.Read
                        ' IIf evaluates both arguments and returns Object, so each assignment
                        ' depends on implicit conversion to the property's type. A value that
                        ' cannot convert raises an exception, which is caught below. NULL
                        ' defaults: "" for text, "N" for flags, 0 for numbers, "01" for
                        ' codigo_estado.
                        BE.Codigo_Banco = IIf(IsDBNull(dr.Item("codigo_banco")), "", dr.Item("codigo_banco"))
                        BE.Cuenta_Banco = IIf(IsDBNull(dr.Item("cuenta_banco")), "", dr.Item("cuenta_banco"))
                        BE.Descripcion = IIf(IsDBNull(dr.Item("descripcion")), "", dr.Item("descripcion"))
                        BE.Codigo_Moneda = IIf(IsDBNull(dr.Item("codigo_moneda")), "", dr.Item("codigo_moneda"))
                        BE.Flag_Recibo = IIf(IsDBNull(dr.Item("flag_recibo")), "N", dr.Item("flag_recibo"))
                        BE.Flag_Chequera = IIf(IsDBNull(dr.Item("flag_chequera")), "N", dr.Item("flag_chequera"))
                        BE.Flag_Pos = IIf(IsDBNull(dr.Item("flag_pos")), "N", dr.Item("flag_pos"))
                        BE.Flag_Caja_Chica = IIf(IsDBNull(dr.Item("flag_caja_chica")), "N", dr.Item("flag_caja_chica"))
                        BE.Nombre_PC_Caja = IIf(IsDBNull(dr.Item("nombre_pc_caja")), "", dr.Item("nombre_pc_caja"))
                        BE.Flag_Cheque_Gerencia = IIf(IsDBNull(dr.Item("flag_cheque_gerencia")), "N", dr.Item("flag_cheque_gerencia"))
                        BE.IdAuditoria = IIf(IsDBNull(dr.Item("idauditoria")), 0, dr.Item("idauditoria"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr.Item("codigo_estado")), "01", dr.Item("codigo_estado"))
                        BE.Flag_Pago_Masivo = IIf(IsDBNull(dr.Item("flag_pago_masivo")), "N", dr.Item("flag_pago_masivo"))
                        BE.Idsucursal = IIf(IsDBNull(dr.Item("idsucursal")), 0, dr.Item("idsucursal"))
                        ' Column serie_documento feeds property Numero_serie. Actualiza writes
                        ' Numero_serie back to the same column.
                        BE.Numero_serie = IIf(IsDBNull(dr.Item("serie_documento")), 0, dr.Item("serie_documento"))
                        BE.Numero_actual = IIf(IsDBNull(dr.Item("numero_actual")), 0, dr.Item("numero_actual"))
                        BE.Flag_ticket = IIf(IsDBNull(dr.Item("flag_ticket")), "N", dr.Item("flag_ticket"))
                        BE.Serie_Impresora = IIf(IsDBNull(dr.Item("serie_impresora")), "", dr.Item("serie_impresora"))
                        BE.Flag_Touch_Panel = IIf(IsDBNull(dr.Item("flag_touch_panel")), "N", dr.Item("flag_touch_panel"))
                        BE.Puerto_Impresion = IIf(IsDBNull(dr.Item("puerto_impresion")), "", dr.Item("puerto_impresion"))
                        BE.observacion_documentos = IIf(IsDBNull(dr.Item("observacion_documentos")), "", dr.Item("observacion_documentos"))
                        ' The electronic series and number are read here, but no method in this
                        ' class writes them.
                        BE.Serie_documento_electronico = IIf(IsDBNull(dr.Item("serie_documento_electronico")), 0, dr.Item("serie_documento_electronico"))
                        BE.Numero_actual_electronico = IIf(IsDBNull(dr.Item("numero_actual_electronico")), 0, dr.Item("numero_actual_electronico"))
                    End While
                    Return BE
                End If
            End Using
            ' Reached only when the reader had no rows; the other fields keep their initial
            ' values.
            BE.Cuenta_Banco = "" 'Si no trajo nada
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Looks up one exact link row by bank code, account number, ledger account and plan. When none
    ''' exists, it returns a DetalleBE with Cuenta "" and Codigo_Estado "01", which callers can
    ''' treat as a new, not-yet-saved link.
    ''' </summary>
    Public Shared Function Obtener_Detalles(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Cuenta As String, ByVal IdPlancontable As Integer) As Cuenta_Banco_BE.DetalleBE
        Dim Comando As System.Data.Common.DbCommand
        Dim Consulta As String = "SELECT codigo_banco,cuenta_banco,idplancontable,cuenta,cuenta_me,idauditoria,codigo_estado FROM m_cuentabanco_cuenta WHERE codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND cuenta=@cuenta AND idplancontable='" & IdPlancontable & "'"
        Dim BaseDatos As New SqlDatabase(General.Conexion)
        Comando = BaseDatos.GetSqlStringCommand(Consulta)
        Agregar_Parametro(BaseDatos, Comando, "@codigo_banco", Codigo_Banco)
        Agregar_Parametro(BaseDatos, Comando, "@cuenta_banco", Cuenta_Banco)
        Agregar_Parametro(BaseDatos, Comando, "@cuenta", Cuenta)
        Dim BE As New Cuenta_Banco_BE.DetalleBE
        Try
            Comando.CommandTimeout = 100000000
            Using dr As System.Data.Common.DbDataReader = BaseDatos.ExecuteReader(Comando)
                If dr.HasRows Then
                    While dr.Read
                        BE.Codigo_Banco = IIf(IsDBNull(dr.Item("codigo_banco")), "", dr.Item("codigo_banco"))
                        BE.Cuenta_Banco = IIf(IsDBNull(dr.Item("cuenta_banco")), "", dr.Item("cuenta_banco"))
                        BE.IdPlanContable = IIf(IsDBNull(dr.Item("idplancontable")), 0, dr.Item("idplancontable"))
                        BE.Cuenta = IIf(IsDBNull(dr.Item("cuenta")), "", dr.Item("cuenta"))
                        BE.Cuenta_ME = IIf(IsDBNull(dr.Item("cuenta_me")), "", dr.Item("cuenta_me"))
                        BE.IdAuditoria = IIf(IsDBNull(dr.Item("idauditoria")), 0, dr.Item("idauditoria"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr.Item("codigo_estado")), "01", dr.Item("codigo_estado"))
                    End While
                    Return BE
                End If
            End Using
            ' Setting Codigo_Estado to "01" matches the default used for NULL status, so a missing
            ' link and a link with NULL status look the same to callers.
            BE.Cuenta = "" 'Si no trajo nada
            BE.Codigo_Estado = "01" 'Si no trajo nada
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Same lookup without the ledger account filter, so it returns the link a bank account has in
    ''' plan IdPlancontable. Actualiza_Detalles deletes before inserting, so writes made through
    ''' this class leave at most one such row. If more exist, the last one read is returned.
    ''' </summary>
    Public Shared Function Obtener_Detalles(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal IdPlancontable As Integer) As Cuenta_Banco_BE.DetalleBE
        Dim Comando As System.Data.Common.DbCommand
        Dim Consulta As String = "SELECT codigo_banco,cuenta_banco,idplancontable,cuenta,cuenta_me,idauditoria,codigo_estado FROM m_cuentabanco_cuenta WHERE codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND idplancontable='" & IdPlancontable & "'"
        Dim BaseDatos As New SqlDatabase(General.Conexion)
        Comando = BaseDatos.GetSqlStringCommand(Consulta)
        Agregar_Parametro(BaseDatos, Comando, "@codigo_banco", Codigo_Banco)
        Agregar_Parametro(BaseDatos, Comando, "@cuenta_banco", Cuenta_Banco)
        Dim BE As New Cuenta_Banco_BE.DetalleBE
        Try
            Comando.CommandTimeout = 100000000
            Using dr As System.Data.Common.DbDataReader = BaseDatos.ExecuteReader(Comando)
                If dr.HasRows Then
                    While dr.Read
                        BE.Codigo_Banco = IIf(IsDBNull(dr.Item("codigo_banco")), "", dr.Item("codigo_banco"))
                        BE.Cuenta_Banco = IIf(IsDBNull(dr.Item("cuenta_banco")), "", dr.Item("cuenta_banco"))
                        BE.IdPlanContable = IIf(IsDBNull(dr.Item("idplancontable")), 0, dr.Item("idplancontable"))
                        BE.Cuenta = IIf(IsDBNull(dr.Item("cuenta")), "", dr.Item("cuenta"))
                        BE.Cuenta_ME = IIf(IsDBNull(dr.Item("cuenta_me")), "", dr.Item("cuenta_me"))
                        BE.IdAuditoria = IIf(IsDBNull(dr.Item("idauditoria")), 0, dr.Item("idauditoria"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr.Item("codigo_estado")), "01", dr.Item("codigo_estado"))
                    End While
                    Return BE
                End If
            End Using
            ' Same not-found defaults as the overload above.
            BE.Cuenta = "" 'Si no trajo nada
            BE.Codigo_Estado = "01" 'Si no trajo nada
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Updates the editable columns of an existing account found by codigo_banco and cuenta_banco,
    ''' logging audit movement code 2 in the same transaction. Returns False and rolls back, audit
    ''' work included, when the key matches no row.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Cuenta_Banco_BE) As Boolean
        Dim Comando As System.Data.Common.DbCommand
        Dim Consulta As String = ""
        Dim BaseDatos As New SqlDatabase(General.Conexion)
        Try
            Using cn As System.Data.Common.DbConnection = BaseDatos.CreateConnection
                cn.Open()
                Dim Tx As System.Data.Common.DbTransaction
                Tx = cn.BeginTransaction()
                Try
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("M_CUENTABANCO", Tx)
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Descripcion, Tx) = True Then
                            ' numero_actual and serie_documento are always overwritten from
                            ' BE.Numero_actual and BE.Numero_serie. A BE not first filled by
                            ' Obtener writes whatever those properties hold.
                            Consulta = "UPDATE m_cuentabanco SET descripcion=@descripcion,codigo_moneda=@codigo_moneda,flag_recibo=@flag_recibo,flag_chequera=@flag_chequera,flag_pos=@flag_pos,flag_caja_chica=@flag_caja_chica,nombre_pc_caja=@nombre_pc_caja,flag_cheque_gerencia=@flag_cheque_gerencia,idauditoria='" & BE.IdAuditoria & "',codigo_estado=@codigo_estado,flag_pago_masivo=@flag_pago_masivo, idsucursal='" & BE.Idsucursal & "', flag_ticket=@flag_ticket, numero_actual='" & BE.Numero_actual & "', serie_documento='" & BE.Numero_serie & "', flag_touch_panel=@flag_touch_panel, serie_impresora=@serie_impresora, puerto_impresion=@puerto_impresion, observacion_documentos=@observacion_documentos WHERE codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' "

                            Comando = BaseDatos.GetSqlStringCommand(Consulta)
                            Comando.CommandTimeout = 100000000
                            Agregar_Parametro(BaseDatos, Comando, "@descripcion", BE.Descripcion)
                            Agregar_Parametro(BaseDatos, Comando, "@codigo_moneda", BE.Codigo_Moneda)
                            Agregar_Parametro(BaseDatos, Comando, "@flag_recibo", BE.Flag_Recibo)
                            Agregar_Parametro(BaseDatos, Comando, "@flag_chequera", BE.Flag_Chequera)
                            Agregar_Parametro(BaseDatos, Comando, "@flag_pos", BE.Flag_Pos)
                            Agregar_Parametro(BaseDatos, Comando, "@flag_caja_chica", BE.Flag_Caja_Chica)
                            Agregar_Parametro(BaseDatos, Comando, "@nombre_pc_caja", BE.Nombre_PC_Caja)
                            Agregar_Parametro(BaseDatos, Comando, "@flag_cheque_gerencia", BE.Flag_Cheque_Gerencia)
                            Agregar_Parametro(BaseDatos, Comando, "@codigo_estado", BE.Codigo_Estado)
                            Agregar_Parametro(BaseDatos, Comando, "@flag_pago_masivo", BE.Flag_Pago_Masivo)
                            Agregar_Parametro(BaseDatos, Comando, "@flag_ticket", BE.Flag_ticket)
                            Agregar_Parametro(BaseDatos, Comando, "@flag_touch_panel", BE.Flag_Touch_Panel)
                            Agregar_Parametro(BaseDatos, Comando, "@serie_impresora", BE.Serie_Impresora)
                            Agregar_Parametro(BaseDatos, Comando, "@puerto_impresion", BE.Puerto_Impresion)
                            Agregar_Parametro(BaseDatos, Comando, "@observacion_documentos", BE.observacion_documentos)
                            Agregar_Parametro(BaseDatos, Comando, "@codigo_banco", BE.Codigo_Banco)
                            Agregar_Parametro(BaseDatos, Comando, "@cuenta_banco", BE.Cuenta_Banco)
                            ' Zero matched rows means the account does not exist for this
                            ' idempresa. The transaction is then rolled back and False is
                            ' returned.
                            If BaseDatos.ExecuteNonQuery(Comando, Tx) = 1 Then
                                Tx.Commit()
                                Return True
                            End If
                        End If
                    End If
                    Tx.Rollback()
                    Return False
                Catch ex2 As Exception
                    Tx.Rollback()
                    Throw New Exception(ex2.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Replaces the ledger link of one bank account within BE.IdPlanContable. It deletes every
    ''' existing link for that account and plan, then inserts the single row from BE, all under an
    ''' audit header for M_CUENTABANCO_CUENTA. After a commit the account has exactly one link in
    ''' that plan.
    ''' </summary>
    Public Shared Function Actualiza_Detalles(ByVal BE As Cuenta_Banco_BE.DetalleBE) As Boolean
        Dim Comando As System.Data.Common.DbCommand
        Dim Consulta As String = ""
        Dim BaseDatos As New SqlDatabase(General.Conexion)
        Try
            Using cn As System.Data.Common.DbConnection = BaseDatos.CreateConnection
                cn.Open()
                Dim Tx As System.Data.Common.DbTransaction
                Tx = cn.BeginTransaction()
                Try
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("M_CUENTABANCO_CUENTA", Tx)
                    If BE.IdAuditoria > 0 Then
                        ' The audit movement is described by BE.Cuenta rather than a description.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Cuenta, Tx) = True Then

                            'Eliminamos todo
                            Consulta = "DELETE FROM m_cuentabanco_cuenta WHERE codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND idplancontable='" & BE.IdPlanContable & "'"
                            Comando = BaseDatos.GetSqlStringCommand(Consulta)
                            Comando.CommandTimeout = 100000000
                            Agregar_Parametro(BaseDatos, Comando, "@codigo_banco", BE.Codigo_Banco)
                            Agregar_Parametro(BaseDatos, Comando, "@cuenta_banco", BE.Cuenta_Banco)
                            ' The delete count is ignored on purpose. Deleting zero rows is valid,
                            ' so the same path creates a first link or replaces an existing one.
                            BaseDatos.ExecuteNonQuery(Comando, Tx)
                            Consulta = ""
                            ' The INSERT gets a new command, so the delete's parameters are not
                            ' carried over.
                            Comando.Dispose()

                            'Insertamos
                            Consulta = "INSERT INTO m_cuentabanco_cuenta (idempresa,codigo_banco,cuenta_banco,idplancontable,codigo_estado,idauditoria,cuenta,cuenta_me) VALUES ('" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "',@codigo_banco,@cuenta_banco,'" & BE.IdPlanContable & "',@codigo_estado,'" & BE.IdAuditoria & "',@cuenta,@cuenta_me)"

                            Comando = BaseDatos.GetSqlStringCommand(Consulta)
                            Comando.CommandTimeout = 100000000
                            Agregar_Parametro(BaseDatos, Comando, "@codigo_banco", BE.Codigo_Banco)
                            Agregar_Parametro(BaseDatos, Comando, "@cuenta_banco", BE.Cuenta_Banco)
                            Agregar_Parametro(BaseDatos, Comando, "@codigo_estado", BE.Codigo_Estado)
                            Agregar_Parametro(BaseDatos, Comando, "@cuenta", BE.Cuenta)
                            Agregar_Parametro(BaseDatos, Comando, "@cuenta_me", BE.Cuenta_ME)
                            ' If the INSERT does not affect exactly one row, the rollback also
                            ' restores the rows deleted above.
                            If BaseDatos.ExecuteNonQuery(Comando, Tx) = 1 Then
                                Tx.Commit()
                                Return True
                            End If
                        End If
                    End If
                    Tx.Rollback()
                    Return False
                Catch ex2 As Exception
                    Tx.Rollback()
                    Throw New Exception(ex2.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists accounts with codigo_estado '01' or NULL and numbers them in a new indice column,
    ''' starting at 1, in result order. In the POS or '000' branch the description comes before the
    ''' currency abbreviation, the reverse of the other listings.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal Filtro As String) As DataTable
        Dim Comando As System.Data.Common.DbCommand
        Dim Consulta As String = "SELECT a.codigo_banco,a.cuenta_banco,descripcion=CASE WHEN a.flag_pos='S' OR a.codigo_banco='000' THEN (a.descripcion+ ' ' +b.abreviado) ELSE (c.caja_banco + ' ' + b.abreviado + ' ' + a.descripcion) END,a.codigo_moneda,c.caja_banco, a.descripcion AS cuenta_banco_desc,b.moneda " & _
                                 "FROM m_cuentabanco a with (nolock) LEFT JOIN m_moneda b with (nolock) ON a.codigo_moneda=b.codigo_moneda LEFT JOIN m_cajabanco c with (nolock) ON a.codigo_banco=c.codigo_banco WHERE ISNULL(a.codigo_estado,'01')='01' AND a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' "
        ' Filtro follows the same rule as in Listar_Todos: a raw condition placed after "AND ".
        If Filtro <> "" Then Consulta = Consulta & "AND " & Filtro & " "

        ' Rows are ordered by bank, then account, then description, so indice follows that order
        ' and stays stable for identical data.
        Consulta = Consulta & "ORDER BY a.codigo_banco,a.cuenta_banco,(CASE WHEN a.flag_pos='S' OR a.codigo_banco='000' THEN (a.descripcion + ' '+b.abreviado) ELSE (c.caja_banco + ' ' + b.abreviado + ' ' + a.descripcion) END)"
        Dim BaseDatos As New SqlDatabase(General.Conexion)
        Comando = BaseDatos.GetSqlStringCommand(Consulta)
        Dim Dt As New DataTable
        Dim Columna As New DataColumn
        Dim index As Integer = 0
        Try
            Comando.CommandTimeout = 100000000
            Dt = BaseDatos.ExecuteDataSet(Comando).Tables(0)


            '//---->Actualizamos el resultado con el indice para poder obtenerlo luego
            Columna = New DataColumn
            ' The column is added after the fill because the query does not return it.
            ' AcceptChanges resets row states before the values are written.
            Columna.DataType = Type.GetType("System.Int32")
            Columna.ColumnName = "indice"
            Dt.Columns.Add(Columna)
            Dt.AcceptChanges()

            ' Example: three rows receive indice 1, 2 and 3. An empty result still gets the
            ' column, with no rows.
            For Each row As DataRow In Dt.Rows
                index = index + 1
                row("indice") = index

            Next
            ' Marking the rows Unchanged keeps the table from reporting the indice assignments as
            ' pending edits.
            Dt.AcceptChanges()

            Return Dt

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Lists links whose ledger account starts with 1041, excluding bank '000', for the plan
    ''' registered to the configured idempresa for the current year as the SQL Server clock reports
    ''' it. LLAVE joins codigo_banco and cuenta_banco with "-". idempresa is concatenated without
    ''' quotes, so the setting must be a valid numeric literal.
    ''' </summary>
    Public Shared Function ListarCuentaBanco() As DataTable
        Dim Comando As System.Data.Common.DbCommand
        ' Each subquery must return at most one row, or SQL Server raises an error. If none is
        ' registered for the year, comparing with NULL filters out every row and the table comes
        ' back empty.
        Dim Consulta As String = " SELECT " & _
                                 " B.CODIGO_BANCO+'-'+CUENTA_BANCO as LLAVE,B.CODIGO_BANCO,CUENTA_BANCO,C.DESCRIPCION,A.CUENTA,C.CODIGO_MONEDA " & _
                                 " FROM M_CUENTABANCO_CUENTA A WITH(NOLOCK)" & _
                                 " INNER JOIN M_CAJABANCO B  WITH(NOLOCK) ON A.CODIGO_BANCO = B.CODIGO_BANCO " & _
                                 " INNER JOIN PLAN_CONTABLE C  WITH(NOLOCK) ON A.CUENTA = C.CUENTA" & _
                                 " WHERE IDEMPRESA=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & _
                                 " AND A.CODIGO_BANCO<>'000' " & _
                                 "  AND A.IDPLANCONTABLE=(SELECT IDPLANCONTABLE FROM PLAN_CONTABLE_EMPRESA_ANIO WITH(NOLOCK) " & _
                                 " WHERE ANIO=YEAR(GETDATE()) AND IDEMPRESA=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & ")" & _
                                 " AND  C.IDPLANCONTABLE=(SELECT IDPLANCONTABLE FROM PLAN_CONTABLE_EMPRESA_ANIO " & _
                                 " WITH(NOLOCK) " & _
                                 " WHERE ANIO=YEAR(GETDATE()) AND IDEMPRESA=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & ") AND A.CUENTA LIKE '1041%' "

        Dim BaseDatos As New SqlDatabase(General.Conexion)
        Comando = BaseDatos.GetSqlStringCommand(Consulta)
        Dim Dt As New DataTable
        Dim Columna As New DataColumn
        Dim index As Integer = 0
        Try
            Comando.CommandTimeout = 100000000
            ' The DataTable, DataColumn and index created above are not used; the result is the
            ' first table from the query.
            Dt = BaseDatos.ExecuteDataSet(Comando).Tables(0)
            Return Dt

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Same listing, but LLAVE also appends the ledger account's currency code, as in
    ''' "codigo_banco-cuenta_banco-codigo_moneda". filtro is appended as is, with no "AND", so the
    ''' caller must start it with " AND " or with another valid clause.
    ''' </summary>
    Public Shared Function ListarCuentaBanco(filtro As String) As DataTable

        Dim Comando As System.Data.Common.DbCommand
        Dim Consulta As String = " SELECT " & _
                                 " B.CODIGO_BANCO+'-'+CUENTA_BANCO+'-'+c.CODIGO_MONEDA as LLAVE,B.CODIGO_BANCO,CUENTA_BANCO,C.DESCRIPCION,A.CUENTA,C.CODIGO_MONEDA " & _
                                 " FROM M_CUENTABANCO_CUENTA A WITH(NOLOCK)" & _
                                 " INNER JOIN M_CAJABANCO B  WITH(NOLOCK) ON A.CODIGO_BANCO = B.CODIGO_BANCO " & _
                                 " INNER JOIN PLAN_CONTABLE C  WITH(NOLOCK) ON A.CUENTA = C.CUENTA" & _
                                 " WHERE IDEMPRESA=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & _
                                 " AND A.CODIGO_BANCO<>'000' " & _
                                 "  AND A.IDPLANCONTABLE=(SELECT IDPLANCONTABLE FROM PLAN_CONTABLE_EMPRESA_ANIO WITH(NOLOCK) " & _
                                 " WHERE ANIO=YEAR(GETDATE()) AND IDEMPRESA=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & ")" & _
                                 " AND  C.IDPLANCONTABLE=(SELECT IDPLANCONTABLE FROM PLAN_CONTABLE_EMPRESA_ANIO " & _
                                 " WITH(NOLOCK) " & _
                                 " WHERE ANIO=YEAR(GETDATE()) AND IDEMPRESA=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & ") AND A.CUENTA LIKE '1041%' "
        ' An empty filtro leaves the base query unchanged.
        If filtro <> "" Then
            Consulta += filtro
        End If


        Dim BaseDatos As New SqlDatabase(General.Conexion)
        Comando = BaseDatos.GetSqlStringCommand(Consulta)
        Dim Dt As New DataTable
        Dim Columna As New DataColumn
        Dim index As Integer = 0
        Try
            Comando.CommandTimeout = 100000000
            Dt = BaseDatos.ExecuteDataSet(Comando).Tables(0)
            Return Dt

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads M_SUCURSALES_CUENTA_BANCO with the same LLAVE shape as the overload above. This query
    ''' has no idempresa condition. WHERE 1=1 lets filtro begin with " AND " like the other listing.
    ''' </summary>
    Public Shared Function ListarCuentaBancoSucursal(filtro As String) As DataTable

        Dim Comando As System.Data.Common.DbCommand

        Dim Consulta As String = " SELECT CODIGO_BANCO +'-'+CUENTA_BANCO+'-'+CODIGO_MONEDA as LLAVE, CODIGO_BANCO, CUENTA_BANCO, DESCRIPCION, CUENTA, CODIGO_MONEDA FROM M_SUCURSALES_CUENTA_BANCO WHERE 1=1 "

        If filtro <> "" Then
            Consulta += filtro
        End If

        Dim BaseDatos As New SqlDatabase(General.Conexion)
        Comando = BaseDatos.GetSqlStringCommand(Consulta)
        Dim Dt As New DataTable
        Dim Columna As New DataColumn
        Dim index As Integer = 0
        Try
            Comando.CommandTimeout = 100000000
            Dt = BaseDatos.ExecuteDataSet(Comando).Tables(0)
            Return Dt

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Every parameter is sent as DbType.String, and a Nothing value becomes "", so these
    ''' parameters never pass NULL. A column that should stay NULL therefore receives an empty
    ''' string.
    ''' </summary>
    Private Shared Sub Agregar_Parametro(ByVal BaseDatos As SqlDatabase, ByVal Comando As System.Data.Common.DbCommand, ByVal Nombre As String, ByVal Valor As String)
        BaseDatos.AddInParameter(Comando, Nombre, DbType.String, If(Valor, ""))
    End Sub
End Class
