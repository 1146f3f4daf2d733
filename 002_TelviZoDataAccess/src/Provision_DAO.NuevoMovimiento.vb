' Writes batches of movement rows into the movimiento_provision table inside a caller-supplied
' transaction, one row per MovimientoBE in the input list. For each entry the code first makes
' sure an audit record exists and logs an audit movement describing the cancellation. It then
' works out the next movement number for the entry's provision, appends an INSERT to one growing
' SQL string and collects that row's string parameters. Only after the whole list is processed is
' the batch sent as a single command, so an early return writes no movement rows; audit calls
' already made inside the transaction are left for the caller to commit or roll back. Both
' overloads share this flow and differ in the columns they fill and in how often they read the
' stored movement number.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System
Imports System.Data.Common
Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities
Partial Public Class Provision_DAO
    ''' <summary>
    ''' Returns True when the list is Nothing or empty, False as soon as an audit step fails, and
    ''' otherwise whether the batch reported at least as many affected rows as entries queued.
    ''' Cheque, IdCompensacion, IdLiquidacion, IdFinanciamiento, IdCredito and IdProvision_Ref apply
    ''' to every row, and a zero value stores NULL. Secuencia is written only when Chequera is True,
    ''' and the same value goes on every row.
    ''' </summary>
    Public Shared Function Nuevo_Movimiento(ByVal BE As List(Of Provision_BE.MovimientoBE), ByVal Cheque As Integer, ByVal IdCompensacion As Integer, _
                                  ByVal IdLiquidacion As Integer, ByVal IdFinanciamiento As Integer, ByVal Chequera As Boolean, ByVal transaction As DbTransaction, ByVal Secuencia As Integer, ByVal IdCredito As Integer, ByVal IdProvision_Ref As Integer) As Boolean
        Dim Db As Database
        Dim cmd As DbCommand
        Db = New SqlDatabase(Conexion)

        ' Counts entries queued so far. It numbers the parameter names so each entry gets its own
        ' set (the second entry uses @tipo_pago2, for example), and it is the minimum number of
        ' affected rows expected at the end.
        Dim cantidad As Integer = 0
        ' Running movement number; it carries over between consecutive entries of the same
        ' provision.
        Dim item As Integer = 0
        ' Provision whose stored last movement was read most recently. Because it starts at 0, a
        ' first entry with IdProvision 0 skips the lookup and gets item 1.
        Dim Provision As Integer = 0
        Dim SelectQuery As String = ""
        Dim query As String
        Dim parametros As New List(Of KeyValuePair(Of String, String))
        ' Shared with Util.SiguienteEnLote across the whole loop and keyed by provision id, so
        ' numbering for a provision can take earlier entries of this batch into account.
        Dim ultimoMovimiento As New Dictionary(Of Integer, Integer)
        Try

            query = ""
            If Not IsNothing(BE) Then
                For Each x As Provision_BE.MovimientoBE In BE
                    ' An entry without an audit id gets a new audit record under the
                    ' MOVIMIENTO_PROVISION label. The id is stored on the entry and later written
                    ' to the idauditoria column.
                    If x.IdAuditoria = 0 Then
                        x.IdAuditoria = Auditoria_DAO.Nuevo("MOVIMIENTO_PROVISION", transaction)
                    End If
                    ' A non-positive id, whether it was given or returned by Auditoria_DAO.Nuevo,
                    ' stops the method with False before anything is inserted.
                    If x.IdAuditoria > 0 Then
                        ' The audit text is picked by the first positive id in the order cheque,
                        ' compensation, liquidation, financing, and is empty when none is
                        ' positive. For example, Cheque = 0 and IdLiquidacion = 12 gives the
                        ' liquidation text with number 12.
                        If Auditoria_DAO.Nuevo_Movimientos(x.IdAuditoria, 1, IIf(Cheque > 0, "CANCELACION CON UN EGRESO Nº " & Cheque, IIf(IdCompensacion > 0, "CANCELACION CON UNA COMPENSACION Nº " & IdCompensacion, IIf(IdLiquidacion > 0, "CANCELACION CON UNA LIQUIDACION Nº " & IdLiquidacion, IIf(IdFinanciamiento > 0, "CANCELACION CON LETRA(S) POR PAGAR Nº " & IdFinanciamiento, "")))), transaction) Then
                            cantidad += 1
                            ' The stored maximum is read only when the provision changes from the
                            ' previous entry. Take entries 5, 5, 7, where provision 5 has a stored
                            ' maximum of 3 and provision 7 has no rows. The first 5 reads 3 and
                            ' gets 4, the second 5 gets 5 without a query, and 7 gets 1, each
                            ' before the SiguienteEnLote adjustment.
                            If x.IdProvision <> Provision Then
                                SelectQuery = "SELECT TOP 1 movimiento FROM movimiento_provision " & _
                                              "WHERE idprovision='" & x.IdProvision & "' " & _
                                              "ORDER BY movimiento DESC"

                                cmd = Db.GetSqlStringCommand(SelectQuery)
                                cmd.CommandTimeout = 100000000
                                ' The SELECT runs in the same transaction, so it sees rows written
                                ' earlier in that transaction but not the INSERTs still held in
                                ' query. TOP 1 with ORDER BY DESC yields at most one row, and that
                                ' value plus one becomes the next number.
                                Using reader As DbDataReader = Db.ExecuteReader(cmd, transaction)
                                    If reader.HasRows Then
                                        While reader.Read
                                            item = reader("movimiento") + 1
                                        End While
                                    Else
                                        item = 1
                                    End If
                                End Using
                                cmd.Dispose()
                                SelectQuery = ""
                                Provision = x.IdProvision
                            Else
                                ' Same provision as the previous entry, so numbering continues
                                ' from the number just used instead of querying again.
                                item += 1
                            End If
                            ' The final number comes from Util.SiguienteEnLote, given the
                            ' candidate and the shared dictionary; whatever it returns is written
                            ' as movimiento.
                            item = Util.SiguienteEnLote(ultimoMovimiento, x.IdProvision, item)
                            ' Provision id, movement number, secuencia, cheque and the ids are
                            ' inlined as quoted literals. Bank code, bank account and payment type
                            ' go through named parameters, and an empty bank field becomes NULL
                            ' and then gets no parameter.
                            query = query & _
                                    "INSERT INTO movimiento_provision (" & _
                                            "idprovision,movimiento," & _
                                            "codigo_banco," & _
                                            "cuenta_banco," & _
                                            "secuencia," & _
                                            "cheque," & _
                                            "tipo_pago,fecha,importe," & _
                                            "importe_soles,importe_dolares," & _
                                            "tipo_cambio,flag_repuesto,a_cobrar,a_pagar," & _
                                            "dtc,flag_contabilizado," & _
                                            "aplico_retencion,moneda," & _
                                            "idauditoria," & _
                                            "idcompensacion," & _
                                            "idliquidacion," & _
                                            "idempresa," & _
                                            "idfinanciamiento," & _
                                            "idcredito," & _
                                            "es_detraccion,flag_fondo_garantia," & _
                                            "idprovision_ref)" & _
                                            "VALUES ('" & x.IdProvision & "','" & item & "'," & _
                                    "" & IIf(x.Codigo_Banco = "", "NULL", "@codigo_banco" & cantidad) & "," & _
                                    "" & IIf(x.Cuenta_Banco = "", "NULL", "@cuenta_banco" & cantidad) & "," & _
                                    "" & IIf(Not Chequera, "NULL", "'" & Secuencia & "'") & "," & _
                                    "" & IIf(Cheque = 0, "NULL", "'" & Cheque & "'") & "," & _
                                    "@tipo_pago" & cantidad & ",'"
                            ' These Add calls mirror the IIf tests above. A placeholder written
                            ' into the INSERT without a matching parameter would make the batch
                            ' fail when executed.
                            If x.Codigo_Banco <> "" Then parametros.Add(New KeyValuePair(Of String, String)("@codigo_banco" & cantidad, x.Codigo_Banco))
                            If x.Cuenta_Banco <> "" Then parametros.Add(New KeyValuePair(Of String, String)("@cuenta_banco" & cantidad, x.Cuenta_Banco))
                            parametros.Add(New KeyValuePair(Of String, String)("@tipo_pago" & cantidad, "" & x.Tipo_Pago))
                            ' Only the date part is kept. MiFecha turns it into the literal placed
                            ' between the quote opened at the end of the previous fragment and the
                            ' one that follows.
                            Dim Fecha As DateTime = x.Fecha
                            ' Fixed values are written for flag_repuesto 'N', a_cobrar 'N',
                            ' a_pagar 'S', flag_contabilizado 'N' and aplico_retencion 'N'.
                            ' Amounts and the exchange rate are inlined through their default
                            ' string conversion, and idempresa comes from the idempresa
                            ' application setting, read once per entry.
                            query = query & MiFecha(Fecha.Date) & "','" & x.Importe & "'," & _
                                    "'" & x.Importe_Soles & "','" & x.Importe_Dolares & "'," & _
                                    "'" & x.Tipo_Cambio & "','N','N','S'," & _
                                    "@dtc" & cantidad & ",'N'," & _
                                    "'N',@moneda" & cantidad & "," & _
                                    "'" & x.IdAuditoria & "'," & _
                                    "" & IIf(IdCompensacion = 0, "NULL", "'" & IdCompensacion & "'") & "," & _
                                    "" & IIf(IdLiquidacion = 0, "NULL", "'" & IdLiquidacion & "'") & "," & _
                                    "'" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'," & _
                                    "" & IIf(IdFinanciamiento = 0, "NULL", "'" & IdFinanciamiento & "'") & "," & _
                                    "" & IIf(IdCredito = 0, "NULL", "'" & IdCredito & "'") & "," & _
                                    "@es_detraccion" & cantidad & ",@flag_fondo_garantia" & cantidad & "," & _
                                    "" & IIf(IdProvision_Ref = 0, "NULL", "'" & IdProvision_Ref & "'") & "); "
                            ' Each value is concatenated onto an empty string, so every parameter
                            ' is sent as text, leaving any conversion to the column type to the
                            ' database.
                            parametros.Add(New KeyValuePair(Of String, String)("@dtc" & cantidad, "" & x.DTC))
                            parametros.Add(New KeyValuePair(Of String, String)("@moneda" & cantidad, "" & x.Moneda))
                            parametros.Add(New KeyValuePair(Of String, String)("@es_detraccion" & cantidad, "" & x.Es_Detraccion))
                            parametros.Add(New KeyValuePair(Of String, String)("@flag_fondo_garantia" & cantidad, "" & x.Flag_Fondo_Garantia))

                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Next
            End If
            ' An empty or Nothing list leaves query empty and counts as success without touching
            ' the database.
            If query = "" Then
                Return True
            Else
                ' The whole batch runs as one command on the caller's transaction, and every
                ' collected parameter is added as an input of type String.
                cmd = Db.GetSqlStringCommand(query)
                cmd.CommandTimeout = 100000000
                For Each p As KeyValuePair(Of String, String) In parametros
                    Db.AddInParameter(cmd, p.Key, DbType.String, p.Value)
                Next
                ' ExecuteNonQuery returns the rows affected by all statements together, so with
                ' three entries any total of three or more counts as success.
                Return Db.ExecuteNonQuery(cmd, transaction) >= cantidad
            End If
        Catch ex As Exception
            ' Any failure, including a database error, is rethrown as a plain Exception carrying
            ' only the original message.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Same contract as the overload above, but without idcredito, flag_fondo_garantia and
    ''' idprovision_ref. Secuencia is taken from each entry's own Secuencia rather than from a
    ''' shared argument, and is still written only when Chequera is True.
    ''' </summary>
    Public Shared Function Nuevo_Movimiento(ByVal BE As List(Of Provision_BE.MovimientoBE), ByVal Cheque As Integer, ByVal IdCompensacion As Integer, _
                                  ByVal IdLiquidacion As Integer, ByVal IdFinanciamiento As Integer, ByVal Chequera As Boolean, ByVal transaction As DbTransaction) As Boolean
        Dim Db As Database
        Dim cmd As DbCommand
        Db = New SqlDatabase(Conexion)

        Dim cantidad As Integer = 0
        Dim item As Integer = 0
        Dim SelectQuery As String = ""
        Dim query As String
        Dim parametros As New List(Of KeyValuePair(Of String, String))
        Dim ultimoMovimiento As New Dictionary(Of Integer, Integer)
        Try

            query = ""
            If Not IsNothing(BE) Then
                For Each x As Provision_BE.MovimientoBE In BE
                    If x.IdAuditoria = 0 Then
                        x.IdAuditoria = Auditoria_DAO.Nuevo("MOVIMIENTO_PROVISION", transaction)
                    End If
                    If x.IdAuditoria > 0 Then
                        ' Unlike the other overload, the audit text never falls back to empty.
                        ' With no positive cheque, compensation or liquidation id it uses the
                        ' financing text, even when IdFinanciamiento is 0.
                        If Auditoria_DAO.Nuevo_Movimientos(x.IdAuditoria, 1, IIf(Cheque > 0, "CANCELACION CON UN EGRESO Nº " & Cheque, IIf(IdCompensacion > 0, "CANCELACION CON UNA COMPENSACION Nº " & IdCompensacion, IIf(IdLiquidacion > 0, "CANCELACION CON UNA LIQUIDACION Nº " & IdLiquidacion, _
                                                                          "CANCELACION CON UN FINANCINANCIAMIENTO Nº " & IdFinanciamiento))), transaction) Then
                            cantidad += 1
                            ' This overload looks up the last stored movement for every entry, not
                            ' once per run of the same provision, and goes past a number already
                            ' given to an earlier entry of this list, whose insert is still queued.
                            SelectQuery = "SELECT TOP 1 movimiento FROM movimiento_provision " & _
                                          "WHERE idprovision='" & x.IdProvision & "' " & _
                                          "ORDER BY movimiento DESC"

                            cmd = Db.GetSqlStringCommand(SelectQuery)
                            cmd.CommandTimeout = 100000000
                            ' The lookup is read inside the caller's transaction. With no stored
                            ' rows for the provision the candidate is 1; otherwise it is the
                            ' stored maximum plus one.
                            Using reader As DbDataReader = Db.ExecuteReader(cmd, transaction)
                                If reader.HasRows Then
                                    While reader.Read
                                        item = reader("movimiento") + 1
                                    End While
                                Else
                                    item = 1
                                End If
                            End Using
                            ' The candidate from the query is passed with the shared dictionary to
                            ' Util.SiguienteEnLote, and its result is what the INSERT stores.
                            item = Util.SiguienteEnLote(ultimoMovimiento, x.IdProvision, item)
                            cmd.Dispose()
                            SelectQuery = ""
                            ' The column list differs from the first overload: es_detraccion sits
                            ' right after moneda, and the list ends at idfinanciamiento.
                            query = query & _
                                    "INSERT INTO movimiento_provision (" & _
                                            "idprovision,movimiento," & _
                                            "codigo_banco," & _
                                            "cuenta_banco," & _
                                            "secuencia," & _
                                            "cheque," & _
                                            "tipo_pago,fecha,importe," & _
                                            "importe_soles,importe_dolares," & _
                                            "tipo_cambio,flag_repuesto,a_cobrar,a_pagar," & _
                                            "dtc,flag_contabilizado," & _
                                            "aplico_retencion,moneda,es_detraccion," & _
                                            "idauditoria," & _
                                            "idcompensacion," & _
                                            "idliquidacion," & _
                                            "idempresa," & _
                                            "idfinanciamiento)" & _
                                            "VALUES ('" & x.IdProvision & "','" & item & "'," & _
                                    "" & IIf(x.Codigo_Banco = "", "NULL", "@codigo_banco" & cantidad) & "," & _
                                    "" & IIf(x.Cuenta_Banco = "", "NULL", "@cuenta_banco" & cantidad) & "," & _
                                    "" & IIf(Not Chequera, "NULL", "'" & x.Secuencia & "'") & "," & _
                                    "" & IIf(Cheque = 0, "NULL", "'" & Cheque & "'") & "," & _
                                    "@tipo_pago" & cantidad & ",'"
                            If x.Codigo_Banco <> "" Then parametros.Add(New KeyValuePair(Of String, String)("@codigo_banco" & cantidad, x.Codigo_Banco))
                            If x.Cuenta_Banco <> "" Then parametros.Add(New KeyValuePair(Of String, String)("@cuenta_banco" & cantidad, x.Cuenta_Banco))
                            parametros.Add(New KeyValuePair(Of String, String)("@tipo_pago" & cantidad, "" & x.Tipo_Pago))
                            Dim Fecha As DateTime = x.Fecha
                            ' The literal layout matches the first overload up to moneda, except
                            ' that @es_detraccion follows it directly and no credit,
                            ' guarantee-fund or reference columns are filled.
                            query = query & MiFecha(Fecha.Date) & "','" & x.Importe & "'," & _
                                    "'" & x.Importe_Soles & "','" & x.Importe_Dolares & "'," & _
                                    "'" & x.Tipo_Cambio & "','N','N','S'," & _
                                    "@dtc" & cantidad & ",'N'," & _
                                    "'N',@moneda" & cantidad & ",@es_detraccion" & cantidad & "," & _
                                    "'" & x.IdAuditoria & "'," & _
                                    "" & IIf(IdCompensacion = 0, "NULL", "'" & IdCompensacion & "'") & "," & _
                                    "" & IIf(IdLiquidacion = 0, "NULL", "'" & IdLiquidacion & "'") & "," & _
                                    "'" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'," & _
                                    "" & IIf(IdFinanciamiento = 0, "NULL", "'" & IdFinanciamiento & "'") & "); "
                            ' Parameter names again carry the cantidad suffix so entries in one
                            ' batch do not collide. The set must match the placeholders written
                            ' into this entry's INSERT.
                            parametros.Add(New KeyValuePair(Of String, String)("@dtc" & cantidad, "" & x.DTC))
                            parametros.Add(New KeyValuePair(Of String, String)("@moneda" & cantidad, "" & x.Moneda))
                            parametros.Add(New KeyValuePair(Of String, String)("@es_detraccion" & cantidad, "" & x.Es_Detraccion))

                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Next
            End If
            ' As in the first overload, an empty or Nothing list returns True without sending any
            ' command.
            If query = "" Then
                Return True
            Else
                cmd = Db.GetSqlStringCommand(query)
                cmd.CommandTimeout = 100000000
                For Each p As KeyValuePair(Of String, String) In parametros
                    Db.AddInParameter(cmd, p.Key, DbType.String, p.Value)
                Next
                ' Success is judged as in the first overload: the total of affected rows must be
                ' at least the number of entries queued.
                Return Db.ExecuteNonQuery(cmd, transaction) >= cantidad
            End If
        Catch ex As Exception
            ' Errors are rewrapped the same way, keeping only the message text.
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
