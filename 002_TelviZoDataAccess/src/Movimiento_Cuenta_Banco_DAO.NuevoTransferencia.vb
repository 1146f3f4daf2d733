' Records a transfer between two bank accounts as one paired posting inside a transaction that the
' caller supplies. Each call creates an audit record for each side, gives each account its next
' movement number, inserts one header row per side into movimiento_cuenta_banco, and then inserts
' each side's detail lines into movimiento_cuenta_banco_detalle as one batched command. Every step
' runs on the same transaction and only runs if the step before it succeeded. The function returns
' False as soon as any step fails and True only after all of them succeed. It never commits or
' rolls back, so the caller must decide what happens to rows already written.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

Imports System.Configuration

Partial Public Class Movimiento_Cuenta_Banco_DAO


#Region "Movimiento_Cuenta_Banco"

#Region "Transferencias"
    ''' <summary>
    ''' BE_I is written first and BE_E second; the comments in the body call them the DEBE and HABER
    ''' movements. Codigo_Transferencia is stored on both header rows, which ties the pair together.
    ''' The BE objects are changed in place: each gets the IdAuditoria created for it. Every command
    ''' runs on the transaction argument, so the caller must pass an open transaction and commit or
    ''' roll it back after checking the result.
    ''' </summary>
    Public Shared Function Nuevo(ByVal Codigo_Transferencia As Integer, ByVal BE_I As Movimiento_Cuenta_Banco_BE, ByVal BE_E As Movimiento_Cuenta_Banco_BE, ByVal transaction As DbTransaction) As Boolean
        ' The SqlDatabase is only used to build commands and parameters. Every execution below
        ' passes the transaction, so the statements run on that transaction's connection.
        Dim db As New SqlDatabase(General.Conexion())
        ' The names do not match the contents. sqlcommandCantidad holds the BE_I sequence query
        ' and then the BE_I header insert, sqlcommand holds the same two steps for BE_E,
        ' sqlcommand_detalleCantidad holds the BE_I detail batch, and sqlcommand_detalle holds the
        ' BE_E detail batch.
        Dim sqlcommand, sqlcommandCantidad, sqlcommand_detalle, sqlcommand_detalleCantidad As DbCommand
        ' Secuencia and SecuenciaE are the movement numbers given to the BE_I and BE_E headers.
        ' Cantidad_Det and Cantidad_DetE count the detail lines of each side; they build the
        ' parameter suffixes and give the row count each batch must report.
        Dim Secuencia As Integer = 0
        Dim Cantidad_Det As Integer = 0
        Dim SecuenciaE As Integer = 0
        Dim Cantidad_DetE As Integer = 0
        ' sSQLCantidad and sSQL are each reused for a query and then an insert. sSQL_Detalle
        ' gathers the BE_I detail statements and sSQL_DetalleCantidad gathers the BE_E ones.
        Dim sSQL, sSQLCantidad, sSQL_Detalle, sSQL_DetalleCantidad As String
        Try
            '-------Auditoria
            BE_I.IdAuditoria = Auditoria_DAO.Nuevo("MOVIMIENTO_CUENTA_BANCO", transaction)
            ' Auditoria_DAO.Nuevo returning zero or less counts as failure. Control then skips
            ' every later step and reaches Return False, with nothing written to the bank tables.
            If BE_I.IdAuditoria > 0 Then
                ' The audit movement is logged with the fixed code 18 and the side's own
                ' Descripcion. The BE_E audit record is only created if this call returns True.
                If Auditoria_DAO.Nuevo_Movimientos(BE_I.IdAuditoria, 18, BE_I.Descripcion, transaction) = True Then
                    ' Each side gets its own audit record, so the two header rows carry different
                    ' idauditoria values even though they share one transfer code.
                    BE_E.IdAuditoria = Auditoria_DAO.Nuevo("MOVIMIENTO_CUENTA_BANCO", transaction)
                    If BE_E.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE_E.IdAuditoria, 18, BE_E.Descripcion, transaction) = True Then

                            '------------TRANSFERIR: Movimiento DEBE
                            sSQLCantidad = "SELECT TOP 1 movimiento FROM movimiento_cuenta_banco " _
                                                                & "WHERE idempresa=@idempresa AND codigo_banco=@codigo_banco AND " _
                                                                & "cuenta_banco=@cuenta_banco " _
                                                                & "ORDER BY movimiento DESC"
                            ' This query finds the highest movement number already used for the
                            ' BE_I bank and account within the configured company. The next header
                            ' gets that value plus one.
                            sqlcommandCantidad = db.GetSqlStringCommand(sSQLCantidad) ' CreateCommand
                            ' The timeout is set very large, so in practice these commands are not
                            ' cut off by the client timeout.
                            sqlcommandCantidad.CommandTimeout = 100000000
                            ' idempresa always comes from the idempresa app setting, never from
                            ' the business entities. All statements in this method are therefore
                            ' scoped to the one configured company.
                            db.AddInParameter(sqlcommandCantidad, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa") & "")
                            db.AddInParameter(sqlcommandCantidad, "@codigo_banco", DbType.String, BE_I.Codigo_Banco & "")
                            db.AddInParameter(sqlcommandCantidad, "@cuenta_banco", DbType.String, BE_I.Cuenta_Banco & "")
                            ' Running the query on the transaction means it also sees rows this
                            ' same transaction has already inserted but not yet committed.
                            Using dr1 As DbDataReader = db.ExecuteReader(sqlcommandCantidad, transaction)

                                ' Because of TOP 1 the loop reads at most one row. If the
                                ' account's last movement is 41, Secuencia becomes 42; an account
                                ' with no movements starts at 1.
                                If dr1.HasRows Then
                                    Do While dr1.Read
                                        ' The column value is added to 1 through late binding, so
                                        ' the stored value has to convert to a number for this
                                        ' line to work.
                                        Secuencia = dr1.Item("movimiento") + 1
                                    Loop
                                Else
                                    Secuencia = 1

                                End If
                                dr1.Close()
                            End Using
                            ' The command is disposed here because the same variable is assigned a
                            ' new insert command right after.
                            sqlcommandCantidad.Dispose()

                            sSQLCantidad = ""

                            '--------------
                            sSQLCantidad = "INSERT INTO movimiento_cuenta_banco " _
                          & "(" _
                          & "idempresa,codigo_banco,cuenta_banco,movimiento,fecha,ingreso_egreso,descripcion,tipo_cambio,importe,codigo_concepto_movimiento," _
                          & "codigo_documento,documento,flag_conciliado,flag_contabilizado,flag_inicial,automatico,codigo_moneda,tipo_persona,idpersona,idauditoria,codigo_transferencia," _
                          & "idproyecto," _
                          & "fecha_creacion,usuario_creacion,maquina_creacion" _
                          & ") " _
                          & "VALUES (" _
                          & "@idempresa," _
                          & "@codigo_banco,@cuenta_banco," _
                          & "@movimiento,@fecha,@ingreso_egreso,@descripcion," _
                          & "@tipo_cambio,@importe," _
                          & "@codigo_concepto_movimiento," _
                          & "@codigo_documento," _
                          & "@documento," _
                          & "'N','N','N'," _
                          & "@automatico,@codigo_moneda," _
                          & "@tipo_persona," _
                          & "@idpersona," _
                          & "@idauditoria,@codigo_transferencia," _
                          & "@idproyecto," _
                          & "@fecha_creacion,@usuario_creacion,@maquina_creacion" _
                          & ") "
                            ' The header insert for BE_I. flag_conciliado, flag_contabilizado and
                            ' flag_inicial are always written as the literal 'N', so every new
                            ' transfer row starts unreconciled, not posted to accounting and not
                            ' an opening entry.
                            sqlcommandCantidad = db.GetSqlStringCommand(sSQLCantidad) ' CreateCommand
                            sqlcommandCantidad.CommandTimeout = 100000000
                            db.AddInParameter(sqlcommandCantidad, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa") & "")
                            db.AddInParameter(sqlcommandCantidad, "@codigo_banco", DbType.String, BE_I.Codigo_Banco & "")
                            db.AddInParameter(sqlcommandCantidad, "@cuenta_banco", DbType.String, BE_I.Cuenta_Banco & "")
                            ' Every parameter is declared as DbType.String, including numbers and
                            ' dates. SQL Server converts the text to each column's type when the
                            ' statement runs.
                            db.AddInParameter(sqlcommandCantidad, "@movimiento", DbType.String, Secuencia & "")
                            ' The time part of BE_I.Fecha is dropped before the value is formatted
                            ' by Definiciones.MiFecha, so only the calendar date goes into fecha.
                            db.AddInParameter(sqlcommandCantidad, "@fecha", DbType.String, Definiciones.MiFecha(BE_I.Fecha.Date) & "")
                            db.AddInParameter(sqlcommandCantidad, "@ingreso_egreso", DbType.String, BE_I.Ingreso_Egreso & "")
                            db.AddInParameter(sqlcommandCantidad, "@descripcion", DbType.String, BE_I.Descripcion & "")
                            db.AddInParameter(sqlcommandCantidad, "@tipo_cambio", DbType.String, BE_I.Tipo_Cambio & "")
                            db.AddInParameter(sqlcommandCantidad, "@importe", DbType.String, BE_I.Importe & "")
                            db.AddInParameter(sqlcommandCantidad, "@codigo_concepto_movimiento", DbType.String, BE_I.Codigo_Concepto_Movimiento & "")
                            ' IIf evaluates both branches and returns Object. An empty
                            ' Codigo_Documento or Documento is sent as DBNull, so the column gets
                            ' NULL instead of an empty string.
                            db.AddInParameter(sqlcommandCantidad, "@codigo_documento", DbType.String, IIf(BE_I.Codigo_Documento = "", DBNull.Value, BE_I.Codigo_Documento))
                            db.AddInParameter(sqlcommandCantidad, "@documento", DbType.String, IIf(BE_I.Documento = "", DBNull.Value, BE_I.Documento))
                            db.AddInParameter(sqlcommandCantidad, "@automatico", DbType.String, BE_I.Automatico & "")
                            ' The currency code is sent with one space appended, unlike the other
                            ' text fields, which are appended with an empty string.
                            db.AddInParameter(sqlcommandCantidad, "@codigo_moneda", DbType.String, BE_I.Codigo_Moneda & " ")
                            ' Zero is the "not set" value for the numeric keys: Tipo_Persona,
                            ' IdPersona and IdProyecto equal to 0 are stored as NULL. Any other
                            ' value is sent as its text, for example 3 as "3".
                            db.AddInParameter(sqlcommandCantidad, "@tipo_persona", DbType.String, IIf(BE_I.Tipo_Persona = 0, DBNull.Value, BE_I.Tipo_Persona & ""))
                            db.AddInParameter(sqlcommandCantidad, "@idpersona", DbType.String, IIf(BE_I.IdPersona = 0, DBNull.Value, BE_I.IdPersona & ""))
                            ' This is the audit id set on BE_I by Auditoria_DAO.Nuevo above, which
                            ' is why the audit steps have to run before the header inserts.
                            db.AddInParameter(sqlcommandCantidad, "@idauditoria", DbType.String, BE_I.IdAuditoria & "")
                            ' The same Codigo_Transferencia is written on the BE_E row as well,
                            ' and it is the only column that links the two header rows.
                            db.AddInParameter(sqlcommandCantidad, "@codigo_transferencia", DbType.String, Codigo_Transferencia & "")
                            db.AddInParameter(sqlcommandCantidad, "@idproyecto", DbType.String, IIf(BE_I.IdProyecto = 0, DBNull.Value, BE_I.IdProyecto & ""))
                            ' fecha_creacion uses the current moment, not the movement date, so it
                            ' records when the row was written.
                            db.AddInParameter(sqlcommandCantidad, "@fecha_creacion", DbType.String, Definiciones.MiFecha(Now) & "")
                            ' The creating user and the machine name come from the app settings
                            ' and from Definiciones.Maquina, not from the business entity.
                            db.AddInParameter(sqlcommandCantidad, "@usuario_creacion", DbType.String, ConfigurationManager.AppSettings("usuario_id") & "")
                            db.AddInParameter(sqlcommandCantidad, "@maquina_creacion", DbType.String, Definiciones.Maquina() & "")
                            ' Exactly one affected row counts as success. Any other count skips
                            ' the rest and ends in Return False, with the BE_I header already
                            ' inserted in the caller's transaction.
                            If db.ExecuteNonQuery(sqlcommandCantidad, transaction) = 1 Then
                                '-----------
                                '------------TRANSFERIR: Movimiento HABER
                                sSQL = "SELECT TOP 1 movimiento FROM movimiento_cuenta_banco " _
                                                                & "WHERE idempresa=@idempresa AND codigo_banco=@codigo_banco AND " _
                                                                & "cuenta_banco=@cuenta_banco " _
                                                                & "ORDER BY movimiento DESC"
                                ' The same max-plus-one lookup, now for the BE_E bank and account.
                                ' It runs only after the BE_I header is inserted.
                                sqlcommand = db.GetSqlStringCommand(sSQL) ' CreateCommand
                                sqlcommand.CommandTimeout = 100000000
                                db.AddInParameter(sqlcommand, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa") & "")
                                db.AddInParameter(sqlcommand, "@codigo_banco", DbType.String, BE_E.Codigo_Banco & "")
                                db.AddInParameter(sqlcommand, "@cuenta_banco", DbType.String, BE_E.Cuenta_Banco & "")
                                ' If BE_I and BE_E name the same bank and account, this read sees
                                ' the BE_I row inserted just before on the same transaction.
                                ' SecuenciaE then comes out as Secuencia plus one, so the two rows
                                ' do not collide.
                                Using dr As DbDataReader = db.ExecuteReader(sqlcommand, transaction)

                                    If dr.HasRows Then
                                        Do While dr.Read
                                            SecuenciaE = dr.Item("movimiento") + 1
                                        Loop
                                    Else
                                        ' An account with no movements starts at 1, as on the BE_I
                                        ' side.
                                        SecuenciaE = 1

                                    End If
                                    dr.Close()
                                End Using
                                sqlcommand.Dispose()
                                sSQL = ""

                                '-------------
                                sSQL = "INSERT INTO movimiento_cuenta_banco " _
                              & "(" _
                              & "idempresa,codigo_banco,cuenta_banco,movimiento,fecha,ingreso_egreso,descripcion,tipo_cambio,importe,codigo_concepto_movimiento," _
                              & "codigo_documento,documento,flag_conciliado,flag_contabilizado,flag_inicial,automatico,codigo_moneda,tipo_persona,idpersona,idauditoria,codigo_transferencia," _
                              & "idproyecto," _
                              & "fecha_creacion,usuario_creacion,maquina_creacion" _
                              & ") " _
                              & "VALUES (" _
                              & "@idempresa," _
                              & "@codigo_banco,@cuenta_banco," _
                              & "@movimiento,@fecha,@ingreso_egreso,@descripcion," _
                              & "@tipo_cambio,@importe," _
                              & "@codigo_concepto_movimiento," _
                              & "@codigo_documento," _
                              & "@documento," _
                              & "'N','N','N'," _
                              & "@automatico,@codigo_moneda," _
                              & "@tipo_persona," _
                              & "@idpersona," _
                              & "@idauditoria,@codigo_transferencia," _
                              & "@idproyecto," _
                              & "@fecha_creacion,@usuario_creacion,@maquina_creacion" _
                              & ") "
                                ' The header insert for BE_E mirrors the BE_I insert field for
                                ' field. Only the source entity and the movement number SecuenciaE
                                ' differ.
                                sqlcommand = db.GetSqlStringCommand(sSQL) ' CreateCommand
                                sqlcommand.CommandTimeout = 100000000
                                db.AddInParameter(sqlcommand, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa") & "")
                                db.AddInParameter(sqlcommand, "@codigo_banco", DbType.String, BE_E.Codigo_Banco & "")
                                db.AddInParameter(sqlcommand, "@cuenta_banco", DbType.String, BE_E.Cuenta_Banco & "")
                                db.AddInParameter(sqlcommand, "@movimiento", DbType.String, SecuenciaE & "")
                                ' As on the BE_I side, only the date part of BE_E.Fecha is kept.
                                db.AddInParameter(sqlcommand, "@fecha", DbType.String, Definiciones.MiFecha(BE_E.Fecha.Date) & "")
                                db.AddInParameter(sqlcommand, "@ingreso_egreso", DbType.String, BE_E.Ingreso_Egreso & "")
                                db.AddInParameter(sqlcommand, "@descripcion", DbType.String, BE_E.Descripcion & "")
                                db.AddInParameter(sqlcommand, "@tipo_cambio", DbType.String, BE_E.Tipo_Cambio & "")
                                db.AddInParameter(sqlcommand, "@importe", DbType.String, BE_E.Importe & "")
                                db.AddInParameter(sqlcommand, "@codigo_concepto_movimiento", DbType.String, BE_E.Codigo_Concepto_Movimiento & "")
                                db.AddInParameter(sqlcommand, "@codigo_documento", DbType.String, IIf(BE_E.Codigo_Documento = "", DBNull.Value, BE_E.Codigo_Documento))
                                db.AddInParameter(sqlcommand, "@documento", DbType.String, IIf(BE_E.Documento = "", DBNull.Value, BE_E.Documento))
                                db.AddInParameter(sqlcommand, "@automatico", DbType.String, BE_E.Automatico & "")
                                db.AddInParameter(sqlcommand, "@codigo_moneda", DbType.String, BE_E.Codigo_Moneda & " ")
                                db.AddInParameter(sqlcommand, "@tipo_persona", DbType.String, IIf(BE_E.Tipo_Persona = 0, DBNull.Value, BE_E.Tipo_Persona & ""))
                                db.AddInParameter(sqlcommand, "@idpersona", DbType.String, IIf(BE_E.IdPersona = 0, DBNull.Value, BE_E.IdPersona & ""))
                                ' BE_E.IdAuditoria is the second audit record created at the
                                ' start, distinct from the one on the BE_I row.
                                db.AddInParameter(sqlcommand, "@idauditoria", DbType.String, BE_E.IdAuditoria & "")
                                ' Sharing this value with the BE_I row is what marks the two
                                ' inserts as one transfer.
                                db.AddInParameter(sqlcommand, "@codigo_transferencia", DbType.String, Codigo_Transferencia & "")
                                db.AddInParameter(sqlcommand, "@idproyecto", DbType.String, IIf(BE_E.IdProyecto = 0, DBNull.Value, BE_E.IdProyecto & ""))
                                db.AddInParameter(sqlcommand, "@fecha_creacion", DbType.String, Definiciones.MiFecha(Now) & "")
                                db.AddInParameter(sqlcommand, "@usuario_creacion", DbType.String, ConfigurationManager.AppSettings("usuario_id") & "")
                                db.AddInParameter(sqlcommand, "@maquina_creacion", DbType.String, Definiciones.Maquina() & "")
                                '-----------
                                ''----------------------Insertar Detalle DEBE
                                If db.ExecuteNonQuery(sqlcommand, transaction) = 1 Then
                                    '-------creditar
                                    sSQL_Detalle = ""
                                    ' sSQL_DetalleCantidad gathers the BE_E detail statements
                                    ' despite its name. The BE_I statements go into sSQL_Detalle.
                                    sSQL_DetalleCantidad = ""

                                    ' The command is created empty. Parameters are added while the
                                    ' loop builds the text, and CommandText is only set after both
                                    ' loops have finished.
                                    sqlcommand_detalleCantidad = db.DbProviderFactory.CreateCommand()
                                    ' The company, bank, account and movement parameters are added
                                    ' once and shared by every INSERT in the batch. This ties each
                                    ' BE_I detail line to the header just written under number
                                    ' Secuencia.
                                    db.AddInParameter(sqlcommand_detalleCantidad, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa") & "")
                                    db.AddInParameter(sqlcommand_detalleCantidad, "@codigo_banco", DbType.String, BE_I.Codigo_Banco & "")
                                    db.AddInParameter(sqlcommand_detalleCantidad, "@cuenta_banco", DbType.String, BE_I.Cuenta_Banco & "")
                                    db.AddInParameter(sqlcommand_detalleCantidad, "@movimiento", DbType.String, Secuencia & "")

                                    ' Each detail line adds one INSERT statement, and its own
                                    ' parameters carry the running counter as a suffix. With two
                                    ' lines the batch uses @secuencia1 and @secuencia2,
                                    ' Cantidad_Det ends at 2, and the batch must then report 2
                                    ' affected rows.
                                    For Each Be_I_Detalle As Movimiento_Cuenta_Banco_BE.DetalleBE In BE_I.Detalles
                                        Cantidad_Det = Cantidad_Det + 1
                                        sSQL_Detalle = sSQL_Detalle _
                         & "" _
                         & "INSERT INTO movimiento_cuenta_banco_detalle (" _
                         & "idempresa," _
                         & "codigo_banco,cuenta_banco," _
                         & "movimiento,secuencia," _
                         & "partida," _
                         & "codigo_concepto," _
                         & "cuenta," _
                         & "tipo_persona," _
                         & "idpersona," _
                         & "glosa,codigo_moneda," _
                         & "codigo_documento," _
                         & "documento," _
                         & "centro_costo," _
                         & "dh,importe," _
                         & "importe_soles,importe_dolares," _
                         & "fecha_emision,fecha_vence," _
                         & "analitico_contable," _
                         & "idanexo) " _
                         & "VALUES (" _
                         & "@idempresa," _
                         & "@codigo_banco,@cuenta_banco," _
                         & "@movimiento,@secuencia" & Cantidad_Det & "," _
                         & "@partida" & Cantidad_Det & "," _
                         & "@codigo_concepto" & Cantidad_Det & "," _
                         & "@cuenta" & Cantidad_Det & "," _
                         & "@tipo_persona" & Cantidad_Det & "," _
                         & "@idpersona" & Cantidad_Det & "," _
                         & "@glosa" & Cantidad_Det & ",@codigo_moneda" & Cantidad_Det & "," _
                         & "@codigo_documento" & Cantidad_Det & "," _
                         & "@documento" & Cantidad_Det & "," _
                         & "@centro_costo" & Cantidad_Det & "," _
                         & "@dh" & Cantidad_Det & ",@importe" & Cantidad_Det & "," _
                         & "@importe_soles" & Cantidad_Det & ",@importe_dolares" & Cantidad_Det & "," _
                         & "@fecha_emision" & Cantidad_Det & ",@fecha_vence" & Cantidad_Det & "," _
                         & "@analitico_contable" & Cantidad_Det & "," _
                         & "@idanexo" & Cantidad_Det & "); " _
                         & ""
                                        ' The detail line's secuencia is taken from the entity as
                                        ' given. Only the header movement number is computed here.
                                        db.AddInParameter(sqlcommand_detalleCantidad, "@secuencia" & Cantidad_Det, DbType.String, Be_I_Detalle.Secuencia & "")
                                        ' Empty text fields are stored as NULL, the same as in the
                                        ' header insert.
                                        db.AddInParameter(sqlcommand_detalleCantidad, "@partida" & Cantidad_Det, DbType.String, IIf(Be_I_Detalle.Partida = "", DBNull.Value, Be_I_Detalle.Partida))
                                        ' A zero Codigo_Concepto, Tipo_Persona, IdPersona or
                                        ' IdAnexo on a detail line is stored as NULL.
                                        db.AddInParameter(sqlcommand_detalleCantidad, "@codigo_concepto" & Cantidad_Det, DbType.String, IIf(Be_I_Detalle.Codigo_Concepto = 0, DBNull.Value, Be_I_Detalle.Codigo_Concepto & ""))
                                        db.AddInParameter(sqlcommand_detalleCantidad, "@cuenta" & Cantidad_Det, DbType.String, IIf(Be_I_Detalle.Cuenta = "", DBNull.Value, Be_I_Detalle.Cuenta))
                                        db.AddInParameter(sqlcommand_detalleCantidad, "@tipo_persona" & Cantidad_Det, DbType.String, IIf(Be_I_Detalle.Tipo_Persona = 0, DBNull.Value, Be_I_Detalle.Tipo_Persona & ""))
                                        db.AddInParameter(sqlcommand_detalleCantidad, "@idpersona" & Cantidad_Det, DbType.String, IIf(Be_I_Detalle.IdPersona = 0, DBNull.Value, Be_I_Detalle.IdPersona & ""))
                                        ' Glosa is sent as text even when empty, so an empty glosa
                                        ' is stored as an empty string, not NULL.
                                        db.AddInParameter(sqlcommand_detalleCantidad, "@glosa" & Cantidad_Det, DbType.String, Be_I_Detalle.Glosa & "")
                                        db.AddInParameter(sqlcommand_detalleCantidad, "@codigo_moneda" & Cantidad_Det, DbType.String, Be_I_Detalle.Codigo_Moneda & "")
                                        db.AddInParameter(sqlcommand_detalleCantidad, "@codigo_documento" & Cantidad_Det, DbType.String, IIf(Be_I_Detalle.Codigo_Documento = "", DBNull.Value, Be_I_Detalle.Codigo_Documento))
                                        db.AddInParameter(sqlcommand_detalleCantidad, "@documento" & Cantidad_Det, DbType.String, IIf(Be_I_Detalle.Documento = "", DBNull.Value, Be_I_Detalle.Documento))
                                        db.AddInParameter(sqlcommand_detalleCantidad, "@centro_costo" & Cantidad_Det, DbType.String, IIf(Be_I_Detalle.Centro_Costo = "", DBNull.Value, Be_I_Detalle.Centro_Costo))
                                        ' DH, Importe and the soles and dollar amounts are sent as
                                        ' the text of their values, and SQL Server converts them
                                        ' to the column types.
                                        db.AddInParameter(sqlcommand_detalleCantidad, "@dh" & Cantidad_Det, DbType.String, Be_I_Detalle.DH & "")
                                        db.AddInParameter(sqlcommand_detalleCantidad, "@importe" & Cantidad_Det, DbType.String, Be_I_Detalle.Importe & "")
                                        db.AddInParameter(sqlcommand_detalleCantidad, "@importe_soles" & Cantidad_Det, DbType.String, Be_I_Detalle.Importe_Soles & "")
                                        db.AddInParameter(sqlcommand_detalleCantidad, "@importe_dolares" & Cantidad_Det, DbType.String, Be_I_Detalle.Importe_Dolares & "")
                                        ' Both detail dates lose their time part before
                                        ' formatting, the same as the header fecha.
                                        db.AddInParameter(sqlcommand_detalleCantidad, "@fecha_emision" & Cantidad_Det, DbType.String, Definiciones.MiFecha(Be_I_Detalle.Fecha_Emision.Date) & "")
                                        db.AddInParameter(sqlcommand_detalleCantidad, "@fecha_vence" & Cantidad_Det, DbType.String, Definiciones.MiFecha(Be_I_Detalle.Fecha_Vence.Date) & "")
                                        db.AddInParameter(sqlcommand_detalleCantidad, "@analitico_contable" & Cantidad_Det, DbType.String, Be_I_Detalle.Analitico_Contable & "")
                                        ' This is the last parameter for one BE_I line. The loop
                                        ' adds 19 numbered parameters per line on top of the 4
                                        ' shared ones.
                                        db.AddInParameter(sqlcommand_detalleCantidad, "@idanexo" & Cantidad_Det, DbType.String, IIf(Be_I_Detalle.IdAnexo = 0, DBNull.Value, Be_I_Detalle.IdAnexo & ""))


                                    Next


                                    '-------debitar
                                    sqlcommand_detalle = db.DbProviderFactory.CreateCommand()
                                    ' The BE_E batch gets its own shared parameters, pointing at
                                    ' the BE_E bank, account and movement number SecuenciaE. That
                                    ' lets the numbered parameter names repeat between the two
                                    ' batches without clashing.
                                    db.AddInParameter(sqlcommand_detalle, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa") & "")
                                    db.AddInParameter(sqlcommand_detalle, "@codigo_banco", DbType.String, BE_E.Codigo_Banco & "")
                                    db.AddInParameter(sqlcommand_detalle, "@cuenta_banco", DbType.String, BE_E.Cuenta_Banco & "")
                                    ' SecuenciaE was taken after the BE_I header was inserted, so
                                    ' it also accounts for that row when both sides use the same
                                    ' account.
                                    db.AddInParameter(sqlcommand_detalle, "@movimiento", DbType.String, SecuenciaE & "")

                                    ' This loop builds the BE_E batch in the same way.
                                    ' Cantidad_DetE starts at 0 and counts only BE_E lines.
                                    For Each Be_E_Detalle As Movimiento_Cuenta_Banco_BE.DetalleBE In BE_E.Detalles
                                        Cantidad_DetE = Cantidad_DetE + 1
                                        sSQL_DetalleCantidad = sSQL_DetalleCantidad _
                         & "" _
                         & "INSERT INTO movimiento_cuenta_banco_detalle (" _
                         & "idempresa," _
                         & "codigo_banco,cuenta_banco," _
                         & "movimiento,secuencia," _
                         & "partida," _
                         & "codigo_concepto," _
                         & "cuenta," _
                         & "tipo_persona," _
                         & "idpersona," _
                         & "glosa,codigo_moneda," _
                         & "codigo_documento," _
                         & "documento," _
                         & "centro_costo," _
                         & "dh,importe," _
                         & "importe_soles,importe_dolares," _
                         & "fecha_emision,fecha_vence," _
                         & "analitico_contable," _
                         & "idanexo) " _
                         & "VALUES (" _
                         & "@idempresa," _
                         & "@codigo_banco,@cuenta_banco," _
                         & "@movimiento,@secuencia" & Cantidad_DetE & "," _
                         & "@partida" & Cantidad_DetE & "," _
                         & "@codigo_concepto" & Cantidad_DetE & "," _
                         & "@cuenta" & Cantidad_DetE & "," _
                         & "@tipo_persona" & Cantidad_DetE & "," _
                         & "@idpersona" & Cantidad_DetE & "," _
                         & "@glosa" & Cantidad_DetE & ",@codigo_moneda" & Cantidad_DetE & "," _
                         & "@codigo_documento" & Cantidad_DetE & "," _
                         & "@documento" & Cantidad_DetE & "," _
                         & "@centro_costo" & Cantidad_DetE & "," _
                         & "@dh" & Cantidad_DetE & ",@importe" & Cantidad_DetE & "," _
                         & "@importe_soles" & Cantidad_DetE & ",@importe_dolares" & Cantidad_DetE & "," _
                         & "@fecha_emision" & Cantidad_DetE & ",@fecha_vence" & Cantidad_DetE & "," _
                         & "@analitico_contable" & Cantidad_DetE & "," _
                         & "@idanexo" & Cantidad_DetE & "); " _
                         & ""
                                        ' The parameters go into sqlcommand_detalle, which holds
                                        ' the BE_E batch; the BE_I batch lives in
                                        ' sqlcommand_detalleCantidad.
                                        db.AddInParameter(sqlcommand_detalle, "@secuencia" & Cantidad_DetE, DbType.String, Be_E_Detalle.Secuencia & "")
                                        db.AddInParameter(sqlcommand_detalle, "@partida" & Cantidad_DetE, DbType.String, IIf(Be_E_Detalle.Partida = "", DBNull.Value, Be_E_Detalle.Partida))
                                        db.AddInParameter(sqlcommand_detalle, "@codigo_concepto" & Cantidad_DetE, DbType.String, IIf(Be_E_Detalle.Codigo_Concepto = 0, DBNull.Value, Be_E_Detalle.Codigo_Concepto & ""))
                                        db.AddInParameter(sqlcommand_detalle, "@cuenta" & Cantidad_DetE, DbType.String, IIf(Be_E_Detalle.Cuenta = "", DBNull.Value, Be_E_Detalle.Cuenta))
                                        db.AddInParameter(sqlcommand_detalle, "@tipo_persona" & Cantidad_DetE, DbType.String, IIf(Be_E_Detalle.Tipo_Persona = 0, DBNull.Value, Be_E_Detalle.Tipo_Persona & ""))
                                        db.AddInParameter(sqlcommand_detalle, "@idpersona" & Cantidad_DetE, DbType.String, IIf(Be_E_Detalle.IdPersona = 0, DBNull.Value, Be_E_Detalle.IdPersona & ""))
                                        db.AddInParameter(sqlcommand_detalle, "@glosa" & Cantidad_DetE, DbType.String, Be_E_Detalle.Glosa & "")
                                        db.AddInParameter(sqlcommand_detalle, "@codigo_moneda" & Cantidad_DetE, DbType.String, Be_E_Detalle.Codigo_Moneda & "")
                                        db.AddInParameter(sqlcommand_detalle, "@codigo_documento" & Cantidad_DetE, DbType.String, IIf(Be_E_Detalle.Codigo_Documento = "", DBNull.Value, Be_E_Detalle.Codigo_Documento))
                                        db.AddInParameter(sqlcommand_detalle, "@documento" & Cantidad_DetE, DbType.String, IIf(Be_E_Detalle.Documento = "", DBNull.Value, Be_E_Detalle.Documento))
                                        ' Centro_Costo, like the other optional text fields,
                                        ' becomes NULL when it is an empty string.
                                        db.AddInParameter(sqlcommand_detalle, "@centro_costo" & Cantidad_DetE, DbType.String, IIf(Be_E_Detalle.Centro_Costo = "", DBNull.Value, Be_E_Detalle.Centro_Costo))
                                        db.AddInParameter(sqlcommand_detalle, "@dh" & Cantidad_DetE, DbType.String, Be_E_Detalle.DH & "")
                                        db.AddInParameter(sqlcommand_detalle, "@importe" & Cantidad_DetE, DbType.String, Be_E_Detalle.Importe & "")
                                        db.AddInParameter(sqlcommand_detalle, "@importe_soles" & Cantidad_DetE, DbType.String, Be_E_Detalle.Importe_Soles & "")
                                        db.AddInParameter(sqlcommand_detalle, "@importe_dolares" & Cantidad_DetE, DbType.String, Be_E_Detalle.Importe_Dolares & "")
                                        ' The date fields are formatted the same way as on the
                                        ' BE_I side, by Definiciones.MiFecha after taking the date
                                        ' part.
                                        db.AddInParameter(sqlcommand_detalle, "@fecha_emision" & Cantidad_DetE, DbType.String, Definiciones.MiFecha(Be_E_Detalle.Fecha_Emision.Date) & "")
                                        db.AddInParameter(sqlcommand_detalle, "@fecha_vence" & Cantidad_DetE, DbType.String, Definiciones.MiFecha(Be_E_Detalle.Fecha_Vence.Date) & "")
                                        db.AddInParameter(sqlcommand_detalle, "@analitico_contable" & Cantidad_DetE, DbType.String, Be_E_Detalle.Analitico_Contable & "")
                                        ' This is the last parameter for one BE_E line. The
                                        ' parameter suffix matches the statement suffix built in
                                        ' the same iteration.
                                        db.AddInParameter(sqlcommand_detalle, "@idanexo" & Cantidad_DetE, DbType.String, IIf(Be_E_Detalle.IdAnexo = 0, DBNull.Value, Be_E_Detalle.IdAnexo & ""))
                                    Next

                                    ' The gathered BE_I statements run as one round trip.
                                    ' ExecuteNonQuery reports the total rows affected by all of
                                    ' the INSERTs together.
                                    sqlcommand_detalleCantidad.CommandText = sSQL_Detalle ' CreateCommand
                                    sqlcommand_detalleCantidad.CommandTimeout = 100000000
                                    ' The total must equal the number of BE_I lines. For example,
                                    ' three lines must report 3; a different count skips the BE_E
                                    ' batch and returns False.
                                    If db.ExecuteNonQuery(sqlcommand_detalleCantidad, transaction) = Cantidad_Det Then
                                        ' The BE_E batch runs only after the BE_I batch has
                                        ' reported its full count.
                                        sqlcommand_detalle.CommandText = sSQL_DetalleCantidad ' CreateCommand
                                        sqlcommand_detalle.CommandTimeout = 100000000

                                        ' The BE_E count is checked against Cantidad_DetE in the
                                        ' same way.
                                        If db.ExecuteNonQuery(sqlcommand_detalle, transaction) = Cantidad_DetE Then
                                            ' The only path to True: two audit records, two
                                            ' headers and both detail batches all written on the
                                            ' caller's transaction.
                                            Return True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' Any step that reports failure falls through to here. Rows written before that step
            ' stay in the caller's transaction until the caller commits or rolls it back.
            Return False
        Catch ex As Exception
            ' Exceptions from any step are thrown again as a plain Exception that carries only the
            ' original message text. The original exception type and inner details do not reach
            ' the caller.
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region

#End Region


End Class
