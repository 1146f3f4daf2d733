' Stores bank-to-bank transfers in transferencia_banco, always scoped to the company id read from
' the application settings, and keeps each transfer's voucher, audit trail and bank-account
' movements in step with it. Listar_Todos and Obtener only read. Nuevo, Actualiza, Elimina,
' Contabiliza and Cambio_Periodo each open their own connection and transaction, and pass that
' transaction to the audit, voucher and movement DAOs so that every write commits or rolls back
' together. Each write method chains its steps as nested checks: a step that returns 0 or False
' drops through to a rollback and a 0 or False result. An exception rolls back and is rethrown as
' a new Exception that carries only the original message.
Imports Microsoft.VisualBasic
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports Utilitarios.Varios

Imports TelviZo.BusinessEntities
Imports Utilitarios.MiDAC
Imports Utilitarios.MiSesion
Imports SPM.Librerias


''' <summary>
''' Holds no state: every member is Shared and builds its own SqlDatabase from the connection string
''' in General.Conexion, so calls do not share connections or transactions with each other.
''' </summary>
Public Class Transferencia_Banco_DAO

    ''' <summary>
    ''' Returns the company's transfers as a table for display, with origin and destination labels,
    ''' the voucher number and a comprobante string. A value of 0 or less for Anio or Mes skips that
    ''' filter, so Listar_Todos(0, 0) returns every transfer of the company.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Anio As Integer, ByVal Mes As Integer) As DataTable
        Dim db As SqlDatabase
        Dim dbcmd As Common.DbCommand
        Dim ssql As String
        ' Every join is a LEFT JOIN, so transfers whose bank, account, currency or voucher rows
        ' are missing are still listed. A transfer with no voucher gets idvoucher 0, voucher
        ' '0000' and comprobante '00-000-0000' from the ISNULL defaults. The labels are built with
        ' +, so under SQL Server's default settings one NULL part makes the whole label NULL.
        ssql = "SELECT a.codigo_transferencia,a.fecha,a.tipo_cambio,(b.caja_banco + ' ' + d.abreviado + ' ' + c.descripcion) AS origen,(e.caja_banco + ' ' + g.abreviado + ' ' + f.descripcion) AS destino,ISNULL(a.idauditoria, 0) As idauditoria,importe,importe_destino,ISNULL(a.idvoucher,0) AS idvoucher,ISNULL(dbo.FormatNum(h.voucher,'0000'),'0000') AS voucher,(ISNULL(dbo.FormatNum(h.mes,'00'),'00')+'-'+ISNULL(h.codigo_libro,'000')+'-'+ISNULL(dbo.FormatNum(h.voucher,'0000'),'0000')) AS comprobante,ISNULL(h.idauditoria,0) AS idauditoria_vou,a.glosa " & _
            "FROM transferencia_banco a LEFT JOIN m_cajabanco b ON a.codigo_banco_origen=b.codigo_banco " & _
            "LEFT JOIN m_cuentabanco c ON a.idempresa=c.idempresa AND a.codigo_banco_origen=c.codigo_banco AND a.cuenta_banco_origen=c.cuenta_banco " & _
            "LEFT JOIN m_moneda d ON c.codigo_moneda=d.codigo_moneda " & _
            "LEFT JOIN m_cajabanco e ON a.codigo_banco_destino=e.codigo_banco " & _
            "LEFT JOIN m_cuentabanco f ON a.idempresa=f.idempresa AND a.codigo_banco_destino=f.codigo_banco AND a.cuenta_banco_destino=f.cuenta_banco " & _
            "LEFT JOIN m_moneda g ON f.codigo_moneda=g.codigo_moneda " & _
            "LEFT JOIN cabecera_voucher h ON a.idvoucher=h.idvoucher " & _
            "WHERE a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
        ' The filters use YEAR() and MONTH() on fecha and are independent of each other; for
        ' example, Mes 3 with Anio 0 returns March transfers from every year.
        If Anio > 0 Then
            ssql = ssql & "AND YEAR(a.fecha)='" & Anio & "' "
        End If
        If Mes > 0 Then
            ssql = ssql & "AND MONTH(a.fecha)='" & Mes & "' "
        End If
        ' Sorting uses the formatted voucher text, so transfers without a voucher sort first as
        ' '0000'.
        ssql = ssql & "ORDER BY ISNULL(dbo.FormatNum(h.voucher,'0000'),'0000')"

        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        dbcmd = db.GetSqlStringCommand(ssql)
        Try
            ' CommandTimeout is in seconds, so this value in effect removes the time limit for the
            ' query.
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbcmd).Tables(0)
        Catch ex As Exception
            ' Only the message is carried into the new exception, so callers do not see the
            ' original exception type or stack trace.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a transfer and returns its new code, or 0 if any step fails. Inside one transaction
    ''' it ensures an audit header exists, records audit movement 1 with the glosa, reserves the
    ''' next transfer code and creates the voucher. It then inserts the row and writes the two
    ''' account movements. BE.IdAuditoria is written back onto the caller's object when a header is
    ''' created.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Transferencia_Banco_BE, ByVal BE_Mov_Cta_Bco_I As Movimiento_Cuenta_Banco_BE, ByVal BE_Mov_Cta_Bco_E As Movimiento_Cuenta_Banco_BE, ByVal Be_Vou As Voucher_BE) As Integer
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbcmd As Common.DbCommand
        Dim Codigo_Transferencia As Integer = 0
        Dim IdVoucher As Integer = 0
        Dim ssql As String
        Dim Result As Boolean
        Try
            Using dbConn As Common.DbConnection = db.CreateConnection()
                dbConn.Open()
                Using trans As Common.DbTransaction = dbConn.BeginTransaction()
                    Try
                        ' A transfer that already carries an audit header reuses it; only an id of
                        ' 0 causes a new header to be created under the same transaction.
                        If BE.IdAuditoria = 0 Then
                            BE.IdAuditoria = Auditoria_DAO.Nuevo("TRANSFERENCIA_BANCO", trans)
                        End If
                        If BE.IdAuditoria > 0 Then
                            Result = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Glosa, trans)
                            If Result Then
                                ' UPDLOCK with HOLDLOCK keeps the lock on the read until this
                                ' transaction ends. A concurrent Nuevo for the same company
                                ' therefore waits here and cannot read the same maximum. For
                                ' example, a highest code of 41 yields 42, and a company with no
                                ' transfers yields 1.
                                ssql = "SELECT TOP 1 codigo_transferencia FROM transferencia_banco WITH (UPDLOCK, HOLDLOCK) WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' ORDER BY codigo_transferencia DESC"
                                dbcmd = db.GetSqlStringCommand(ssql)
                                dbcmd.CommandTimeout = 100000000
                                Using dr As Common.DbDataReader = db.ExecuteReader(dbcmd, trans)
                                    If dr.HasRows Then
                                        ' TOP 1 returns at most one row, so this loop runs once
                                        ' and takes the current highest code plus one.
                                        Do While dr.Read
                                            Codigo_Transferencia = dr("codigo_transferencia") + 1
                                        Loop
                                    Else
                                        Codigo_Transferencia = 1
                                    End If
                                    dr.Close()
                                End Using
                                ' The voucher is created before the insert because the insert
                                ' stores its id. The new transfer code is passed to it, and a
                                ' returned id of 0 falls through to the rollback.
                                IdVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, 0, "", "", 0, 0, 0, 0, Codigo_Transferencia, 0, 0, False, trans)
                                If IdVoucher > 0 Then
                                    ' Releases the SELECT command before the variable is reused
                                    ' for the INSERT.
                                    dbcmd.Dispose()
                                    ssql = ""
                                    ' The row starts with flag_contabilizado 'N'. An empty
                                    ' Codigo_Documento or Documento inserts a NULL literal instead
                                    ' of the parameter. The parameters are still added below even
                                    ' when the SQL does not reference them. Dates are formatted
                                    ' through MiFecha, and creation user and machine come from the
                                    ' settings and Maquina().
                                    ssql = "INSERT INTO " & _
                                    "transferencia_banco " & _
                                    "(idempresa,codigo_transferencia,fecha,tipo_cambio,glosa,flag_contabilizado,codigo_banco_origen,cuenta_banco_origen,codigo_banco_destino,cuenta_banco_destino,codigo_documento,documento,codigo_moneda,codigo_moneda_destino,importe,importe_destino,idauditoria,idvoucher,fecha_creacion,usuario_creacion,maquina_creacion) " & _
                                    "VALUES " & _
                                    "('" & ConfigurationManager.AppSettings("idempresa") & "','" & Codigo_Transferencia & "','" & MiFecha(BE.Fecha.Date) & "','" & BE.Tipo_Cambio & "',@glosa,'N',@codigo_banco_origen,@cuenta_banco_origen,@codigo_banco_destino,@cuenta_banco_destino," & _
                                    "" & IIf(BE.Codigo_Documento = "", "NULL", "@codigo_documento") & "," & _
                                    "" & IIf(BE.Documento = "", "NULL", "@documento") & "," & _
                                    "@codigo_moneda,@codigo_moneda_destino," & _
                                    "'" & BE.Importe & " ','" & BE.Importe_Destino & " '," & _
                                    "'" & BE.IdAuditoria & "','" & IdVoucher & "'," & _
                                    "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "') "
                                    dbcmd = db.GetSqlStringCommand(ssql)
                                    ' If(x, "") turns a Nothing property into an empty string, so
                                    ' no parameter is ever given a null value.
                                    db.AddInParameter(dbcmd, "@glosa", DbType.String, If(BE.Glosa, ""))
                                    db.AddInParameter(dbcmd, "@codigo_documento", DbType.String, If(BE.Codigo_Documento, ""))
                                    db.AddInParameter(dbcmd, "@documento", DbType.String, If(BE.Documento, ""))
                                    db.AddInParameter(dbcmd, "@codigo_banco_origen", DbType.String, If(BE.Codigo_Banco_Origen, ""))
                                    db.AddInParameter(dbcmd, "@cuenta_banco_origen", DbType.String, If(BE.Cuenta_Banco_Origen, ""))
                                    db.AddInParameter(dbcmd, "@codigo_banco_destino", DbType.String, If(BE.Codigo_Banco_Destino, ""))
                                    db.AddInParameter(dbcmd, "@cuenta_banco_destino", DbType.String, If(BE.Cuenta_Banco_Destino, ""))
                                    ' Both currency codes are sent with a trailing space appended.
                                    ' Actualiza sends the same fields without that space.
                                    db.AddInParameter(dbcmd, "@codigo_moneda", DbType.String, If(BE.Codigo_Moneda, "") & " ")
                                    db.AddInParameter(dbcmd, "@codigo_moneda_destino", DbType.String, If(BE.Codigo_Moneda_Destino, "") & " ")
                                    dbcmd.CommandTimeout = 100000000

                                    ' The movements are written only when exactly one row was
                                    ' inserted. They are tied to the new transfer code and built
                                    ' from the two movement entities passed in.
                                    If db.ExecuteNonQuery(dbcmd, trans) = 1 Then
                                        Result = Movimiento_Cuenta_Banco_DAO.Nuevo(Codigo_Transferencia, BE_Mov_Cta_Bco_I, BE_Mov_Cta_Bco_E, trans)
                                        If Result Then
                                            ' This is the only commit point; every earlier failure
                                            ' reaches the rollback below.
                                            trans.Commit()
                                            Return Codigo_Transferencia
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' Reached when the audit, audit-movement, voucher, insert or movement step
                        ' returned 0 or False, so nothing from this call is kept.
                        trans.Rollback()
                        Return 0
                    Catch ex As Exception
                        ' Rolls back explicitly before rethrowing; the outer Catch then wraps the
                        ' message a second time.
                        trans.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one transfer by code within the configured company and never returns Nothing. If no
    ''' row matches, it returns a new entity whose Codigo_Transferencia is 0, so callers test that
    ''' field to detect "not found". NULL columns map to 0, an empty string, or the default Date
    ''' value for fecha.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Transferencia As Integer) As Transferencia_Banco_BE
        Dim db As SqlDatabase
        Dim dbcmd As Common.DbCommand
        Dim ssql As String
        ssql = "SELECT codigo_transferencia,fecha,tipo_cambio,codigo_banco_origen,cuenta_banco_origen,codigo_banco_destino,cuenta_banco_destino,glosa,codigo_documento,documento,importe,idauditoria,idvoucher, " & _
        "codigo_moneda,codigo_moneda_destino,importe_destino " & _
        "FROM transferencia_banco " & _
        "WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND codigo_transferencia='" & Codigo_Transferencia & "' "
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        dbcmd = db.GetSqlStringCommand(ssql)
        Dim BE As New Transferencia_Banco_BE
        Try
            dbcmd.CommandTimeout = 100000000
            Using dr As Common.DbDataReader = db.ExecuteReader(dbcmd)
                If dr.HasRows = True Then
                    Do While dr.Read
                        ' IIf evaluates both branches, which is harmless here because reading a
                        ' DBNull column does not throw; the Object result is converted implicitly
                        ' to each property's type.
                        BE.Codigo_Transferencia = IIf(IsDBNull(dr("codigo_transferencia")), 0, dr("codigo_transferencia"))
                        BE.Fecha = IIf(IsDBNull(dr("fecha")), Nothing, dr("fecha"))
                        BE.Tipo_Cambio = IIf(IsDBNull(dr("tipo_cambio")), 0.00, dr("tipo_cambio"))
                        BE.Codigo_Banco_Origen = IIf(IsDBNull(dr("codigo_banco_origen")), "", dr("codigo_banco_origen"))
                        BE.Cuenta_Banco_Origen = IIf(IsDBNull(dr("cuenta_banco_origen")), "", dr("cuenta_banco_origen"))
                        BE.Codigo_Banco_Destino = IIf(IsDBNull(dr("codigo_banco_destino")), "", dr("codigo_banco_destino"))
                        BE.Cuenta_Banco_Destino = IIf(IsDBNull(dr("cuenta_banco_destino")), "", dr("cuenta_banco_destino"))
                        BE.Glosa = IIf(IsDBNull(dr("glosa")), "", dr("glosa"))
                        BE.Codigo_Documento = IIf(IsDBNull(dr("codigo_documento")), "", dr("codigo_documento"))
                        BE.Documento = IIf(IsDBNull(dr("documento")), "", dr("documento"))
                        BE.Importe = IIf(IsDBNull(dr("importe")), 0.00, dr("importe"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        BE.IdVoucher = IIf(IsDBNull(dr("idvoucher")), 0, dr("idvoucher"))
                        BE.Codigo_Moneda = IIf(IsDBNull(dr("codigo_moneda")), "", dr("codigo_moneda"))
                        BE.Codigo_Moneda_Destino = IIf(IsDBNull(dr("codigo_moneda_destino")), "", dr("codigo_moneda_destino"))
                        BE.Importe_Destino = IIf(IsDBNull(dr("importe_destino")), 0.00, dr("importe_destino"))
                    Loop
                    ' If more than one row matched, the values from the last row read are the ones
                    ' returned.
                    Return BE
                Else
                    BE.Codigo_Transferencia = 0
                    Return BE
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites an existing transfer and returns True only after commit. The order is: ensure the
    ''' audit header, record audit movement 2, update or create the voucher, update the row, reverse
    ''' the current account movements and write the new pair. BE.IdAuditoria and BE.IdVoucher are
    ''' overwritten on the caller's object along the way.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Transferencia_Banco_BE, ByVal BE_Mov_Cta_Bco_I As Movimiento_Cuenta_Banco_BE, ByVal BE_Mov_Cta_Bco_E As Movimiento_Cuenta_Banco_BE, ByVal Be_Vou As Voucher_BE) As Boolean
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim ssql As String
        Dim dbcmd As Common.DbCommand
        Dim Result As Boolean
        Try
            Using dbConn As Common.DbConnection = db.CreateConnection()
                dbConn.Open()
                Using trans As Common.DbTransaction = dbConn.BeginTransaction()
                    Try
                        If BE.IdAuditoria = 0 Then
                            BE.IdAuditoria = Auditoria_DAO.Nuevo("TRANSFERENCIA_BANCO", trans)
                        End If
                        If BE.IdAuditoria > 0 Then
                            Result = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Glosa, trans)
                            If Result Then
                                ' An existing voucher id means the voucher is updated in place.
                                ' Otherwise a new voucher is created and linked to this transfer
                                ' code. Either way the returned value replaces BE.IdVoucher, so it
                                ' must be a positive id for the update to go ahead.
                                If BE.IdVoucher > 0 Then
                                    BE.IdVoucher = Voucher_DAO.Actualiza(Be_Vou, trans)
                                Else
                                    BE.IdVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, 0, "", "", 0, 0, 0, 0, BE.Codigo_Transferencia, 0, 0, False, trans)
                                End If
                                If BE.IdVoucher > 0 Then
                                    ' The UPDATE writes idauditoria and idvoucher back because
                                    ' either may have been created earlier in this same
                                    ' transaction.
                                    ssql = "UPDATE transferencia_banco SET " & _
                                    "fecha='" & MiFecha(BE.Fecha.Date) & "'," & _
                                    "glosa=@glosa," & _
                                    "tipo_cambio='" & BE.Tipo_Cambio & "'," & _
                                    "codigo_banco_origen=@codigo_banco_origen," & _
                                    "cuenta_banco_origen=@cuenta_banco_origen," & _
                                    "codigo_banco_destino=@codigo_banco_destino," & _
                                    "cuenta_banco_destino=@cuenta_banco_destino," & _
                                    "codigo_documento=" & IIf(BE.Codigo_Documento = "", "NULL", "@codigo_documento") & "," & _
                                    "documento=" & IIf(BE.Documento = "", "NULL", "@documento") & "," & _
                                    "codigo_moneda=@codigo_moneda," & _
                                    "codigo_moneda_destino=@codigo_moneda_destino," & _
                                    "importe='" & BE.Importe & "'," & _
                                    "importe_destino='" & BE.Importe_Destino & "'," & _
                                    "fecha_actualizacion='" & MiFecha(Now) & "'," & _
                                    "usuario_actualizacion='" & ConfigurationManager.AppSettings("usuario_id") & "'," & _
                                    "maquina_actualizacion='" & Maquina() & "'," & _
                                    "idauditoria='" & BE.IdAuditoria & "'," & _
                                    "idvoucher='" & BE.IdVoucher & "' " & _
                                    "WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND " & _
                                    "codigo_transferencia='" & BE.Codigo_Transferencia & "' "
                                    dbcmd = db.GetSqlStringCommand(ssql)
                                    db.AddInParameter(dbcmd, "@glosa", DbType.String, If(BE.Glosa, ""))
                                    db.AddInParameter(dbcmd, "@codigo_documento", DbType.String, If(BE.Codigo_Documento, ""))
                                    db.AddInParameter(dbcmd, "@documento", DbType.String, If(BE.Documento, ""))
                                    db.AddInParameter(dbcmd, "@codigo_banco_origen", DbType.String, If(BE.Codigo_Banco_Origen, ""))
                                    db.AddInParameter(dbcmd, "@cuenta_banco_origen", DbType.String, If(BE.Cuenta_Banco_Origen, ""))
                                    db.AddInParameter(dbcmd, "@codigo_banco_destino", DbType.String, If(BE.Codigo_Banco_Destino, ""))
                                    db.AddInParameter(dbcmd, "@cuenta_banco_destino", DbType.String, If(BE.Cuenta_Banco_Destino, ""))
                                    db.AddInParameter(dbcmd, "@codigo_moneda", DbType.String, If(BE.Codigo_Moneda, ""))
                                    db.AddInParameter(dbcmd, "@codigo_moneda_destino", DbType.String, If(BE.Codigo_Moneda_Destino, ""))
                                    dbcmd.CommandTimeout = 100000000
                                    ' A count other than 1 means no transfer with this code exists
                                    ' for the company, and the whole call rolls back, including
                                    ' any voucher just created.
                                    If db.ExecuteNonQuery(dbcmd, trans) = 1 Then
                                        ' The existing movements for the transfer are reversed
                                        ' before Nuevo writes the new ones from the entities
                                        ' passed in. Both steps share the transaction, so a
                                        ' failure in either leaves the old movements untouched.
                                        Result = Movimiento_Cuenta_Banco_DAO.Extorna(BE.Codigo_Transferencia, 0, "", "", 0, 0, False, "", trans)
                                        If Result Then
                                            Result = Movimiento_Cuenta_Banco_DAO.Nuevo(BE.Codigo_Transferencia, BE_Mov_Cta_Bco_I, BE_Mov_Cta_Bco_E, trans)
                                            If Result Then
                                                trans.Commit()
                                                Return True
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        trans.Rollback()
                        Return False
                    Catch ex As Exception
                        trans.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a transfer, reverses its account movements and then its voucher, returning True only
    ''' if all three succeed. The voucher id comes from the caller and is not read from the deleted
    ''' row. No audit movement is recorded here, unlike the other write methods.
    ''' </summary>
    Public Shared Function Elimina(ByVal Codigo_Transferencia As Integer, ByVal IdVoucher As Integer) As Boolean
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbcmd As Common.DbCommand
        Dim ssql As String = ""
        Try
            Using dbConn As Common.DbConnection = db.CreateConnection()
                dbConn.Open()
                Using trans As Common.DbTransaction = dbConn.BeginTransaction()
                    Try
                        ssql = "DELETE FROM transferencia_banco " & _
                        "WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND " & _
                        "codigo_transferencia='" & Codigo_Transferencia & "' "
                        dbcmd = db.GetSqlStringCommand(ssql)
                        dbcmd.CommandTimeout = 100000000
                        ' The delete runs first. If it removes no row, the movement and voucher
                        ' reversals never run and the call returns False.
                        If db.ExecuteNonQuery(dbcmd, trans) = 1 Then
                            If Movimiento_Cuenta_Banco_DAO.Extorna(Codigo_Transferencia, 0, "", "", 0, 0, False, "", trans) = True Then
                                If Voucher_DAO.Extorna(IdVoucher, trans) Then
                                    trans.Commit()
                                    Return True
                                End If
                            End If
                        End If
                        trans.Rollback()
                        Return False
                    Catch ex As Exception
                        trans.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Records audit movement 22 with the text "CONTABILIZACION", updates or creates the voucher,
    ''' and then stores the audit and voucher ids on the transfer. It does not change
    ''' flag_contabilizado. Be_Vou.IdVoucher is overwritten on the caller's object with the id
    ''' returned by the voucher DAO.
    ''' </summary>
    Public Shared Function Contabiliza(ByVal Codigo_Transferencia As Integer, ByVal IdAuditoria As Integer, ByVal Be_Vou As Voucher_BE) As Boolean
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbcmd As Common.DbCommand
        Dim ssql As String = ""
        Try
            Using dbConn As Common.DbConnection = db.CreateConnection()
                dbConn.Open()
                Using trans As Common.DbTransaction = dbConn.BeginTransaction()
                    Try
                        If IdAuditoria = 0 Then
                            IdAuditoria = Auditoria_DAO.Nuevo("TRANSFERENCIA_BANCO", trans)
                        End If
                        If IdAuditoria > 0 Then
                            If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 22, "CONTABILIZACION", trans) Then
                                If Be_Vou.IdVoucher > 0 Then
                                    Be_Vou.IdVoucher = Voucher_DAO.Actualiza(Be_Vou, trans)
                                Else
                                    Be_Vou.IdVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, 0, "", "", 0, 0, 0, 0, Codigo_Transferencia, 0, 0, False, trans)
                                End If
                                If Be_Vou.IdVoucher > 0 Then
                                    ' Only the audit and voucher links are changed; amounts, dates
                                    ' and accounts stay as they are.
                                    ssql = "UPDATE transferencia_banco SET idauditoria='" & IdAuditoria & "',idvoucher='" & Be_Vou.IdVoucher & "' " & _
                                    "WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND " & _
                                    "codigo_transferencia='" & Codigo_Transferencia & "' "
                                    dbcmd = db.GetSqlStringCommand(ssql)
                                    dbcmd.CommandTimeout = 100000000
                                    ' Exactly one row must be updated; otherwise the new or
                                    ' updated voucher is rolled back with everything else.
                                    If db.ExecuteNonQuery(dbcmd, trans) = 1 Then
                                        trans.Commit()
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                        trans.Rollback()
                        Return False
                    Catch ex As Exception
                        trans.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Moves a transfer to a new date. It records audit movement 24 and cancels the current voucher
    ''' through Voucher_DAO.Anula, using that voucher's own audit id. It then creates a replacement
    ''' voucher from Be_Vou, stores the new date, glosa, voucher id and audit id on the row, and
    ''' moves the account movements to the new date. The old voucher is cancelled rather than
    ''' reversed, unlike in Elimina.
    ''' </summary>
    Public Shared Function Cambio_Periodo(ByVal Codigo_Transferencia As Integer, ByVal IdAuditoria As Integer, ByVal IdVoucher As Integer, ByVal IdAuditoria_Vou As Integer, ByVal Be_Vou As Voucher_BE, ByVal Fecha As Date, ByVal Glosa As String) As Boolean
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbcmd As Common.DbCommand
        Dim ssql As String = ""
        Dim Result As Boolean
        Try
            Using dbConn As Common.DbConnection = db.CreateConnection()
                dbConn.Open()
                Using trans As Common.DbTransaction = dbConn.BeginTransaction()
                    Try
                        If IdAuditoria = 0 Then
                            IdAuditoria = Auditoria_DAO.Nuevo("TRANSFERENCIA_BANCO", trans)
                        End If
                        If IdAuditoria > 0 Then
                            Result = Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 24, "CAMBIO DE PERIODO", trans)
                            If Result Then
                                ' The old voucher is cancelled before the new one is created, so a
                                ' failed cancellation means no second voucher is written.
                                Result = Voucher_DAO.Anula(IdVoucher, IdAuditoria_Vou, "EL CAMBIO DE PERIODO DE LA TRANSFERENCIA BANCO", trans)
                                If Result Then
                                    IdVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, 0, "", "", 0, 0, 0, 0, Codigo_Transferencia, 0, 0, False, trans)
                                    If IdVoucher > 0 Then
                                        ' Fecha is reduced to its date part through MiFecha, so
                                        ' any time of day on the argument is dropped.
                                        ssql = "UPDATE transferencia_banco SET idauditoria='" & IdAuditoria & "',fecha='" & MiFecha(Fecha.Date) & "',glosa=@glosa,idvoucher='" & IdVoucher & "' " & _
                                        "WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND " & _
                                        "codigo_transferencia='" & Codigo_Transferencia & "' "
                                        dbcmd = db.GetSqlStringCommand(ssql)
                                        db.AddInParameter(dbcmd, "@glosa", DbType.String, If(Glosa, ""))
                                        dbcmd.CommandTimeout = 100000000
                                        If db.ExecuteNonQuery(dbcmd, trans) = 1 Then
                                            ' The movements are given the same Fecha as the
                                            ' transfer row inside this transaction, so the row and
                                            ' its movements commit with matching dates or not at
                                            ' all.
                                            Result = Movimiento_Cuenta_Banco_DAO.Cambio_Periodo(Fecha, Codigo_Transferencia, 0, "", "", 0, 0, False, "", "", "", trans)
                                            If Result Then
                                                trans.Commit()
                                                Return True
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        trans.Rollback()
                        Return False
                    Catch ex As Exception
                        trans.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
