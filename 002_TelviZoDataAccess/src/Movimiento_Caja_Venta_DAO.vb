' Reads and writes rows of movimiento_cajaventa, keyed by company, bank code, bank account and
' sequence number. NuevoSalida also writes matching movimiento_documento_caja rows in the same
' batch. Every query is scoped to the codigo_empresa app setting, and every parameter passes
' through AgregarParametro as ANSI text. New rows take the current highest
' secuencia_movimientocaja for the account plus one, so that lookup must run before each insert.
' The transactional Actualiza deletes the linked automatic row and then calls the transactional
' Nuevo to write its replacement, while Anula zeroes that row instead of removing it. Database
' errors are rethrown as plain Exceptions that carry only the original message.
Imports TelviZo.BusinessEntities
Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' All members are Shared and each builds its own SqlDatabase from General.Conexion, so the class
''' keeps no state between calls. The overloads taking a DbTransaction rely on the caller's
''' transaction for their connection and their atomicity.
''' </summary>
Public Class Movimiento_Caja_Venta_DAO
    ''' <summary>
    ''' Returns one bank account's movements in a date range, preceded by a synthetic opening row,
    ''' with a running balance in the added campo_calculado column. The opening balance comes from a
    ''' second query over all earlier movements. For example, prior income 100 and expense 30 give
    ''' an opening row with ingreso 100, egreso 30 and balance 70; a following income of 50 then
    ''' shows 120, and a later expense of 20 shows 100.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Fecha_Incio As DateTime, ByVal Fecha_Fin As DateTime) As DataTable
        ' Amounts in currency '02' are multiplied by the row's tipo_cambio, and other currencies
        ' are taken as stored; importe 10 at tipo_cambio 3.5 yields 35. Each row fills only
        ' ingreso or egreso according to its movement type, and the other column is 0.0. documento
        ' prefixes d.documento with one of two codes per document type, chosen by flag_docmanual.
        ' An unlisted code or no joined document gives no prefix, and under SQL Server's default
        ' settings the concatenation is then NULL.
        Dim sqlCommand As String = "SELECT a.secuencia_movimientocaja,a.flag_automatico,a.fecha,a.glosa,b.abreviado AS movcaja,c.abreviado AS mon,a.tipo_cambio,a.importe,b.ingreso_egreso,ingreso=CASE WHEN b.ingreso_egreso='I' THEN CASE WHEN a.codigo_moneda='02' THEN a.importe*a.tipo_cambio ELSE a.importe END ELSE 0.0 END,egreso=CASE WHEN b.ingreso_egreso='E' THEN CASE WHEN a.codigo_moneda='02' THEN a.importe*a.tipo_cambio ELSE a.importe END ELSE 0.0 END," & _
                                   "documento=CASE d.codigo_documento " & _
                                       "WHEN '000' THEN CASE WHEN d.flag_docmanual='S' THEN 'GC' ELSE 'TG' END " & _
                                       "WHEN '001' THEN CASE WHEN d.flag_docmanual='S' THEN 'FT' ELSE 'TF' END " & _
                                       "WHEN '002' THEN CASE WHEN d.flag_docmanual='S' THEN 'BV' ELSE 'TB' END " & _
                                       "WHEN '003' THEN CASE WHEN d.flag_docmanual='S' THEN 'NC' ELSE 'TN' END " & _
                                   "END + ' ' + " & _
                                   " d.documento " & _
                                "FROM movimiento_cajaventa a LEFT JOIN m_tipo_movimientocaja b ON a.codigo_tipo_movimientocaja=b.codigo_tipo_movimientocaja " & _
                                "LEFT JOIN m_moneda c ON a.codigo_moneda=c.codigo_moneda " & _
                                "LEFT JOIN cabecera_documento_caja d ON a.codigo_empresa=d.codigo_empresa AND a.codigo_movimiento_caja=d.codigo_movimiento_caja " & _
                                "WHERE a.codigo_banco=@codigo_banco AND a.cuenta_banco=@cuenta_banco AND a.codigo_empresa=@codigo_empresa AND a.fecha BETWEEN @fecha_inicio AND @fecha_fin " & _
                                "ORDER BY a.secuencia_movimientocaja ASC"

        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim sqlstringCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        AgregarParametro(db, sqlstringCommand, "@codigo_banco", Codigo_Banco)
        AgregarParametro(db, sqlstringCommand, "@cuenta_banco", Cuenta_Banco)
        ' The company filter is never a caller argument; here and in every other method it comes
        ' from the codigo_empresa app setting.
        AgregarParametro(db, sqlstringCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        AgregarParametro(db, sqlstringCommand, "@fecha_inicio", Definiciones.MiFecha(Fecha_Incio.Date))
        ' The start bound is midnight of the start date and the end bound is 23:59 of the end
        ' date, so BETWEEN takes in the end day's movements up to that minute.
        AgregarParametro(db, sqlstringCommand, "@fecha_fin", Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)))

        Dim dt As New DataTable
        Dim DtAnterior As New DataTable
        ' uSaldo, uIngresos and uEgresos accumulate the totals before the period. uSaldo is then
        ' reused as the running balance carried from row to row.
        Dim uSaldo As Decimal = 0
        Dim uIngresos As Decimal = 0
        Dim uEgresos As Decimal = 0
        Dim dc As New DataColumn
        Try
            ' The timeout is 100,000,000 seconds, and the same value is set on every command in
            ' this class except those in NuevoSalida and ListarTodos_EnviarCentral.
            sqlstringCommand.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(sqlstringCommand).Tables(0)

            sqlCommand = ""
            sqlstringCommand.Dispose()

            ' Repeats the first query's currency conversion but takes every movement before the
            ' start date with no lower bound, so the opening balance covers the account's whole
            ' history.
            sqlCommand = "SELECT a.secuencia_movimientocaja,b.ingreso_egreso,ingreso=CASE WHEN b.ingreso_egreso='I' THEN CASE WHEN a.codigo_moneda='02' THEN a.importe*a.tipo_cambio ELSE a.importe END ELSE 0.0 END,egreso=CASE WHEN b.ingreso_egreso='E' THEN CASE WHEN a.codigo_moneda='02' THEN a.importe*a.tipo_cambio ELSE a.importe END ELSE 0.0 END " & _
                                   "FROM movimiento_cajaventa a LEFT JOIN m_tipo_movimientocaja b ON a.codigo_tipo_movimientocaja=b.codigo_tipo_movimientocaja " & _
                                    "WHERE a.codigo_banco=@codigo_banco AND a.cuenta_banco=@cuenta_banco AND a.codigo_empresa=@codigo_empresa AND a.fecha<@fecha_inicio"
            sqlstringCommand = db.GetSqlStringCommand(sqlCommand)
            AgregarParametro(db, sqlstringCommand, "@codigo_banco", Codigo_Banco)
            AgregarParametro(db, sqlstringCommand, "@cuenta_banco", Cuenta_Banco)
            AgregarParametro(db, sqlstringCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
            AgregarParametro(db, sqlstringCommand, "@fecha_inicio", Definiciones.MiFecha(Fecha_Incio.Date))
            sqlstringCommand.CommandTimeout = 100000000
            DtAnterior = db.ExecuteDataSet(sqlstringCommand).Tables(0)
            ' Type 'I' adds to income and to the balance, type 'E' adds to expense and subtracts
            ' from the balance, and any other type is ignored.
            For Each dr As DataRow In DtAnterior.Rows
                If dr.Item("ingreso_egreso") = "I" Then
                    uIngresos += dr.Item("ingreso")
                    uSaldo += dr.Item("ingreso")
                ElseIf dr.Item("ingreso_egreso") = "E" Then
                    uEgresos += dr.Item("egreso")
                    uSaldo -= dr.Item("egreso")
                End If
            Next
            ' campo_calculado is added after the fill because neither query returns it; it holds
            ' the running balance shown on each row.
            dc = New DataColumn
            dc.DataType = System.Type.GetType("System.Decimal")
            dc.ColumnName = "campo_calculado"
            dt.Columns.Add(dc)

            ' The opening row fills only the columns set below, and the rest stay DBNull. Its
            ' empty ingreso_egreso lets the balance loop pass it through with its stored balance
            ' unchanged.
            Dim drAux As DataRow = dt.NewRow
            drAux.Item("secuencia_movimientocaja") = 0
            drAux.Item("glosa") = "ULTIMO SALDO"
            drAux.Item("ingreso_egreso") = ""
            drAux.Item("campo_calculado") = uSaldo
            drAux.Item("ingreso") = uIngresos
            drAux.Item("egreso") = uEgresos
            ' Inserting at index 0 makes the balance loop start from the opening row, and the
            ' period rows keep the ascending sequence order of the query.
            dt.Rows.InsertAt(drAux, 0)
            ' Marks the inserted row as Unchanged, so the returned table reports no pending
            ' inserts.
            dt.AcceptChanges()

            ' Each row's balance is the carried balance plus its ingreso or minus its egreso, and
            ' that result is carried to the next row. On the first pass the opening row sets
            ' uSaldo to its own stored value.
            For Each dr As DataRow In dt.Rows
                If dr.Item("ingreso_egreso") = "I" Then
                    dr.Item("campo_calculado") = uSaldo + dr.Item("ingreso")
                ElseIf dr.Item("ingreso_egreso") = "E" Then
                    dr.Item("campo_calculado") = uSaldo - dr.Item("egreso")
                End If
                uSaldo = dr.Item("campo_calculado")
            Next
            dt.AcceptChanges()

            Return dt
        Catch ex As Exception
            ' Callers get a plain Exception holding only the original message, as in every method
            ' of this class.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one movement with flag_automatico 'N' and its bank-transfer fields, outside any
    ''' transaction. Returns True only when exactly one row is inserted.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Movimiento_Caja_Venta_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sqlCommand As String = ""
        Dim sqlstringCommand As DbCommand
        Dim codigoCaja As Integer = 0

        Try
            ' The next sequence number is the highest existing secuencia_movimientocaja for this
            ' company, bank and account plus one. A highest of 41 gives 42, and no rows gives 1.
            ' The lookup and the insert are separate commands with no transaction around them.
            sqlCommand = "SELECT TOP 1 secuencia_movimientocaja FROM movimiento_cajaventa WHERE codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND codigo_empresa=@codigo_empresa ORDER BY secuencia_movimientocaja DESC"

            sqlstringCommand = db.GetSqlStringCommand(sqlCommand)
            AgregarParametro(db, sqlstringCommand, "@codigo_banco", BE.Codigo_Banco)
            AgregarParametro(db, sqlstringCommand, "@cuenta_banco", BE.Cuenta_Banco)
            AgregarParametro(db, sqlstringCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
            sqlstringCommand.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(sqlstringCommand)
                If dr.HasRows Then
                    While dr.Read
                        ' TOP 1 with descending order returns at most one row, so this body runs
                        ' once when the account has movements.
                        codigoCaja = dr("secuencia_movimientocaja") + 1
                    End While
                Else
                    codigoCaja = 1
                End If
                dr.Close()
            End Using
            sqlstringCommand.Dispose()

            sqlCommand = ""
            ' flag_automatico is written as the literal 'N', whereas the transactional overload
            ' writes 'S'.
            sqlCommand = "INSERT INTO movimiento_cajaventa (codigo_empresa,codigo_banco,cuenta_banco,secuencia_movimientocaja,fecha,glosa,codigo_moneda,codigo_tipo_movimientocaja,transferencia_codigo_banco,transferencia_cuenta_banco,tipo_cambio,indicador,importe,fecha_creacion,usuario_creacion,maquina_creacion,flag_automatico,flag_transferencia_banco) VALUES (" _
                                    & "@codigo_empresa,@codigo_banco,@cuenta_banco,@secuencia_movimientocaja,@fecha,@glosa,@codigo_moneda,@codigo_tipo_movimientocaja,@transferencia_codigo_banco,@transferencia_cuenta_banco,@tipo_cambio,@indicador,@importe,@fecha_creacion,@usuario_creacion,@maquina_creacion,'N',@flag_transferencia_banco)"

            sqlstringCommand = db.GetSqlStringCommand(sqlCommand)
            AgregarParametro(db, sqlstringCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
            AgregarParametro(db, sqlstringCommand, "@codigo_banco", BE.Codigo_Banco)
            AgregarParametro(db, sqlstringCommand, "@cuenta_banco", BE.Cuenta_Banco)
            AgregarParametro(db, sqlstringCommand, "@secuencia_movimientocaja", codigoCaja)
            AgregarParametro(db, sqlstringCommand, "@fecha", Definiciones.MiFecha(BE.Fecha.Date))
            AgregarParametro(db, sqlstringCommand, "@glosa", BE.Glosa)
            AgregarParametro(db, sqlstringCommand, "@codigo_moneda", BE.Codigo_Moneda)
            AgregarParametro(db, sqlstringCommand, "@codigo_tipo_movimientocaja", BE.Codigo_Tipo_MovimientoCaja)
            AgregarParametro(db, sqlstringCommand, "@transferencia_codigo_banco", BE.Transferencia_Codigo_Banco)
            AgregarParametro(db, sqlstringCommand, "@transferencia_cuenta_banco", BE.Transferencia_Cuenta_Banco)
            AgregarParametro(db, sqlstringCommand, "@tipo_cambio", BE.Tipo_Cambio)
            AgregarParametro(db, sqlstringCommand, "@indicador", BE.Indicador)
            AgregarParametro(db, sqlstringCommand, "@importe", BE.Importe)
            ' The creation audit columns take the current time, the usuario_id app setting and
            ' Definiciones.Maquina().
            AgregarParametro(db, sqlstringCommand, "@fecha_creacion", Definiciones.MiFecha(Now))
            AgregarParametro(db, sqlstringCommand, "@usuario_creacion", ConfigurationManager.AppSettings("usuario_id"))
            AgregarParametro(db, sqlstringCommand, "@maquina_creacion", Definiciones.Maquina())
            AgregarParametro(db, sqlstringCommand, "@flag_transferencia_banco", BE.Flag_Transferencia_Banco)
            sqlstringCommand.CommandTimeout = 100000000
            ' True only when the insert reports exactly one affected row.
            Return (db.ExecuteNonQuery(sqlstringCommand) = 1)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a movement with flag_automatico 'S', linked to Codigo_Movimiento_Caja, inside the
    ''' caller's transaction, so the numbering lookup and the insert share its connection. It writes
    ''' no transfer fields and always stores flag_transferencia_banco as 'N'. A Nothing BE, or an
    ''' importe of zero or less, returns True without writing, so both cases count as success for
    ''' the caller.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Movimiento_Caja_Venta_BE, ByVal Codigo_Movimiento_Caja As Integer, ByVal transaction As DbTransaction) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sqlCommand As String = ""
        Dim sqlstringCommand As DbCommand
        Dim codigoCaja As Integer = 0

        Try
            If Not IsNothing(BE) Then
                '* REGISTRAR DETALLE APERTURA
                If Convert.ToDouble(BE.Importe) <= 0 Then Return True
                'Obteniendo el maximo codigo
                sqlCommand = "SELECT TOP 1 secuencia_movimientocaja FROM movimiento_cajaventa WHERE codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND codigo_empresa=@codigo_empresa ORDER BY secuencia_movimientocaja DESC"

                sqlstringCommand = db.GetSqlStringCommand(sqlCommand)
                AgregarParametro(db, sqlstringCommand, "@codigo_banco", BE.Codigo_Banco)
                AgregarParametro(db, sqlstringCommand, "@cuenta_banco", BE.Cuenta_Banco)
                AgregarParametro(db, sqlstringCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
                sqlstringCommand.CommandTimeout = 100000000
                ' Running on the transaction lets the lookup see changes made earlier in that
                ' transaction, such as the delete done by the transactional Actualiza.
                Using dr As DbDataReader = db.ExecuteReader(sqlstringCommand, transaction)
                    If dr.HasRows Then
                        While dr.Read
                            codigoCaja = dr("secuencia_movimientocaja") + 1
                        End While
                    Else
                        codigoCaja = 1
                    End If
                    dr.Close()
                End Using
                sqlstringCommand.Dispose()

                sqlCommand = ""
                ' codigo_movimiento_caja is stored from the argument; Actualiza and Anula use that
                ' link later to find this row.
                sqlCommand = "INSERT INTO movimiento_cajaventa (codigo_empresa,codigo_banco,cuenta_banco,secuencia_movimientocaja,fecha,glosa,codigo_moneda,codigo_tipo_movimientocaja,codigo_movimiento_caja,tipo_cambio,indicador,importe,fecha_creacion,usuario_creacion,maquina_creacion,flag_automatico,flag_transferencia_banco) VALUES (" _
                                        & "@codigo_empresa,@codigo_banco,@cuenta_banco,@secuencia_movimientocaja,@fecha,@glosa,@codigo_moneda,@codigo_tipo_movimientocaja,@codigo_movimiento_caja,@tipo_cambio,@indicador,@importe,@fecha_creacion,@usuario_creacion,@maquina_creacion,'S','N')"

                sqlstringCommand = db.GetSqlStringCommand(sqlCommand)
                AgregarParametro(db, sqlstringCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
                AgregarParametro(db, sqlstringCommand, "@codigo_banco", BE.Codigo_Banco)
                AgregarParametro(db, sqlstringCommand, "@cuenta_banco", BE.Cuenta_Banco)
                AgregarParametro(db, sqlstringCommand, "@secuencia_movimientocaja", codigoCaja)
                AgregarParametro(db, sqlstringCommand, "@fecha", Definiciones.MiFecha(BE.Fecha.Date))
                AgregarParametro(db, sqlstringCommand, "@glosa", BE.Glosa)
                AgregarParametro(db, sqlstringCommand, "@codigo_moneda", BE.Codigo_Moneda)
                AgregarParametro(db, sqlstringCommand, "@codigo_tipo_movimientocaja", BE.Codigo_Tipo_MovimientoCaja)
                AgregarParametro(db, sqlstringCommand, "@codigo_movimiento_caja", Codigo_Movimiento_Caja)
                AgregarParametro(db, sqlstringCommand, "@tipo_cambio", BE.Tipo_Cambio)
                AgregarParametro(db, sqlstringCommand, "@indicador", BE.Indicador)
                AgregarParametro(db, sqlstringCommand, "@importe", BE.Importe)
                AgregarParametro(db, sqlstringCommand, "@fecha_creacion", Definiciones.MiFecha(Now))
                AgregarParametro(db, sqlstringCommand, "@usuario_creacion", ConfigurationManager.AppSettings("usuario_id"))
                AgregarParametro(db, sqlstringCommand, "@maquina_creacion", Definiciones.Maquina())
                sqlstringCommand.CommandTimeout = 100000000
                ' True only when exactly one row is inserted. Commit or rollback is left to the
                ' owner of the transaction.
                Return (db.ExecuteNonQuery(sqlstringCommand, transaction) = 1)
            Else
                Return True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one movement by company, bank, account and sequence number, mapping NULL columns to 0,
    ''' Nothing, empty strings, and 'N' for the transfer flag. When nothing matches it returns a new
    ''' entity whose Secuencia_MovimientoCaja is 0, never Nothing, so callers test that field to
    ''' detect a missing row.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Secuencia_MovimientoCaja As Integer) As Movimiento_Caja_Venta_BE
        Dim Movimiento_Caja_Venta_BE As Movimiento_Caja_Venta_BE
        Dim db As SqlDatabase

        Dim sqlCommand As String = "SELECT secuencia_movimientocaja,fecha,glosa,indicador,codigo_tipo_movimientocaja,codigo_moneda,tipo_cambio,importe,flag_transferencia_banco,transferencia_codigo_banco,transferencia_cuenta_banco FROM movimiento_cajaventa WHERE secuencia_movimientocaja=@secuencia_movimientocaja AND codigo_empresa=@codigo_empresa AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco"
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim sqlstringCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        AgregarParametro(db, sqlstringCommand, "@secuencia_movimientocaja", Secuencia_MovimientoCaja)
        AgregarParametro(db, sqlstringCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        AgregarParametro(db, sqlstringCommand, "@codigo_banco", Codigo_Banco)
        AgregarParametro(db, sqlstringCommand, "@cuenta_banco", Cuenta_Banco)
        Movimiento_Caja_Venta_BE = New Movimiento_Caja_Venta_BE
        Try
            sqlstringCommand.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(sqlstringCommand)
                If dr.HasRows Then
                    ' Should several rows match, each one overwrites the same entity and the last
                    ' row read wins.
                    While dr.Read
                        Movimiento_Caja_Venta_BE.Secuencia_MovimientoCaja = IIf(IsDBNull(dr("secuencia_movimientocaja")), 0, dr("secuencia_movimientocaja"))
                        Movimiento_Caja_Venta_BE.Fecha = IIf(IsDBNull(dr("fecha")), Nothing, dr("fecha"))
                        Movimiento_Caja_Venta_BE.Glosa = IIf(IsDBNull(dr("glosa")), "", dr("glosa"))
                        Movimiento_Caja_Venta_BE.Indicador = IIf(IsDBNull(dr("indicador")), 0, dr("indicador"))
                        Movimiento_Caja_Venta_BE.Codigo_Tipo_MovimientoCaja = IIf(IsDBNull(dr("codigo_tipo_movimientocaja")), "", dr("codigo_tipo_movimientocaja"))
                        Movimiento_Caja_Venta_BE.Codigo_Moneda = IIf(IsDBNull(dr("codigo_moneda")), "", dr("codigo_moneda"))
                        Movimiento_Caja_Venta_BE.Tipo_Cambio = IIf(IsDBNull(dr("tipo_cambio")), 0.0, dr("tipo_cambio"))
                        Movimiento_Caja_Venta_BE.Importe = IIf(IsDBNull(dr("importe")), 0.0, dr("importe"))
                        Movimiento_Caja_Venta_BE.Flag_Transferencia_Banco = IIf(IsDBNull(dr("flag_transferencia_banco")), "N", dr("flag_transferencia_banco"))
                        Movimiento_Caja_Venta_BE.Transferencia_Codigo_Banco = IIf(IsDBNull(dr("transferencia_codigo_banco")), "", dr("transferencia_codigo_banco"))
                        Movimiento_Caja_Venta_BE.Transferencia_Cuenta_Banco = IIf(IsDBNull(dr("transferencia_cuenta_banco")), "", dr("transferencia_cuenta_banco"))
                    End While
                    Return Movimiento_Caja_Venta_BE
                End If
            End Using
            Movimiento_Caja_Venta_BE.Secuencia_MovimientoCaja = 0
            Return Movimiento_Caja_Venta_BE

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the editable columns and the update audit fields of the movement identified by
    ''' company, bank, account and BE.Secuencia_MovimientoCaja. flag_automatico,
    ''' codigo_movimiento_caja and the creation audit fields are left untouched. Returns True only
    ''' when exactly one row is updated, so an unknown key gives False.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Movimiento_Caja_Venta_BE) As Boolean
        Dim sqlCommand As String = "UPDATE movimiento_cajaventa SET fecha=@fecha,glosa=@glosa,codigo_moneda=@codigo_moneda,codigo_tipo_movimientocaja=@codigo_tipo_movimientocaja,tipo_cambio=@tipo_cambio,indicador=@indicador,importe=@importe,flag_transferencia_banco=@flag_transferencia_banco,transferencia_codigo_banco=@transferencia_codigo_banco,transferencia_cuenta_banco=@transferencia_cuenta_banco,fecha_actualizacion=@fecha_actualizacion,usuario_actualizacion=@usuario_actualizacion,maquina_actualizacion=@maquina_actualizacion WHERE secuencia_movimientocaja=@secuencia_movimientocaja AND codigo_empresa=@codigo_empresa AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco"
        Dim db As SqlDatabase

        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim sqlstringCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        AgregarParametro(db, sqlstringCommand, "@fecha", Definiciones.MiFecha(BE.Fecha.Date))
        AgregarParametro(db, sqlstringCommand, "@glosa", BE.Glosa)
        AgregarParametro(db, sqlstringCommand, "@codigo_moneda", BE.Codigo_Moneda)
        AgregarParametro(db, sqlstringCommand, "@codigo_tipo_movimientocaja", BE.Codigo_Tipo_MovimientoCaja)
        AgregarParametro(db, sqlstringCommand, "@tipo_cambio", BE.Tipo_Cambio)
        AgregarParametro(db, sqlstringCommand, "@indicador", BE.Indicador)
        AgregarParametro(db, sqlstringCommand, "@importe", BE.Importe)
        AgregarParametro(db, sqlstringCommand, "@flag_transferencia_banco", BE.Flag_Transferencia_Banco)
        AgregarParametro(db, sqlstringCommand, "@transferencia_codigo_banco", BE.Transferencia_Codigo_Banco)
        AgregarParametro(db, sqlstringCommand, "@transferencia_cuenta_banco", BE.Transferencia_Cuenta_Banco)
        AgregarParametro(db, sqlstringCommand, "@fecha_actualizacion", Definiciones.MiFecha(Now))
        AgregarParametro(db, sqlstringCommand, "@usuario_actualizacion", ConfigurationManager.AppSettings("usuario_id"))
        AgregarParametro(db, sqlstringCommand, "@maquina_actualizacion", Definiciones.Maquina())
        AgregarParametro(db, sqlstringCommand, "@secuencia_movimientocaja", BE.Secuencia_MovimientoCaja)
        AgregarParametro(db, sqlstringCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        AgregarParametro(db, sqlstringCommand, "@codigo_banco", BE.Codigo_Banco)
        AgregarParametro(db, sqlstringCommand, "@cuenta_banco", BE.Cuenta_Banco)
        Try
            sqlstringCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(sqlstringCommand) = 1)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the automatic movement linked to a cash movement, inside the caller's transaction.
    ''' It deletes every row for that link with type '001' and indicador '1', then inserts BE
    ''' through the transactional Nuevo.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Movimiento_Caja_Venta_BE, ByVal Codigo_Movimiento_Caja As Integer, ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal transaction As DbTransaction) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sqlstringCommand As DbCommand
        Dim sqlCommand As String = ""
        Try
            sqlCommand = ""
            ' The delete's affected count is ignored, so this step succeeds whether zero, one or
            ' several linked rows existed.
            sqlCommand = "DELETE FROM movimiento_cajaventa WHERE codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND codigo_empresa=@codigo_empresa AND codigo_movimiento_caja=@codigo_movimiento_caja AND codigo_tipo_movimientocaja='001' AND indicador='1'"
            sqlstringCommand = db.GetSqlStringCommand(sqlCommand)
            AgregarParametro(db, sqlstringCommand, "@codigo_banco", Codigo_Banco)
            AgregarParametro(db, sqlstringCommand, "@cuenta_banco", Cuenta_Banco)
            AgregarParametro(db, sqlstringCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
            AgregarParametro(db, sqlstringCommand, "@codigo_movimiento_caja", Codigo_Movimiento_Caja)
            sqlstringCommand.CommandTimeout = 100000000
            db.ExecuteNonQuery(sqlstringCommand, transaction)
            ' The delete uses the Codigo_Banco and Cuenta_Banco arguments, while the insert uses
            ' BE's own bank and account, so the two must agree for the row to be replaced on the
            ' same account. When Nuevo skips the insert for a Nothing BE or an importe of zero or
            ' less, the linked row stays deleted and True is returned.
            Return Nuevo(BE, Codigo_Movimiento_Caja, transaction)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes one movement by its four-column key and returns True only when exactly one row is
    ''' removed.
    ''' </summary>
    Public Shared Function Elimina(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Secuencia_MovimientoCaja As Integer) As Boolean
        Dim sqlCommand As String = "DELETE FROM movimiento_cajaventa WHERE secuencia_movimientocaja=@secuencia_movimientocaja AND codigo_empresa=@codigo_empresa AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco"
        Dim db As SqlDatabase

        db = New SqlDatabase(General.Conexion)
        Dim sqlstringCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        AgregarParametro(db, sqlstringCommand, "@secuencia_movimientocaja", Secuencia_MovimientoCaja)
        AgregarParametro(db, sqlstringCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        AgregarParametro(db, sqlstringCommand, "@codigo_banco", Codigo_Banco)
        AgregarParametro(db, sqlstringCommand, "@cuenta_banco", Cuenta_Banco)
        Try
            sqlstringCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(sqlstringCommand) = 1)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Within the caller's transaction, finds the automatic movement of type '001' and indicador
    ''' '1' linked to Codigo_Movimiento_Caja. Rather than deleting it, sets its importe to zero and
    ''' replaces its glosa with 'ANULACION DE DOCUMENTO ' followed by Documento. The row and its
    ''' sequence number remain, so Listar_Todos still shows it with a zero amount.
    ''' </summary>
    Public Shared Function Anula(ByVal Codigo_Movimiento_Caja As Integer, ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Documento As String, ByVal transaction As DbTransaction) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sqlstringCommand As DbCommand
        Dim sqlCommand As String = ""
        Dim codigoCaja As Integer = 0

        Try
            sqlCommand = "SELECT secuencia_movimientocaja FROM movimiento_cajaventa WHERE codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND codigo_empresa=@codigo_empresa AND codigo_movimiento_caja=@codigo_movimiento_caja AND codigo_tipo_movimientocaja='001' AND indicador='1'"

            sqlstringCommand = db.GetSqlStringCommand(sqlCommand)
            AgregarParametro(db, sqlstringCommand, "@codigo_banco", Codigo_Banco)
            AgregarParametro(db, sqlstringCommand, "@cuenta_banco", Cuenta_Banco)
            AgregarParametro(db, sqlstringCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
            AgregarParametro(db, sqlstringCommand, "@codigo_movimiento_caja", Codigo_Movimiento_Caja)
            sqlstringCommand.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(sqlstringCommand, transaction)
                ' With several matching rows only the last one read is updated. With none, the
                ' method returns True without updating anything.
                If dr.HasRows Then
                    While dr.Read
                        codigoCaja = dr("secuencia_movimientocaja")
                    End While
                Else
                    dr.Close()
                    Return True
                End If
                dr.Close()
            End Using
            sqlstringCommand.Dispose()
            sqlCommand = ""
            ' The update is keyed by the sequence number just found, not by
            ' codigo_movimiento_caja.
            sqlCommand = "UPDATE movimiento_cajaventa SET glosa=@glosa,importe='0.00',fecha_actualizacion=@fecha_actualizacion,usuario_actualizacion=@usuario_actualizacion,maquina_actualizacion=@maquina_actualizacion WHERE secuencia_movimientocaja=@secuencia_movimientocaja AND codigo_empresa=@codigo_empresa AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco"
            sqlstringCommand = db.GetSqlStringCommand(sqlCommand)
            AgregarParametro(db, sqlstringCommand, "@glosa", "ANULACION DE DOCUMENTO " & Documento)
            AgregarParametro(db, sqlstringCommand, "@fecha_actualizacion", Definiciones.MiFecha(Now))
            AgregarParametro(db, sqlstringCommand, "@usuario_actualizacion", ConfigurationManager.AppSettings("usuario_id"))
            AgregarParametro(db, sqlstringCommand, "@maquina_actualizacion", Definiciones.Maquina())
            AgregarParametro(db, sqlstringCommand, "@secuencia_movimientocaja", codigoCaja)
            AgregarParametro(db, sqlstringCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
            AgregarParametro(db, sqlstringCommand, "@codigo_banco", Codigo_Banco)
            AgregarParametro(db, sqlstringCommand, "@cuenta_banco", Cuenta_Banco)
            sqlstringCommand.CommandTimeout = 100000000
            ' True only when exactly one row is updated.
            Return (db.ExecuteNonQuery(sqlstringCommand, transaction) = 1)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts every entity in BE.Lista as a movimiento_cajaventa row plus a matching
    ''' movimiento_documento_caja row, all in a transaction this method opens itself. Each table's
    ''' inserts are joined into one batch with numbered parameters, and the movement batch runs
    ''' first. The commit happens only when both batches report their expected counts; otherwise the
    ''' transaction is rolled back and False is returned or the exception is rethrown.
    ''' </summary>
    Public Shared Function NuevoSalida(ByVal BE As Movimiento_Caja_Venta_BE) As Boolean
        '*INICIALIZACION------------------------------------------------------------------
        Dim db As SqlDatabase
        Dim sqlstringCommand As DbCommand
        Dim sqlCommand As String = ""
        Dim sqlCommand2 As String = ""
        Dim sqlCommandDetalle As String = ""
        ' Maps parameter names to values stored as strings, so numbers and dates become text
        ' before they reach AgregarParametro.
        Dim parametros As New Dictionary(Of String, String)
        Dim parametros2 As New Dictionary(Of String, String)
        Dim Movimiento_Caja_Venta_BE As Movimiento_Caja_Venta_BE
        Dim nombre_maquina As String = My.Computer.Name
        Dim cont As Integer = 0
        Dim CodigoSecuencia As Integer = 0
        Dim CodigoDetalleMovimiento As Integer = 0
        ' Per-document state passed to Util.SiguienteEnLote on every iteration of the document
        ' loop, keyed by the document code as text.
        Dim secuenciasDetalle As New Dictionary(Of String, Integer)


        ' The next sequence number is read for BE's bank and account, while each list item is
        ' inserted with its own Codigo_Banco and Cuenta_Banco.
        sqlCommand = "select top 1 SECUENCIA_MOVIMIENTOCAJA from movimiento_cajaventa where codigo_empresa=@codigo_empresa and CODIGO_BANCO=@codigo_banco AND CUENTA_BANCO=@cuenta_banco order by SECUENCIA_MOVIMIENTOCAJA desc"

        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        sqlstringCommand = db.GetSqlStringCommand(sqlCommand)
        AgregarParametro(db, sqlstringCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        AgregarParametro(db, sqlstringCommand, "@codigo_banco", BE.Codigo_Banco)
        AgregarParametro(db, sqlstringCommand, "@cuenta_banco", BE.Cuenta_Banco)
        '*INICIALIZACION------------------------------------------------------------------  

        Try

            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                ' This method owns the transaction: every command below runs on it, and each exit
                ' path either commits it or rolls it back.
                Dim transaction As DbTransaction = cn.BeginTransaction()

                Try
                    Dim reader As DbDataReader = db.ExecuteReader(sqlstringCommand, transaction)
                    If reader.HasRows Then
                        While reader.Read
                            ' A highest existing secuencia of 41 gives CodigoSecuencia 42, and an
                            ' account with no movements gives 1.
                            CodigoSecuencia = reader("SECUENCIA_MOVIMIENTOCAJA") + 1
                        End While
                    Else
                        CodigoSecuencia = 1
                    End If
                    reader.Close()
                    sqlstringCommand.Dispose()

                    sqlCommand = ""
                    sqlCommand2 = ""
                    sqlCommandDetalle = ""
                    Dim sqlstringCommand2 As DbCommand
                    Dim CodigoDetalleMovTMP As Integer
                    ' Item n, counting from 0, gets secuencia CodigoSecuencia + n and parameter
                    ' names ending in n; with CodigoSecuencia 42 and three items the rows get 42,
                    ' 43 and 44. Both branches build the same statement, and for n = 0 both assign
                    ' the same number.
                    For Each Movimiento_Caja_Venta_BE In BE.Lista
                        If cont = 0 Then
                            sqlCommand += "INSERT INTO movimiento_cajaventa " & _
                                "(CODIGO_EMPRESA,CODIGO_BANCO,CUENTA_BANCO,SECUENCIA_MOVIMIENTOCAJA,FECHA,GLOSA,CODIGO_MONEDA,CODIGO_TIPO_MOVIMIENTOCAJA,CODIGO_MOVIMIENTO_CAJA,TIPO_CAMBIO,INDICADOR,IMPORTE,FECHA_CREACION, USUARIO_CREACION, MAQUINA_CREACION,FLAG_AUTOMATICO,flag_transferencia_banco) VALUES " & _
                                "(@codigo_empresa" & cont & ",@codigo_banco" & cont & ",@cuenta_banco" & cont & ",@secuencia_movimientocaja" & cont & ",@fecha" & cont & ",@glosa" & cont & ",@codigo_moneda" & cont & ",@codigo_tipo_movimientocaja" & cont & ",@codigo_movimiento_caja" & cont & ",@tipo_cambio" & cont & ",@indicador" & cont & ",@importe" & cont & ",@fecha_creacion" & cont & ",@usuario_creacion" & cont & ",@maquina_creacion" & cont & ",'S','N'); "
                            parametros.Add("@secuencia_movimientocaja" & cont, CodigoSecuencia)
                        Else
                            sqlCommand += "INSERT INTO movimiento_cajaventa " & _
                                "(CODIGO_EMPRESA,CODIGO_BANCO,CUENTA_BANCO,SECUENCIA_MOVIMIENTOCAJA,FECHA,GLOSA,CODIGO_MONEDA,CODIGO_TIPO_MOVIMIENTOCAJA,CODIGO_MOVIMIENTO_CAJA,TIPO_CAMBIO,INDICADOR,IMPORTE,FECHA_CREACION, USUARIO_CREACION, MAQUINA_CREACION,FLAG_AUTOMATICO,flag_transferencia_banco) VALUES " & _
                                "(@codigo_empresa" & cont & ",@codigo_banco" & cont & ",@cuenta_banco" & cont & ",@secuencia_movimientocaja" & cont & ",@fecha" & cont & ",@glosa" & cont & ",@codigo_moneda" & cont & ",@codigo_tipo_movimientocaja" & cont & ",@codigo_movimiento_caja" & cont & ",@tipo_cambio" & cont & ",@indicador" & cont & ",@importe" & cont & ",@fecha_creacion" & cont & ",@usuario_creacion" & cont & ",@maquina_creacion" & cont & ",'S','N'); "
                            parametros.Add("@secuencia_movimientocaja" & cont, CodigoSecuencia + cont)
                        End If
                        parametros.Add("@codigo_empresa" & cont, ConfigurationManager.AppSettings("codigo_empresa"))
                        parametros.Add("@codigo_banco" & cont, Movimiento_Caja_Venta_BE.Codigo_Banco)
                        parametros.Add("@cuenta_banco" & cont, Movimiento_Caja_Venta_BE.Cuenta_Banco)
                        parametros.Add("@fecha" & cont, Definiciones.MiFecha(Movimiento_Caja_Venta_BE.Fecha.Date))
                        parametros.Add("@glosa" & cont, Movimiento_Caja_Venta_BE.Glosa)
                        parametros.Add("@codigo_moneda" & cont, Movimiento_Caja_Venta_BE.Codigo_Moneda)
                        parametros.Add("@codigo_tipo_movimientocaja" & cont, Movimiento_Caja_Venta_BE.Codigo_Tipo_MovimientoCaja)
                        parametros.Add("@codigo_movimiento_caja" & cont, Movimiento_Caja_Venta_BE.Codigo_Movimiento_Caja)
                        parametros.Add("@tipo_cambio" & cont, Movimiento_Caja_Venta_BE.Tipo_Cambio)
                        parametros.Add("@indicador" & cont, Movimiento_Caja_Venta_BE.Indicador)
                        parametros.Add("@importe" & cont, Movimiento_Caja_Venta_BE.Importe)
                        parametros.Add("@fecha_creacion" & cont, Definiciones.MiFecha(Now))
                        parametros.Add("@usuario_creacion" & cont, ConfigurationManager.AppSettings("usuario_id"))
                        parametros.Add("@maquina_creacion" & cont, Definiciones.Maquina())
                        ' After the loop, cont equals the number of items, which is the
                        ' affected-row count expected from the movement batch.
                        cont = cont + 1
                    Next

                    ' A second pass over the same list numbers the document parameters from 1
                    ' rather than 0, through CodigoDetalleMovimiento, which ends equal to the item
                    ' count.
                    For Each Movimiento_Caja_Venta_BE In BE.Lista

                        sqlCommandDetalle = ""
                        CodigoDetalleMovimiento += 1
                        ' The next SECUENCIA_MOVIMIENTO is the highest for the item's cash
                        ' document plus one, or 1 when it has none. Every lookup runs before any
                        ' row of this batch is inserted, so an earlier item of the same document
                        ' in this batch continues the numbering instead.
                        sqlCommandDetalle = "select top 1 SECUENCIA_MOVIMIENTO from movimiento_documento_caja where codigo_empresa=@codigo_empresa and codigo_movimiento_caja=@codigo_movimiento_caja order by SECUENCIA_MOVIMIENTO desc"

                        sqlstringCommand2 = db.GetSqlStringCommand(sqlCommandDetalle)
                        AgregarParametro(db, sqlstringCommand2, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
                        AgregarParametro(db, sqlstringCommand2, "@codigo_movimiento_caja", Movimiento_Caja_Venta_BE.Codigo_Movimiento_Caja)
                        ' The reader runs on the transaction's single connection, so it must be
                        ' closed before the next command runs on that connection.
                        Dim readerDetalle As DbDataReader = db.ExecuteReader(sqlstringCommand2, transaction)
                        If readerDetalle.HasRows Then
                            While readerDetalle.Read
                                CodigoDetalleMovTMP = readerDetalle("SECUENCIA_MOVIMIENTO") + 1
                            End While
                        Else
                            CodigoDetalleMovTMP = 1
                        End If
                        readerDetalle.Close()
                        sqlstringCommand2.Dispose()
                        ' The database value, the item's document code and secuenciasDetalle,
                        ' whose contents persist across iterations, are passed together. The
                        ' result replaces the database value as the SECUENCIA_MOVIMIENTO to
                        ' insert.
                        CodigoDetalleMovTMP = Util.SiguienteEnLote(secuenciasDetalle, CStr(Movimiento_Caja_Venta_BE.Codigo_Movimiento_Caja), CodigoDetalleMovTMP)

                        ' Besides the item's own values, each document row gets fixed literals for
                        ' flag_nc_otro_pos, flag_enviado, codigo_devolucion and
                        ' CODIGO_FORMA_PAGOVENTA. Its fecha and importe_total come from the item's
                        ' Fecha and Importe.
                        sqlCommand2 += "INSERT INTO movimiento_documento_caja " & _
                                "(CODIGO_EMPRESA,CODIGO_MOVIMIENTO_CAJA,SECUENCIA_MOVIMIENTO,FECHA,TIPO_CAMBIO,FECHA_CREACION,USUARIO_CREACION,MAQUINA_CREACION,flag_nc_otro_pos,flag_enviado,codigo_devolucion,CODIGO_FORMA_PAGOVENTA,CODIGO_MONEDA,IMPORTE_TOTAL) VALUES " & _
                                "(@codigo_empresa" & CodigoDetalleMovimiento & ",@codigo_movimiento_caja" & CodigoDetalleMovimiento & ",@secuencia_movimiento" & CodigoDetalleMovimiento & ",@fecha" & CodigoDetalleMovimiento & ",@tipo_cambio" & CodigoDetalleMovimiento & ",@fecha_creacion" & CodigoDetalleMovimiento & ",@usuario_creacion" & CodigoDetalleMovimiento & ",@maquina_creacion" & CodigoDetalleMovimiento & ",'N','N','15','001',@codigo_moneda" & CodigoDetalleMovimiento & ",@importe_total" & CodigoDetalleMovimiento & "); "
                        parametros2.Add("@codigo_empresa" & CodigoDetalleMovimiento, ConfigurationManager.AppSettings("codigo_empresa"))
                        parametros2.Add("@codigo_movimiento_caja" & CodigoDetalleMovimiento, Movimiento_Caja_Venta_BE.Codigo_Movimiento_Caja)
                        parametros2.Add("@secuencia_movimiento" & CodigoDetalleMovimiento, CodigoDetalleMovTMP)
                        parametros2.Add("@fecha" & CodigoDetalleMovimiento, Definiciones.MiFecha(Movimiento_Caja_Venta_BE.Fecha.Date))
                        parametros2.Add("@tipo_cambio" & CodigoDetalleMovimiento, Movimiento_Caja_Venta_BE.Tipo_Cambio)
                        parametros2.Add("@fecha_creacion" & CodigoDetalleMovimiento, Definiciones.MiFecha(Now))
                        parametros2.Add("@usuario_creacion" & CodigoDetalleMovimiento, ConfigurationManager.AppSettings("usuario_id"))
                        parametros2.Add("@maquina_creacion" & CodigoDetalleMovimiento, Definiciones.Maquina())
                        parametros2.Add("@codigo_moneda" & CodigoDetalleMovimiento, Movimiento_Caja_Venta_BE.Codigo_Moneda)
                        parametros2.Add("@importe_total" & CodigoDetalleMovimiento, Movimiento_Caja_Venta_BE.Importe)
                    Next

                    ' An empty Lista leaves the batch text empty, which SqlClient refuses to
                    ' execute, so that case ends in the rollback-and-rethrow path.
                    sqlstringCommand = db.GetSqlStringCommand(sqlCommand)
                    For Each parametro As KeyValuePair(Of String, String) In parametros
                        AgregarParametro(db, sqlstringCommand, parametro.Key, parametro.Value)
                    Next
                    ' ExecuteNonQuery on a batch returns the rows affected summed over its
                    ' statements, so the total must equal cont, one row per item, before the
                    ' document batch is tried.
                    If (db.ExecuteNonQuery(sqlstringCommand, transaction) = cont) Then
                        sqlstringCommand2 = db.GetSqlStringCommand(sqlCommand2)
                        For Each parametro As KeyValuePair(Of String, String) In parametros2
                            AgregarParametro(db, sqlstringCommand2, parametro.Key, parametro.Value)
                        Next
                        ' The document batch runs in the same transaction, and the entries and
                        ' documents are committed together only when it succeeds.
                        ' Success requires the reported count to be twice the number of items.
                        If (db.ExecuteNonQuery(sqlstringCommand2, transaction) = CodigoDetalleMovimiento * 2) Then
                            ' Commit is the only path that keeps the rows, and it runs only after
                            ' both batch counts match.
                            transaction.Commit()
                            Return True
                        End If
                    End If
                    ' Reached when either count differs from what is expected; nothing written by
                    ' this call remains.
                    transaction.Rollback()
                    Return False

                Catch ex As Exception
                    ' Any failure inside, including a failed lookup, is rolled back before being
                    ' rethrown with only its message.
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            '*RETORNAR ERROR
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns one bank account's movements in the date range whose flag_automatico is 'N' or whose
    ''' indicador is '-1', with no ORDER BY. NULL values in the link, transfer flag and transfer
    ''' account columns come back as 0, 'N' and empty strings. The date bounds are built as in
    ''' Listar_Todos, but this command keeps its default timeout.
    ''' </summary>
    Public Shared Function ListarTodos_EnviarCentral(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Fecha_Incio As DateTime, ByVal Fecha_Fin As DateTime) As DataTable
        Dim sqlCommand As String = "select fecha,glosa,codigo_moneda,codigo_tipo_movimientocaja,isnull(codigo_movimiento_caja,0) as codigo_movimiento_caja,tipo_cambio,indicador,importe,flag_automatico,isnull(flag_transferencia_banco,'N') as flag_transferencia_banco,isnull(transferencia_codigo_banco,'') as transferencia_codigo_banco,isnull(transferencia_cuenta_banco,'') as transferencia_cuenta_banco from movimiento_cajaventa where codigo_empresa=@codigo_empresa and (flag_automatico='N' or indicador='-1') and fecha between @fecha_inicio and @fecha_fin and codigo_banco=@codigo_banco and cuenta_banco=@cuenta_banco"
        Dim db As SqlDatabase

        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim sqlstringCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        AgregarParametro(db, sqlstringCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        AgregarParametro(db, sqlstringCommand, "@fecha_inicio", Definiciones.MiFecha(Fecha_Incio.Date))
        AgregarParametro(db, sqlstringCommand, "@fecha_fin", Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)))
        AgregarParametro(db, sqlstringCommand, "@codigo_banco", Codigo_Banco)
        AgregarParametro(db, sqlstringCommand, "@cuenta_banco", Cuenta_Banco)
        Try
            Return db.ExecuteDataSet(sqlstringCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds every parameter as DbType.AnsiString, so numbers and dates reach SQL Server as text and
    ''' the server converts them to the column types. A Nothing value is sent as an empty string,
    ''' never as NULL, so a column filled from an unset string stores ''.
    ''' </summary>
    Private Shared Sub AgregarParametro(ByVal db As SqlDatabase, ByVal sqlstringCommand As DbCommand, ByVal nombre As String, ByVal valor As String)
        db.AddInParameter(sqlstringCommand, nombre, DbType.AnsiString, If(valor, ""))
    End Sub
End Class
