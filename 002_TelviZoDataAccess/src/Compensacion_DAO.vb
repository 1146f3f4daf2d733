Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports System.Data.Common
Imports System.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities.Definiciones

''' <summary>
''' Data access for compensation records. Every method is Shared and builds a new SqlDatabase from
''' General.Conexion. The six writers are Nuevo, Actualiza, Anula, Contabiliza, Cambio_Periodo and
''' Cambio_Cuenta_Partida_Concepto. Each runs all its steps on one connection and one DbTransaction,
''' which it passes down to Auditoria_DAO, Voucher_DAO, Provision_DAO, Documento_Transaccion_DAO and
''' Chequera_DAO. A writer commits only after its last check passes. Any failed check rolls back and
''' returns 0 or False, and an exception is rolled back and then rethrown.
''' </summary>
Public Class Compensacion_DAO

    ''' <summary>
    ''' Returns one row per compensation header of the company named in the idempresa app setting,
    ''' with person, state, project and voucher data joined in. Every join is a LEFT JOIN, so a
    ''' header that lacks any of those still appears, with NULL or the ISNULL fallbacks in the
    ''' joined columns.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal Filtro As String) As DataTable
        Dim _Database As SqlDatabase = New SqlDatabase(General.Conexion)
        ' importe is split by currency code. With '01' it goes to importe_soles, with '02' to
        ' importe_dolares, and the other column gets 0.0; any other code gives 0.0 in both. For
        ' example, importe 250 with code '02' yields soles 0.0 and dolares 250. comprobante joins
        ' mes, codigo_libro and voucher with dashes, each piece with its own ISNULL fallback
        ' ('00', '000', '0000'). The audit and voucher ids read 0 when NULL.
        Dim SQL As String = _
            "SELECT " & _
            "a.idcompensacion,b.persona,a.fecha,a.glosa,a.tipo_cambio,a.codigo_estado,c.estado," & _
            "ISNULL(a.idauditoria,0) AS idauditoria,d.proyecto," & _
            "importe_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe ELSE 0.0 END," & _
            "importe_dolares=CASE WHEN a.codigo_moneda='02' THEN a.importe ELSE 0.0 END," & _
            "ISNULL(a.idvoucher,0) AS idvoucher," & _
            "ISNULL(dbo.FormatNum(e.voucher,'0000'),'0000') AS voucher," & _
            "(ISNULL(dbo.FormatNum(e.mes,'00'),'00')+'-'+ISNULL(e.codigo_libro,'000')+'-'+ISNULL(dbo.FormatNum(e.voucher,'0000'),'0000')) AS comprobante," & _
            "ISNULL(e.idauditoria,0) AS idauditoria_vou " & _
            "FROM cabecera_compensaciones a " & _
            "LEFT JOIN m_personas b ON a.idpersona=b.idpersona " & _
            "LEFT JOIN m_estados c ON a.codigo_estado=c.codigo_estado " & _
            "LEFT JOIN proyectos d ON a.idproyecto=d.idproyecto " & _
            "LEFT JOIN cabecera_voucher e ON a.idvoucher=e.idvoucher " & _
            "WHERE a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
        ' The date filter is added only when both bounds differ from Nothing, which for a Date is
        ' its default value, so passing the default in either parameter lists every date. The
        ' upper bound is moved to 23:59 of Fecha_Fin so records stamped during that last day are
        ' included.
        If (Fecha_Inicio <> Nothing And Fecha_Fin <> Nothing) Then SQL += "AND a.fecha BETWEEN '" & MiFecha(Fecha_Inicio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        ' Filtro is appended verbatim after AND, so it must be a complete SQL predicate written
        ' against the aliases a to e used in this query. An empty string adds no condition.
        If Filtro <> "" Then SQL += "AND " & Filtro & " "
        ' Sorting is textual, on the same expression that produces the voucher column.
        SQL += "ORDER BY ISNULL(dbo.FormatNum(e.voucher,'0000'),'0000')"

        Dim Command As DbCommand = _Database.GetSqlStringCommand(SQL)
        Try
            Command.CommandTimeout = 100000000
            ' The batch holds a single SELECT, so its result is the first table of the DataSet.
            Return _Database.ExecuteDataSet(Command).Tables(0)
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the original message, not the
            ' original exception type.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the detail lines of one compensation, with display columns derived from the line
    ''' fields. Actualiza, Anula and Cambio_Periodo also call it to find which stored lines carry
    ''' provision, document or cheque links before reversing them.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(ByVal IdCompensacion As Integer) As DataTable
        Dim _Database As SqlDatabase = New SqlDatabase(General.Conexion)
        ' Detail amounts are converted with the line's own tipo_cambio. A '02' line with importe
        ' 100 and tipo_cambio 3.5 gives importe_soles 350 and importe_dolares 100; a '01' line of
        ' 350 at 3.5 gives dolares 100. Every line whose code is not '02' is divided by
        ' tipo_cambio, so those lines need a nonzero rate.
        Dim SQL As String
        ' codigo, descripcion and tipo choose one classification per line, in fixed priority. A
        ' nonempty partida wins, named from m_partidas. Otherwise a nonzero codigo_concepto,
        ' described from concepto_contable. Otherwise a nonempty cuenta, described from
        ' plan_contable. Otherwise all three are empty. For example, partida empty,
        ' codigo_concepto 12 and a cuenta set give codigo '12' and tipo 'CONCEPTO'. The account
        ' description uses the chart that plan_contable_empresa_anio assigns to the header's
        ' company and the year of its fecha.
        SQL = "SELECT " & _
            "a.idcompensacion,a.item,a.glosa,a.tipo_cambio,a.importe," & _
            "ISNULL(a.cuenta,'') AS cuenta,a.dh," & _
            "ISNULL(a.partida,'') AS partida,ISNULL(a.dtc,0.0) AS dtc,ISNULL(a.codigo_concepto,0) AS codigo_concepto,ISNULL(a.tipo_persona,0) AS tipo_persona,ISNULL(a.idpersona,0) AS idpersona," & _
            "b.persona,ISNULL((c.abreviado + ' ' + a.documento),'') AS doc,ISNULL(a.codigo_documento,'') AS codigo_documento,ISNULL(a.documento,'') AS documento," & _
            "ISNULL(a.idprovision,0) AS idprovision,ISNULL(a.idtransaccion,0) AS idtransaccion," & _
            "a.codigo_moneda,ISNULL(a.centro_costo,'') AS centro_costo,ISNULL(a.no_registrado,'N') AS no_registrado,a.analitico_contable,ISNULL(a.tipo_cambio_original,0.0) AS tipo_cambio_original," & _
            "ISNULL(a.adelanto,'N') AS adelanto," & _
            "importe_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe ELSE a.importe*a.tipo_cambio END," & _
            "importe_dolares=CASE WHEN a.codigo_moneda='02' THEN a.importe ELSE a.importe/a.tipo_cambio END," & _
            "ISNULL(a.codigo_banco,'') AS codigo_banco,ISNULL(a.cuenta_banco,'') AS cuenta_banco,ISNULL(a.secuencia,'0') AS secuencia,ISNULL(a.cheque,'0') AS cheque,ISNULL(a.cheque_item,'0') AS cheque_item," & _
            "ISNULL(e.idauditoria,0) AS idauditoria_cheque_recibo," & _
            "codigo=CASE WHEN ISNULL(a.partida,'')='' THEN CASE WHEN ISNULL(a.codigo_concepto,0)=0 THEN CASE WHEN ISNULL(a.cuenta,'')='' THEN '' ELSE ISNULL(a.cuenta,'') END ELSE CAST(a.codigo_concepto AS VARCHAR) END ELSE ISNULL(a.partida,'') END," & _
            "descripcion=CASE WHEN ISNULL(a.partida,'')='' THEN CASE WHEN ISNULL(a.codigo_concepto,0)=0 THEN CASE WHEN ISNULL(a.cuenta,'')='' THEN '' ELSE ISNULL(h.descripcion,'') END ELSE ISNULL(j.descripcion,'') END ELSE ISNULL(f.partida_nombre,'') END," & _
            "tipo=CASE WHEN ISNULL(a.partida,'')='' THEN CASE WHEN ISNULL(a.codigo_concepto,0)=0 THEN CASE WHEN ISNULL(a.cuenta,'')='' THEN '' ELSE 'CUENTA' END ELSE 'CONCEPTO' END ELSE 'PARTIDA' END," & _
            "ISNULL(a.idanexo,0) AS idanexo,ISNULL(i.anexo,'') AS anexo " & _
            "FROM detalle_compensaciones a " & _
            "LEFT JOIN cabecera_compensaciones x ON a.idcompensacion=x.idcompensacion " & _
            "LEFT JOIN m_personas b ON a.idpersona=b.idpersona " & _
            "LEFT JOIN documentos c ON a.codigo_documento=c.codigo_documento " & _
            "LEFT JOIN detalle_chequera e ON x.idempresa=e.idempresa AND a.codigo_banco=e.codigo_banco AND a.cuenta_banco=e.cuenta_banco AND a.secuencia=e.secuencia AND a.cheque=e.cheque " & _
            "LEFT JOIN m_partidas f ON a.partida=f.partida " & _
            "LEFT JOIN concepto_contable j ON a.codigo_concepto=j.codigo_concepto " & _
            "LEFT JOIN plan_contable_empresa_anio z ON x.idempresa=z.idempresa AND YEAR(x.fecha)=z.anio " & _
            "LEFT JOIN plan_contable h ON a.cuenta=h.cuenta AND z.idplancontable=h.idplancontable " & _
            "LEFT JOIN plan_contable_anexo i ON a.idanexo=i.idanexo " & _
            "WHERE a.idcompensacion='" & IdCompensacion & "' "

        ' idauditoria_cheque_recibo comes from the detalle_chequera row matched on company, bank,
        ' bank account, sequence and cheque number, and is 0 when the line has no such cheque row.
        Dim Command As DbCommand = _Database.GetSqlStringCommand(SQL)
        Try
            Command.CommandTimeout = 100000000
            Return _Database.ExecuteDataSet(Command).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a compensation in one transaction: its header, voucher, provision and document
    ''' movements, and detail lines. Returns the new idcompensacion, or 0 after a rollback when any
    ''' step reports failure. The header is inserted first because its identity is needed by
    ''' Voucher_DAO.Nuevo and by the movement writers. The voucher id is written back to the header
    ''' before movements and details are stored.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As BusinessEntities.Compensacion_BE, ByVal BE_Prov_Mov As List(Of Provision_BE.MovimientoBE), ByVal Be_Vou As Voucher_BE, ByVal BE_Doc_Mov As List(Of Documento_Transaccion_BE.MovimientoBE)) As Integer
        Dim _Database As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim _DbCommand, _DbCommand2 As DbCommand
        ' Contador counts detail lines as they are added to the batch; it serves both as the
        ' parameter suffix and as the expected row count.
        Dim Contador As Integer = 0
        Dim IdCompensacion As Integer = 0
        Dim IdVoucher As Integer = 0
        Dim SQL As String = ""
        Dim SQL2 As String = ""
        Try
            Using _DbConnection As DbConnection = _Database.CreateConnection
                _DbConnection.Open()
                Using _DbTransaction As DbTransaction = _DbConnection.BeginTransaction
                    Try
                        ' An IdAuditoria of 0 means no audit record exists yet, so one is created
                        ' for the header table inside this transaction and stored back on the
                        ' caller's BE. A result of 0 or less skips every step and reaches the
                        ' rollback.
                        If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_COMPENSACIONES", _DbTransaction)
                        If BE.IdAuditoria > 0 Then
                            ' Each save logs an INSERT movement on the audit record with the
                            ' header glosa; a False result skips the rest and rolls back.
                            If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, Auditoria_DAO.Tipo_movimiento.INSERT, BE.Glosa, _DbTransaction) Then
                                ' The header is stored with codigo_estado '04' and
                                ' flag_contabilizado 'N', and an IdProyecto of 0 becomes NULL.
                                ' glosa and codigo_moneda go through parameters; the other values
                                ' are inlined as quoted text. The trailing SET copies
                                ' SCOPE_IDENTITY(), the identity produced by this INSERT, into the
                                ' output parameter.
                                SQL = "INSERT INTO cabecera_compensaciones (idempresa,importe,tipo_cambio,idauditoria,codigo_estado,idproyecto,fecha,glosa,tipo_persona,idpersona,codigo_moneda,flag_contabilizado,por_pagar,por_cobrar) " & _
                                    "VALUES (" & _
                                    "'" & ConfigurationManager.AppSettings("idempresa") & "'," & _
                                    "'" & BE.Importe & "'," & _
                                    "'" & BE.Tipo_Cambio & "'," & _
                                    "'" & BE.IdAuditoria & "','04'," & _
                                    "" & IIf(BE.IdProyecto = 0, "NULL", "'" & BE.IdProyecto & "'") & "," & _
                                    "'" & MiFecha(BE.Fecha.Date) & "',@glosa," & _
                                    "" & _
                                    "'" & BE.Tipo_Persona & "','" & BE.IdPersona & "'," & _
                                    "@codigo_moneda,'N'," & _
                                    "" & _
                                    "'" & BE.Por_Pagar & "','" & BE.Por_Cobrar & "'); " & _
                                    "SET @idcompensacion=SCOPE_IDENTITY(); "
                                _DbCommand = _Database.GetSqlStringCommand(SQL)
                                _DbCommand.CommandTimeout = 100000000
                                _Database.AddInParameter(_DbCommand, "@glosa", DbType.String, If(BE.Glosa, ""))
                                _Database.AddInParameter(_DbCommand, "@codigo_moneda", DbType.String, If(BE.Codigo_Moneda, ""))
                                _Database.AddOutParameter(_DbCommand, "@idcompensacion", DbType.Int32, 4)
                                ' The expected count of 1 comes from the INSERT alone, since the
                                ' SET statement affects no rows.
                                If _Database.ExecuteNonQuery(_DbCommand, _DbTransaction) = 1 Then
                                    IdCompensacion = CInt(_Database.GetParameterValue(_DbCommand, "@idcompensacion"))
                                    _DbCommand.Dispose()
                                    SQL = ""

                                    ' The voucher is linked to the compensation through
                                    ' IdCompensacion. A result of 0 or less leaves IdVoucher
                                    ' unusable, so the save stops and rolls back.
                                    IdVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, IdCompensacion, "", "", 0, 0, 0, 0, 0, 0, 0, False, _DbTransaction)
                                    If IdVoucher > 0 Then
                                        _DbCommand.Dispose()
                                        SQL = ""
                                        ' A second write to the header stores the voucher id, and
                                        ' it must update exactly one row.
                                        SQL = "UPDATE cabecera_compensaciones SET idvoucher='" & IdVoucher & "' WHERE idcompensacion='" & IdCompensacion & "'"
                                        _DbCommand = _Database.GetSqlStringCommand(SQL)
                                        _DbCommand.CommandTimeout = 100000000
                                        If _Database.ExecuteNonQuery(_DbCommand, _DbTransaction) = 1 Then
                                            SQL2 = ""
                                            ' Provision movements and then document movements are
                                            ' recorded with IdCompensacion in the same argument
                                            ' position. If either returns False, everything on the
                                            ' transaction is undone, including the header and
                                            ' voucher.
                                            If Provision_DAO.Nuevo_Movimiento(BE_Prov_Mov, 0, IdCompensacion, 0, 0, False, _DbTransaction) Then
                                                If Documento_Transaccion_DAO.Nuevo_Movimiento(BE_Doc_Mov, 0, IdCompensacion, 0, 0, False, _DbTransaction) Then
                                                    ' Builds one batch with one INSERT per detail line.
                                                    ' Contador numbers the lines from 1, and each text
                                                    ' field of line n is a named parameter with suffix
                                                    ' n; for example, the third line's glosa is @glosa3.
                                                    ' The later loop adds those parameters with the same
                                                    ' numbering, so both loops must walk BE.Detalles in
                                                    ' the same order and use the same empty tests.
                                                    For Each oItem As Compensacion_BE.DetalleBE In BE.Detalles
                                                        Contador += 1
                                                        ' Optional fields become NULL when empty or 0. A
                                                        ' Nothing string compares equal to "" in VB, so it
                                                        ' also yields NULL and no placeholder. glosa,
                                                        ' codigo_moneda and no_registrado always get a
                                                        ' placeholder. Every line is stored with
                                                        ' codigo_estado '01'.
                                                        SQL2 += "INSERT INTO detalle_compensaciones (" &
                                                                        "idcompensacion,item," &
                                                                        "partida," &
                                                                        "codigo_concepto," &
                                                                        "cuenta," &
                                                                        "tipo_persona,idpersona," &
                                                                        "glosa,tipo_cambio," &
                                                                        "codigo_documento," &
                                                                        "documento," &
                                                                        "idprovision," &
                                                                        "idtransaccion," &
                                                                        "codigo_moneda," &
                                                                        "centro_costo," &
                                                                        "dh,importe,no_registrado," &
                                                                        "adelanto,codigo_estado," &
                                                                        "analitico_contable," &
                                                                        "tipo_cambio_original," &
                                                                        "dtc," &
                                                                        "codigo_banco," &
                                                                        "cuenta_banco," &
                                                                        "secuencia," &
                                                                        "cheque," &
                                                                        "cheque_item," &
                                                                        "idanexo) " &
                                                                    "VALUES (" &
                                                                        "'" & IdCompensacion & "','" & oItem.Item & "'," &
                                                                        "" & IIf(oItem.Partida = "", "NULL", "@partida" & Contador) & "," &
                                                                        "" & IIf(oItem.Codigo_Concepto = 0, "NULL", "'" & oItem.Codigo_Concepto & "'") & "," &
                                                                        "" & IIf(oItem.Cuenta = "", "NULL", "@cuenta" & Contador) & "," &
                                                                        "'" & oItem.Tipo_Persona & "','" & oItem.IdPersona & "'," &
                                                                        "@glosa" & Contador & ",'" & oItem.Tipo_Cambio & "'," &
                                                                        "" & IIf(oItem.Codigo_Documento = "", "NULL", "@codigo_documento" & Contador) & "," &
                                                                        "" & IIf(oItem.Documento = "", "NULL", "@documento" & Contador) & "," &
                                                                        "" & IIf(oItem.IdProvision = 0, "NULL", "'" & oItem.IdProvision & "'") & "," &
                                                                        "" & IIf(oItem.IdTransaccion = 0, "NULL", "'" & oItem.IdTransaccion & "'") & "," &
                                                                        "@codigo_moneda" & Contador & "," &
                                                                        "" & IIf(oItem.Centro_Costo = "", "NULL", "@centro_costo" & Contador) & "," &
                                                                        "'" & oItem.DH & "','" & oItem.Importe & "',@no_registrado" & Contador & "," &
                                                                        "'" & oItem.Adelanto & "','01'," &
                                                                        "'" & oItem.Analitico_Contable & "'," &
                                                                        "" & IIf(oItem.Tipo_Cambio_Original = 0, "NULL", "'" & oItem.Tipo_Cambio_Original & "'") & "," &
                                                                        "'" & oItem.DTC & "'," &
                                                                        "" & IIf(oItem.Codigo_Banco = "", "NULL", "@codigo_banco" & Contador) & "," &
                                                                        "" & IIf(oItem.Cuenta_Banco = "", "NULL", "@cuenta_banco" & Contador) & "," &
                                                                        "" & IIf(oItem.Secuencia = 0, "NULL", "'" & oItem.Secuencia & "'") & "," &
                                                                        "" & IIf(oItem.Cheque = 0, "NULL", "'" & oItem.Cheque & "'") & "," &
                                                                        "" & IIf(oItem.Cheque_Item = 0, "NULL", "'" & oItem.Cheque_Item & "'") & "," &
                                                                        "" & IIf(oItem.IdAnexo = 0, "NULL", "'" & oItem.IdAnexo & "'") & "); "
                                                        ' A registered line (no_registrado 'N') with bank,
                                                        ' bank account, cheque and cheque item is cancelled
                                                        ' through Chequera_DAO.Cancela_A_Rendir right away,
                                                        ' before the detail batch runs; a failure rolls back
                                                        ' and returns 0. Actualiza and Anula select rows by
                                                        ' the same test when they call Quita_A_Rendir.
                                                        If oItem.No_Registrado = "N" And oItem.Codigo_Banco <> "" And oItem.Cuenta_Banco <> "" And oItem.Cheque > 0 And oItem.Cheque_Item > 0 Then
                                                            If Chequera_DAO.Cancela_A_Rendir(0, IdCompensacion, oItem.Codigo_Banco, oItem.Cuenta_Banco, oItem.Secuencia, oItem.Cheque, oItem.Cheque_Item, oItem.IdAuditoria_Cheque_Recibo, _DbTransaction) Then
                                                            Else
                                                                _DbTransaction.Rollback()
                                                                Return 0
                                                            End If
                                                        End If
                                                    Next
                                                    ' The batch command is created only after the loop,
                                                    ' once SQL2 holds every INSERT.
                                                    _DbCommand2 = _Database.GetSqlStringCommand(SQL2)
                                                    _DbCommand2.CommandTimeout = 100000000
                                                    ' Indice restarts at 1 so each parameter name
                                                    ' matches the suffix Contador gave the same line
                                                    ' above.
                                                    Dim Indice As Integer = 0
                                                    For Each oDetalle As Compensacion_BE.DetalleBE In BE.Detalles
                                                        Indice += 1
                                                        _Database.AddInParameter(_DbCommand2, "@glosa" & Indice, DbType.String, If(oDetalle.Glosa, ""))
                                                        ' Optional parameters are added under exactly the
                                                        ' tests that emitted their placeholders. A
                                                        ' placeholder without its parameter makes SQL Server
                                                        ' reject the whole batch.
                                                        If oDetalle.Documento <> "" Then _Database.AddInParameter(_DbCommand2, "@documento" & Indice, DbType.String, oDetalle.Documento)
                                                        If oDetalle.Partida <> "" Then _Database.AddInParameter(_DbCommand2, "@partida" & Indice, DbType.String, oDetalle.Partida)
                                                        If oDetalle.Cuenta <> "" Then _Database.AddInParameter(_DbCommand2, "@cuenta" & Indice, DbType.String, oDetalle.Cuenta)
                                                        If oDetalle.Codigo_Documento <> "" Then _Database.AddInParameter(_DbCommand2, "@codigo_documento" & Indice, DbType.String, oDetalle.Codigo_Documento)
                                                        _Database.AddInParameter(_DbCommand2, "@codigo_moneda" & Indice, DbType.String, If(oDetalle.Codigo_Moneda, ""))
                                                        If oDetalle.Centro_Costo <> "" Then _Database.AddInParameter(_DbCommand2, "@centro_costo" & Indice, DbType.String, oDetalle.Centro_Costo)
                                                        _Database.AddInParameter(_DbCommand2, "@no_registrado" & Indice, DbType.String, If(oDetalle.No_Registrado, ""))
                                                        If oDetalle.Codigo_Banco <> "" Then _Database.AddInParameter(_DbCommand2, "@codigo_banco" & Indice, DbType.String, oDetalle.Codigo_Banco)
                                                        If oDetalle.Cuenta_Banco <> "" Then _Database.AddInParameter(_DbCommand2, "@cuenta_banco" & Indice, DbType.String, oDetalle.Cuenta_Banco)
                                                    Next
                                                    ' Each INSERT affects one row, and the non-query
                                                    ' result sums them across the batch, so success
                                                    ' means the count equals Contador. Any other count
                                                    ' rolls back and returns 0.
                                                    If _Database.ExecuteNonQuery(_DbCommand2, _DbTransaction) = Contador Then
                                                        _DbTransaction.Commit()
                                                        Return IdCompensacion
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' Every failed check that did not return earlier ends here; the rollback
                        ' undoes the header, voucher, movements and cheque changes made on this
                        ' transaction.
                        _DbTransaction.Rollback()
                        Return 0
                    Catch ex As Exception
                        ' The transaction is rolled back before rethrowing, and the outer catch
                        ' wraps the message once more.
                        _DbTransaction.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one compensation header into a new Compensacion_BE, replacing NULL columns with
    ''' defaults: 0, 0.0, "", and "N" for por_pagar and por_cobrar. The detail lines are not loaded.
    ''' </summary>
    Public Shared Function Obtener_Cabecera(ByVal IdCompensacion As Integer) As BusinessEntities.Compensacion_BE
        Dim SQL As String = "SELECT idcompensacion,tipo_cambio,idauditoria,codigo_estado,idproyecto,fecha,glosa,tipo_persona,idpersona,codigo_moneda,por_pagar,por_cobrar,idvoucher,importe FROM cabecera_compensaciones WHERE idcompensacion='" & IdCompensacion & "' "
        Dim _Database As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim _DbCommand As DbCommand = _Database.GetSqlStringCommand(SQL)
        Dim BE As New Compensacion_BE
        Try
            _DbCommand.CommandTimeout = 100000000
            Using rdr As DbDataReader = _Database.ExecuteReader(_DbCommand)
                If rdr.HasRows Then
                    While rdr.Read
                        BE.IdCompensacion = IIf(IsDBNull(rdr("idcompensacion")), 0, rdr("idcompensacion"))
                        BE.Tipo_Cambio = IIf(IsDBNull(rdr("tipo_cambio")), 0.0, rdr("tipo_cambio"))
                        BE.IdAuditoria = IIf(IsDBNull(rdr("idauditoria")), 0, rdr("idauditoria"))
                        BE.Codigo_Estado = IIf(IsDBNull(rdr("codigo_estado")), "", rdr("codigo_estado"))
                        BE.IdProyecto = IIf(IsDBNull(rdr("idproyecto")), 0, rdr("idproyecto"))
                        ' Nothing assigned to a Date gives Date.MinValue, so a NULL fecha reads as
                        ' that minimum value rather than as a null.
                        BE.Fecha = IIf(IsDBNull(rdr("fecha")), Nothing, rdr("fecha"))
                        BE.Glosa = IIf(IsDBNull(rdr("glosa")), "", rdr("glosa"))
                        BE.Tipo_Persona = IIf(IsDBNull(rdr("tipo_persona")), 0, rdr("tipo_persona"))
                        BE.IdPersona = IIf(IsDBNull(rdr("idpersona")), 0, rdr("idpersona"))
                        BE.Codigo_Moneda = IIf(IsDBNull(rdr("codigo_moneda")), "", rdr("codigo_moneda"))
                        BE.Por_Pagar = IIf(IsDBNull(rdr("por_pagar")), "N", rdr("por_pagar"))
                        BE.Por_Cobrar = IIf(IsDBNull(rdr("por_cobrar")), "N", rdr("por_cobrar"))
                        BE.IdVoucher = IIf(IsDBNull(rdr("idvoucher")), 0, rdr("idvoucher"))
                        BE.Importe = IIf(IsDBNull(rdr("importe")), 0.0, rdr("importe"))
                    End While
                    Return BE
                End If
            End Using
            ' When no row matches, an entity is still returned, marked by IdCompensacion 0, so
            ' callers test that field rather than Nothing.
            BE.IdCompensacion = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Replaces a saved compensation in one transaction. It reverses the effects recorded for the
    ''' stored detail lines, records the new movements, updates or creates the voucher and rewrites
    ''' the header. It then deletes every detail line and inserts BE.Detalles again. Returns True
    ''' only after commit; every failed step rolls back and returns False.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Compensacion_BE, ByVal BE_Prov_Mov As List(Of Provision_BE.MovimientoBE), ByVal Be_Vou As Voucher_BE, ByVal BE_Doc_Mov As List(Of Documento_Transaccion_BE.MovimientoBE)) As Boolean
        Dim _Database As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim _DbCommand, _DbCommand0 As DbCommand
        Dim Ok As Boolean
        Dim Contador As Integer = 0
        Dim SQL As String
        Dim SQL2 As String
        ' Tabla_Detalle holds the lines as stored before this update; every reversal below is
        ' chosen from it, not from BE.Detalles.
        Dim Tabla_Detalle As New DataTable
        Try
            Using _DbConnection As DbConnection = _Database.CreateConnection
                _DbConnection.Open()
                Using _DbTransaction As DbTransaction = _DbConnection.BeginTransaction
                    Try
                        ' Audit handling is the same as in Nuevo, but an UPDATE movement is
                        ' logged.
                        If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_COMPENSACIONES", _DbTransaction)
                        If BE.IdAuditoria > 0 Then
                            If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, Auditoria_DAO.Tipo_movimiento.UPDATE, BE.Glosa, _DbTransaction) Then
                                ' Listar_Todos_Detalles runs on its own connection, not on
                                ' _DbTransaction, and is read before this transaction touches any
                                ' detail row.
                                Tabla_Detalle = Compensacion_DAO.Listar_Todos_Detalles(BE.IdCompensacion)
                                ' Only registered lines with a provision are reversed by
                                ' Extorna_Movimiento, and the reversal runs before
                                ' Nuevo_Movimiento records BE_Prov_Mov.
                                Dim RowsProv As DataRow() = Tabla_Detalle.Select("no_registrado='N' AND idprovision>0")
                                Ok = Provision_DAO.Extorna_Movimiento(RowsProv, "", "", 0, 0, BE.IdCompensacion, 0, 0, False, _DbTransaction)
                                If Ok Then
                                    Ok = Provision_DAO.Nuevo_Movimiento(BE_Prov_Mov, 0, BE.IdCompensacion, 0, 0, False, _DbTransaction)
                                    If Ok Then
                                        ' Document transactions follow the same
                                        ' reverse-then-record order, limited to registered lines
                                        ' with an idtransaccion.
                                        Dim RowsDoc As DataRow() = Tabla_Detalle.Select("no_registrado='N' AND idtransaccion>0")
                                        Ok = Documento_Transaccion_DAO.Extorna_Movimiento(RowsDoc, "", "", 0, 0, BE.IdCompensacion, 0, 0, False, _DbTransaction)
                                        If Ok Then
                                            Ok = Documento_Transaccion_DAO.Nuevo_Movimiento(BE_Doc_Mov, 0, BE.IdCompensacion, 0, 0, False, _DbTransaction)
                                            If Ok Then
                                                ' The stored cheque lines are picked by the same
                                                ' test Nuevo uses to cancel them: registered, bank
                                                ' and bank account nonempty, cheque and cheque item
                                                ' positive. Quita_A_Rendir releases them here, and
                                                ' the loop below cancels the cheques of the new
                                                ' lines.
                                                Dim Rows_Rec As DataRow() = Tabla_Detalle.Select("no_registrado='N' AND codigo_banco<>'' AND cuenta_banco<>'' AND cheque>0 AND cheque_item>0")
                                                Ok = Chequera_DAO.Quita_A_Rendir(Rows_Rec, _DbTransaction)
                                                If Ok Then
                                                    ' An existing voucher is updated; otherwise one is
                                                    ' created and linked to the compensation. Either
                                                    ' result replaces BE.IdVoucher and must be positive
                                                    ' for the save to go on.
                                                    If BE.IdVoucher > 0 Then
                                                        BE.IdVoucher = Voucher_DAO.Actualiza(Be_Vou, _DbTransaction)
                                                    Else
                                                        BE.IdVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, BE.IdCompensacion, "", "", 0, 0, 0, 0, 0, 0, 0, False, _DbTransaction)
                                                    End If

                                                    Ok = BE.IdVoucher > 0
                                                    If Ok Then
                                                        ' Rewrites the header from BE, including the audit
                                                        ' id and the possibly new voucher id. codigo_estado
                                                        ' is not part of the update, so the state stays as
                                                        ' stored.
                                                        SQL = "" & _
                                                            "UPDATE cabecera_compensaciones " &
                                                            "SET importe='" & BE.Importe & "'," &
                                                            "tipo_cambio='" & BE.Tipo_Cambio & "'," &
                                                            "glosa=@glosa," &
                                                            "fecha='" & MiFecha(BE.Fecha.Date) & "'," &
                                                            "tipo_persona='" & BE.Tipo_Persona & "'," &
                                                            "idpersona='" & BE.IdPersona & "'," &
                                                            "codigo_moneda=@codigo_moneda," &
                                                            "idproyecto=" & IIf(BE.IdProyecto = 0, "NULL", "'" & BE.IdProyecto & "'") & "," &
                                                            "idauditoria='" & BE.IdAuditoria & "'," &
                                                            "idvoucher='" & BE.IdVoucher & "' " &
                                                            "WHERE idcompensacion='" & BE.IdCompensacion & "' "
                                                        _DbCommand = _Database.GetSqlStringCommand(SQL)
                                                        _DbCommand.CommandTimeout = 100000000
                                                        _Database.AddInParameter(_DbCommand, "@glosa", DbType.String, If(BE.Glosa, ""))
                                                        _Database.AddInParameter(_DbCommand, "@codigo_moneda", DbType.String, If(BE.Codigo_Moneda, ""))
                                                        ' The header update must touch exactly one row.
                                                        If _Database.ExecuteNonQuery(_DbCommand, _DbTransaction) = 1 Then
                                                            SQL2 = "" & _
                                                                "DELETE FROM detalle_compensaciones " &
                                                                "WHERE idcompensacion='" & BE.IdCompensacion & "' "
                                                            _DbCommand0 = _Database.GetSqlStringCommand(SQL2)
                                                            _DbCommand0.CommandTimeout = 100000000
                                                            ' All stored lines are removed, and the full
                                                            ' BE.Detalles list is inserted again. The delete
                                                            ' count is not checked, so a header that had no
                                                            ' lines also passes.
                                                            _Database.ExecuteNonQuery(_DbCommand0, _DbTransaction)

                                                            SQL2 = ""
                                                            _DbCommand0.Dispose()

                                                            ' Builds the batch with the same numbering scheme as
                                                            ' Nuevo, keyed to BE.IdCompensacion.
                                                            For Each oItem As Compensacion_BE.DetalleBE In BE.Detalles
                                                                Contador += 1
                                                                SQL2 += "INSERT INTO detalle_compensaciones (" &
                                                                            "idcompensacion,item," &
                                                                            "partida," &
                                                                            "codigo_concepto," &
                                                                            "cuenta," &
                                                                            "tipo_persona,idpersona," &
                                                                            "glosa,tipo_cambio," &
                                                                            "codigo_documento," &
                                                                            "documento," &
                                                                            "idprovision," &
                                                                            "idtransaccion," &
                                                                            "codigo_moneda," &
                                                                            "centro_costo," &
                                                                            "dh,importe,no_registrado," &
                                                                            "adelanto,codigo_estado," &
                                                                            "analitico_contable," &
                                                                            "tipo_cambio_original," &
                                                                            "dtc," &
                                                                            "codigo_banco," &
                                                                            "cuenta_banco," &
                                                                            "secuencia," &
                                                                            "cheque," &
                                                                            "cheque_item," &
                                                                            "idanexo) " &
                                                                        "VALUES (" &
                                                                            "'" & BE.IdCompensacion & "','" & oItem.Item & "'," &
                                                                            "" & IIf(oItem.Partida = "", "NULL", "@partida" & Contador) & "," &
                                                                            "" & IIf(oItem.Codigo_Concepto = 0, "NULL", "'" & oItem.Codigo_Concepto & "'") & "," &
                                                                            "" & IIf(oItem.Cuenta = "", "NULL", "@cuenta" & Contador) & "," &
                                                                            "'" & oItem.Tipo_Persona & "','" & oItem.IdPersona & "'," &
                                                                            "@glosa" & Contador & ",'" & oItem.Tipo_Cambio & "'," &
                                                                            "" & IIf(oItem.Codigo_Documento = "", "NULL", "@codigo_documento" & Contador) & "," &
                                                                            "" & IIf(oItem.Documento = "", "NULL", "@documento" & Contador) & "," &
                                                                            "" & IIf(oItem.IdProvision = 0, "NULL", "'" & oItem.IdProvision & "'") & "," &
                                                                            "" & IIf(oItem.IdTransaccion = 0, "NULL", "'" & oItem.IdTransaccion & "'") & "," &
                                                                            "@codigo_moneda" & Contador & "," &
                                                                            "" & IIf(oItem.Centro_Costo = "", "NULL", "@centro_costo" & Contador) & "," &
                                                                            "'" & oItem.DH & "','" & oItem.Importe & "',@no_registrado" & Contador & "," &
                                                                            "'" & oItem.Adelanto & "','01'," &
                                                                            "'" & oItem.Analitico_Contable & "'," &
                                                                            "" & IIf(oItem.Tipo_Cambio_Original = 0, "NULL", "'" & oItem.Tipo_Cambio_Original & "'") & "," &
                                                                            "'" & oItem.DTC & "'," &
                                                                            "" & IIf(oItem.Codigo_Banco = "", "NULL", "@codigo_banco" & Contador) & "," &
                                                                            "" & IIf(oItem.Cuenta_Banco = "", "NULL", "@cuenta_banco" & Contador) & "," &
                                                                            "" & IIf(oItem.Secuencia = 0, "NULL", "'" & oItem.Secuencia & "'") & "," &
                                                                            "" & IIf(oItem.Cheque = 0, "NULL", "'" & oItem.Cheque & "'") & "," &
                                                                            "" & IIf(oItem.Cheque_Item = 0, "NULL", "'" & oItem.Cheque_Item & "'") & "," &
                                                                            "" & IIf(oItem.IdAnexo = 0, "NULL", "'" & oItem.IdAnexo & "'") & "); "
                                                                ' The cheques of the new lines are cancelled again
                                                                ' with the same test as in Nuevo; a failure rolls
                                                                ' back and returns False.
                                                                If oItem.No_Registrado = "N" And oItem.Codigo_Banco <> "" And oItem.Cuenta_Banco <> "" And oItem.Cheque > 0 And oItem.Cheque_Item > 0 Then
                                                                    If Chequera_DAO.Cancela_A_Rendir(0, BE.IdCompensacion, oItem.Codigo_Banco, oItem.Cuenta_Banco, oItem.Secuencia, oItem.Cheque, oItem.Cheque_Item, oItem.IdAuditoria_Cheque_Recibo, _DbTransaction) Then
                                                                    Else
                                                                        _DbTransaction.Rollback()
                                                                        Return False
                                                                    End If
                                                                End If
                                                            Next
                                                            _DbCommand = Nothing
                                                            _DbCommand = _Database.GetSqlStringCommand(SQL2)
                                                            _DbCommand.CommandTimeout = 100000000
                                                            ' Indice mirrors Contador so each line's parameter
                                                            ' suffix matches its placeholders.
                                                            Dim Indice As Integer = 0
                                                            For Each oDetalle As Compensacion_BE.DetalleBE In BE.Detalles
                                                                Indice += 1
                                                                _Database.AddInParameter(_DbCommand, "@glosa" & Indice, DbType.String, If(oDetalle.Glosa, ""))
                                                                If oDetalle.Documento <> "" Then _Database.AddInParameter(_DbCommand, "@documento" & Indice, DbType.String, oDetalle.Documento)
                                                                If oDetalle.Partida <> "" Then _Database.AddInParameter(_DbCommand, "@partida" & Indice, DbType.String, oDetalle.Partida)
                                                                If oDetalle.Cuenta <> "" Then _Database.AddInParameter(_DbCommand, "@cuenta" & Indice, DbType.String, oDetalle.Cuenta)
                                                                If oDetalle.Codigo_Documento <> "" Then _Database.AddInParameter(_DbCommand, "@codigo_documento" & Indice, DbType.String, oDetalle.Codigo_Documento)
                                                                _Database.AddInParameter(_DbCommand, "@codigo_moneda" & Indice, DbType.String, If(oDetalle.Codigo_Moneda, ""))
                                                                If oDetalle.Centro_Costo <> "" Then _Database.AddInParameter(_DbCommand, "@centro_costo" & Indice, DbType.String, oDetalle.Centro_Costo)
                                                                _Database.AddInParameter(_DbCommand, "@no_registrado" & Indice, DbType.String, If(oDetalle.No_Registrado, ""))
                                                                If oDetalle.Codigo_Banco <> "" Then _Database.AddInParameter(_DbCommand, "@codigo_banco" & Indice, DbType.String, oDetalle.Codigo_Banco)
                                                                If oDetalle.Cuenta_Banco <> "" Then _Database.AddInParameter(_DbCommand, "@cuenta_banco" & Indice, DbType.String, oDetalle.Cuenta_Banco)
                                                            Next
                                                            ' Success requires one affected row per detail line,
                                                            ' the same rule as in Nuevo.
                                                            If _Database.ExecuteNonQuery(_DbCommand, _DbTransaction) = Contador Then
                                                                _DbTransaction.Commit()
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
                        _DbTransaction.Rollback()
                        Return False
                    Catch ex As Exception
                        _DbTransaction.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Annuls a compensation in one transaction. It logs an ANULACION movement, reverses the
    ''' provision and document effects of its registered lines and releases their cheques. It then
    ''' sets the header codigo_estado to '05' and annuls the voucher through Voucher_DAO.Anula. The
    ''' detail lines stay stored.
    ''' </summary>
    Public Shared Function Anula(ByVal IdCompensacion As Integer, ByVal IdAuditoria As Integer, ByVal IdVoucher As Integer, ByVal IdAuditoria_Vou As Integer) As Boolean
        Dim _Database As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim _DbCommand As DbCommand
        Dim SQL As String = ""
        Dim Tabla_Detalle As New DataTable
        Try
            Using _DbConnection As DbConnection = _Database.CreateConnection
                _DbConnection.Open()
                Using _DbTransaction As DbTransaction = _DbConnection.BeginTransaction
                    Try
                        ' A missing audit record is created here, as in Nuevo; a nonpositive
                        ' result skips to the rollback.
                        If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_COMPENSACIONES", _DbTransaction)
                        If IdAuditoria > 0 Then
                            If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, Auditoria_DAO.Tipo_movimiento.ANULACION, "ANULACION DE UNA COMPENSACION", _DbTransaction) Then
                                ' The lines to reverse come from the stored details, read on a
                                ' separate connection before this transaction changes anything.
                                Tabla_Detalle = Compensacion_DAO.Listar_Todos_Detalles(IdCompensacion)
                                Dim RowsProv As DataRow() = Tabla_Detalle.Select("no_registrado='N' AND idprovision>0")
                                If Provision_DAO.Extorna_Movimiento(RowsProv, "", "", 0, 0, IdCompensacion, 0, 0, False, _DbTransaction) Then
                                    Dim RowsDoc As DataRow() = Tabla_Detalle.Select("no_registrado='N' AND idtransaccion>0")
                                    If Documento_Transaccion_DAO.Extorna_Movimiento(RowsDoc, "", "", 0, 0, IdCompensacion, 0, 0, False, _DbTransaction) Then
                                        Dim Rows_Rec As DataRow() = Tabla_Detalle.Select("no_registrado='N' AND codigo_banco<>'' AND cuenta_banco<>'' AND cheque>0 AND cheque_item>0")
                                        If Chequera_DAO.Quita_A_Rendir(Rows_Rec, _DbTransaction) Then
                                            ' The header update must hit exactly one row, so an
                                            ' unknown IdCompensacion rolls back and returns False.
                                            SQL = "UPDATE cabecera_compensaciones SET idauditoria='" & IdAuditoria & "',codigo_estado='05' WHERE idcompensacion='" & IdCompensacion & "' "
                                            _DbCommand = _Database.GetSqlStringCommand(SQL)
                                            _DbCommand.CommandTimeout = 100000000
                                            If _Database.ExecuteNonQuery(_DbCommand, _DbTransaction) = 1 Then
                                                ' The voucher is annulled last, under its own audit
                                                ' id IdAuditoria_Vou. If that fails, the header
                                                ' state change and the reversals are undone as well.
                                                If Voucher_DAO.Anula(IdVoucher, IdAuditoria_Vou, "LA ANULACION DE LA COMPENSACION", _DbTransaction) Then
                                                    _DbTransaction.Commit()
                                                    Return True
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        _DbTransaction.Rollback()
                        Return False
                    Catch ex As Exception
                        _DbTransaction.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Saves the accounting voucher of a compensation. Be_Vou is updated when it already has an id
    ''' and created otherwise, and the header receives the voucher id and audit id. When
    ''' Codigo_Estado is '05', the code Anula writes, the saved voucher is annulled before commit.
    ''' Provision, document and detail rows are not touched.
    ''' </summary>
    Public Shared Function Contabiliza(ByVal IdCompensacion As Integer, ByVal IdAuditoria As Integer, ByVal Be_Vou As Voucher_BE, ByVal Codigo_Estado As String) As Boolean
        Dim _Database As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim _DbCommand As DbCommand
        Dim SQL As String = ""
        Try
            Using _DbConnection As DbConnection = _Database.CreateConnection
                _DbConnection.Open()
                Using _DbTransaction As DbTransaction = _DbConnection.BeginTransaction
                    Try
                        If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_COMPENSACIONES", _DbTransaction)
                        If IdAuditoria > 0 Then
                            If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, Auditoria_DAO.Tipo_movimiento.CONTABILIZACION, "CONTABILIZACION", _DbTransaction) Then
                                ' Be_Vou.IdVoucher is overwritten with the result, so the caller's
                                ' object carries this id even when a later step rolls back.
                                If Be_Vou.IdVoucher > 0 Then
                                    Be_Vou.IdVoucher = Voucher_DAO.Actualiza(Be_Vou, _DbTransaction)
                                Else
                                    Be_Vou.IdVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, IdCompensacion, "", "", 0, 0, 0, 0, 0, 0, 0, False, _DbTransaction)
                                End If
                                If Be_Vou.IdVoucher > 0 Then
                                    ' The header update must affect exactly one row before any
                                    ' commit.
                                    SQL = "UPDATE cabecera_compensaciones SET idauditoria='" & IdAuditoria & "',idvoucher='" & Be_Vou.IdVoucher & "' WHERE idcompensacion='" & IdCompensacion & "' "
                                    _DbCommand = _Database.GetSqlStringCommand(SQL)
                                    _DbCommand.CommandTimeout = 100000000
                                    If _Database.ExecuteNonQuery(_DbCommand, _DbTransaction) = 1 Then
                                        ' For '05', commit depends on Voucher_DAO.Anula succeeding
                                        ' with Be_Vou.IdAuditoria; any other state code commits
                                        ' right after the header update.
                                        If Codigo_Estado = "05" Then
                                            If Voucher_DAO.Anula(Be_Vou.IdVoucher, Be_Vou.IdAuditoria, "LA ANULACION DE LA COMPENSACION", _DbTransaction) Then
                                                _DbTransaction.Commit()
                                                Return True
                                            End If
                                        Else
                                            _DbTransaction.Commit()
                                            Return True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        _DbTransaction.Rollback()
                        Return False
                    Catch ex As Exception
                        _DbTransaction.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Moves a compensation to a new date. The provision and document movements of its registered
    ''' lines are passed with Fecha to the Cambio_Periodo_Movimiento methods. The old voucher
    ''' IdVoucher is annulled, a new voucher is created from Be_Vou, and the header gets the new
    ''' date, glosa and voucher id. Unlike Contabiliza, an existing voucher is never updated in
    ''' place, and cheques are left as they are.
    ''' </summary>
    Public Shared Function Cambio_Periodo(ByVal IdCompensacion As Integer, ByVal IdAuditoria As Integer, ByVal IdVoucher As Integer, ByVal IdAuditoria_Vou As Integer, ByVal Be_Vou As Voucher_BE, ByVal Fecha As Date, ByVal Glosa As String, ByVal Codigo_Estado As String) As Boolean
        Dim _Database As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim _DbCommand As DbCommand
        Dim SQL As String = ""
        Dim Tabla_Detalle As New DataTable
        Try
            Using _DbConnection As DbConnection = _Database.CreateConnection
                _DbConnection.Open()
                Using _DbTransaction As DbTransaction = _DbConnection.BeginTransaction
                    Try
                        If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_COMPENSACIONES", _DbTransaction)
                        If IdAuditoria > 0 Then
                            If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, Auditoria_DAO.Tipo_movimiento.CAMBIO_PERIODO, "CAMBIO DE PERIODO", _DbTransaction) Then
                                ' The movements to move are chosen from the stored lines, filtered
                                ' as in Anula.
                                Tabla_Detalle = Compensacion_DAO.Listar_Todos_Detalles(IdCompensacion)
                                Dim RowsProv As DataRow() = Tabla_Detalle.Select("no_registrado='N' AND idprovision>0")
                                If Provision_DAO.Cambio_Periodo_Movimiento(Fecha, RowsProv, "", "", 0, 0, IdCompensacion, 0, 0, False, _DbTransaction) Then
                                    Dim RowsDoc As DataRow() = Tabla_Detalle.Select("no_registrado='N' AND idtransaccion>0")
                                    If Documento_Transaccion_DAO.Cambio_Periodo_Movimiento(Fecha, RowsDoc, "", "", 0, 0, IdCompensacion, 0, 0, False, _DbTransaction) Then
                                        ' The old voucher is annulled before the new one is
                                        ' created; the description passed names the compensation
                                        ' id.
                                        If Voucher_DAO.Anula(IdVoucher, IdAuditoria_Vou, "EL CAMBIO DE PERIODO DE LA COMPENSACION #" & IdCompensacion, _DbTransaction) Then
                                            ' IdVoucher is reused to hold the new voucher's id, so
                                            ' the annulled id is no longer available after this
                                            ' line.
                                            IdVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, IdCompensacion, "", "", 0, 0, 0, 0, 0, 0, 0, False, _DbTransaction)
                                            If IdVoucher > 0 Then
                                                SQL = "UPDATE cabecera_compensaciones SET " & _
                                                "idauditoria='" & IdAuditoria & "'," & _
                                                "glosa=@glosa," & _
                                                "fecha='" & MiFecha(Fecha.Date) & "'," & _
                                                "idvoucher='" & IdVoucher & "' WHERE idcompensacion='" & IdCompensacion & "' "
                                                _DbCommand = _Database.GetSqlStringCommand(SQL)
                                                _DbCommand.CommandTimeout = 100000000
                                                _Database.AddInParameter(_DbCommand, "@glosa", DbType.String, If(Glosa, ""))
                                                ' The header update must affect exactly one row;
                                                ' otherwise everything, including the new voucher,
                                                ' is rolled back.
                                                If _Database.ExecuteNonQuery(_DbCommand, _DbTransaction) = 1 Then
                                                    ' For state '05', the newly created voucher is
                                                    ' annulled too, under Be_Vou.IdAuditoria, before
                                                    ' commit.
                                                    If Codigo_Estado = "05" Then
                                                        If Voucher_DAO.Anula(IdVoucher, Be_Vou.IdAuditoria, "LA ANULACION DE LA COMPENSACION #" & IdCompensacion, _DbTransaction) Then
                                                            _DbTransaction.Commit()
                                                            Return True
                                                        End If
                                                    Else
                                                        _DbTransaction.Commit()
                                                        Return True
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        _DbTransaction.Rollback()
                        Return False
                    Catch ex As Exception
                        _DbTransaction.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reclassifies a single detail line, identified by IdCompensacion and Item, by replacing its
    ''' cuenta, partida, codigo_concepto, centro_costo and idanexo. Before that it saves or creates
    ''' the voucher as Contabiliza does. Amounts, movements and cheques are left unchanged.
    ''' </summary>
    Public Shared Function Cambio_Cuenta_Partida_Concepto(ByVal IdCompensacion As Integer, ByVal IdAuditoria As Integer, ByVal Item As Integer, ByVal Cuenta As String, ByVal Partida As String, ByVal Codigo_Concepto As Integer, ByVal Centro_Costo As String, ByVal IdAnexo As Integer, ByVal Be_Vou As Voucher_BE, ByVal Codigo_Estado As String) As Boolean
        Dim _Database As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim _DbCommand As DbCommand
        Dim SQL As String = ""
        Try
            Using _DbConnection As DbConnection = _Database.CreateConnection
                _DbConnection.Open()
                Using _DbTransaction As DbTransaction = _DbConnection.BeginTransaction
                    Try
                        If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_COMPENSACIONES", _DbTransaction)
                        If IdAuditoria > 0 Then
                            ' The audit movement is logged with Tipo_movimiento.CAMBIO_PERIODO and
                            ' is told apart only by its description.
                            If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, Auditoria_DAO.Tipo_movimiento.CAMBIO_PERIODO, "CAMBIO DE CUENTA O PARTIDA O CONCEPTO", _DbTransaction) Then
                                If Be_Vou.IdVoucher > 0 Then
                                    Be_Vou.IdVoucher = Voucher_DAO.Actualiza(Be_Vou, _DbTransaction)
                                Else
                                    Be_Vou.IdVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, IdCompensacion, "", "", 0, 0, 0, 0, 0, 0, 0, False, _DbTransaction)
                                End If
                                If Be_Vou.IdVoucher > 0 Then
                                    ' All five fields are overwritten, so an empty string or 0
                                    ' clears a stored value to NULL rather than keeping it. For
                                    ' example, passing Partida "" on a line that had a partida
                                    ' leaves it NULL. Listar_Todos_Detalles then classifies that
                                    ' line by its concepto or cuenta.
                                    SQL = "UPDATE cabecera_compensaciones SET idauditoria='" & IdAuditoria & "'," &
                                        "idvoucher='" & Be_Vou.IdVoucher & "' " &
                                        "WHERE idcompensacion='" & IdCompensacion & "'; " &
                                        "UPDATE detalle_compensaciones SET " &
                                        "cuenta=" & IIf(Cuenta = "", "NULL", "@cuenta") & "," &
                                        "partida=" & IIf(Partida = "", "NULL", "@partida") & "," &
                                        "codigo_concepto=" & IIf(Codigo_Concepto = 0, "NULL", "'" & Codigo_Concepto & "'") & "," &
                                        "centro_costo=" & IIf(Centro_Costo = "", "NULL", "@centro_costo") & "," &
                                        "idanexo=" & IIf(IdAnexo = 0, "NULL", "'" & IdAnexo & "'") & " " &
                                        "WHERE idcompensacion='" & IdCompensacion & "' AND item='" & Item & "'; "
                                    _DbCommand = _Database.GetSqlStringCommand(SQL)
                                    _DbCommand.CommandTimeout = 100000000
                                    ' Parameters are added only for the placeholders emitted
                                    ' above, under the same empty tests.
                                    If Cuenta <> "" Then _Database.AddInParameter(_DbCommand, "@cuenta", DbType.String, Cuenta)
                                    If Partida <> "" Then _Database.AddInParameter(_DbCommand, "@partida", DbType.String, Partida)
                                    If Centro_Costo <> "" Then _Database.AddInParameter(_DbCommand, "@centro_costo", DbType.String, Centro_Costo)
                                    ' The batch must affect exactly two rows, one header and one
                                    ' detail. A missing item gives 1 and a repeated item number
                                    ' gives more than 2; either case rolls back and returns False.
                                    If _Database.ExecuteNonQuery(_DbCommand, _DbTransaction) = 2 Then
                                        ' For state '05', the saved voucher is annulled before
                                        ' commit, as in Contabiliza.
                                        If Codigo_Estado = "05" Then
                                            If Voucher_DAO.Anula(Be_Vou.IdVoucher, Be_Vou.IdAuditoria, "LA ANULACION DE LA COMPENSACION #" & IdCompensacion, _DbTransaction) Then
                                                _DbTransaction.Commit()
                                                Return True
                                            End If
                                        Else
                                            _DbTransaction.Commit()
                                            Return True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' Every failed check that did not commit ends here, undoing the voucher
                        ' save and both updates.
                        _DbTransaction.Rollback()
                        Return False
                    Catch ex As Exception
                        _DbTransaction.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
