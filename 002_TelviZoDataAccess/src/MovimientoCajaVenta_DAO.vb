' Reads and writes cash-sale movement rows in movimiento_cajaventa, each keyed by company, bank,
' account and a per-account sequence number, in a SQL Server database reached through Enterprise
' Library. Every command limits rows to the company code from the codigo_empresa app setting, and
' every value goes through Agregar_Parametro, so each parameter travels as text. New sequence
' numbers are found by reading the current highest number for the bank and account and adding one
' before the insert. The overloads that take a DbTransaction, and NuevoSalida, which opens its
' own, run that read and the writes inside one transaction. The transactional Actualiza deletes a
' linked row and then calls the transactional Nuevo, so both steps share the caller's transaction.
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Definiciones
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System
''' <summary>
''' All members are Shared and the class keeps no state between calls. Each method builds its own
''' SqlDatabase from General.Conexion, and every failure is rethrown as a plain Exception that
''' carries only the original message.
''' </summary>
Public Class MovimientoCajaVenta_DAO
    ''' <summary>
    ''' Returns the movements of one bank account in a date range, in sequence order. A first row
    ''' holds the balance carried in from earlier movements, and an added campo_calculado column
    ''' holds the running balance after each row. The table comes from two queries: the listing and
    ''' the sum of everything before the start date.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        ' The joins are LEFT joins, so a movement with no matching type, currency or cash document
        ' still appears, with NULL in the joined columns.
        Dim Sta_SQL As String = "SELECT a.secuencia_movimientocaja,a.flag_automatico,a.fecha,a.glosa,b.abreviado as movcaja,"
        Sta_SQL += "c.abreviado as mon,a.tipo_cambio,a.importe,b.ingreso_egreso,"
        ' Only the side that matches ingreso_egreso gets the amount, and the other side is 0.0.
        ' Rows with codigo_moneda '02' are multiplied by tipo_cambio. For example, importe 10 with
        ' tipo_cambio 3.5 gives 35 under ingreso for an 'I' type, while any other currency gives
        ' 10.
        Sta_SQL += "ingreso=case when b.ingreso_egreso='I' THEN case when a.codigo_moneda='02' then a.importe*a.tipo_cambio else a.importe end else 0.0 end,"
        Sta_SQL += "egreso=case when b.ingreso_egreso='E' THEN case when a.codigo_moneda='02' then a.importe*a.tipo_cambio else a.importe end else 0.0 end,"
        ' The document label is a two-letter prefix, chosen by codigo_documento and
        ' flag_docmanual, followed by a space and d.documento. A codigo_documento outside '000' to
        ' '003' gives no branch, so the CASE yields NULL.
        Sta_SQL += "documento=case d.codigo_documento when '000' then case when d.flag_docmanual='S' then 'GC' else 'TG'"
        Sta_SQL += " end when '001' then case when d.flag_docmanual='S' then 'FT' else 'TF' end when '002' then case when d.flag_docmanual='S' then 'BV' else 'TB'"
        Sta_SQL += " end when '003' then case when d.flag_docmanual='S' then 'NC' else 'TN' end end + ' ' +  d.documento from movimiento_cajaventa a left join m_tipo_movimientocaja b on a.codigo_tipo_movimientocaja=b.codigo_tipo_movimientocaja left join m_moneda c "
        ' Cash documents are matched on company and codigo_movimiento_caja, so only movements that
        ' carry a codigo_movimiento_caja can show a document.
        Sta_SQL += "on a.codigo_moneda=c.codigo_moneda left join cabecera_documento_caja d on a.codigo_empresa=d.codigo_empresa and a.codigo_movimiento_caja=d.codigo_movimiento_caja where a.codigo_banco=@codigo_banco and a.cuenta_banco=@cuenta_banco "
        Sta_SQL += "and a.codigo_empresa=@codigo_empresa and a.fecha between @fecha_inicio and @fecha_fin "
        ' The running balance below is built in this order, so it follows the sequence number and
        ' not the fecha column.
        Sta_SQL += "ORDER BY a.secuencia_movimientocaja ASC"

        Dim Bd As New SqlDatabase(General.Conexion)
        Dim Comando As DbCommand = Bd.GetSqlStringCommand(Sta_SQL)
        Agregar_Parametro(Bd, Comando, "@codigo_banco", Codigo_Banco)
        Agregar_Parametro(Bd, Comando, "@cuenta_banco", Cuenta_Banco)
        Agregar_Parametro(Bd, Comando, "@codigo_empresa", System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
        Agregar_Parametro(Bd, Comando, "@fecha_inicio", MiFecha(Fecha_Incio.Date))
        ' The start bound is midnight of the first day. The end bound is 23:59 of the last day, so
        ' BETWEEN takes in that whole day up to that minute and not just its midnight.
        Agregar_Parametro(Bd, Comando, "@fecha_fin", MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)))
        Dim Dt_Lista As New DataTable
        Dim DtDate_Ayer As New DataTable
        Dim Dcm_Saldo As Decimal = 0.0
        Dim Dcm_Ingreso_Anterior As Decimal = 0.0
        Dim Dcm_Egreso_Anterior As Decimal = 0.0
        Try
            ' The same very large timeout is set on every command in this class, except the one in
            ' ListarTodos_EnviarCentral.
            Comando.CommandTimeout = 100000000
            ' ExecuteDataSet returns one table per result set. The single SELECT fills Tables(0).
            Dt_Lista = Bd.ExecuteDataSet(Comando).Tables(0)
            Sta_SQL = ""
            ' The first command is disposed here because the Comando variable is reused for the
            ' second query.
            Comando.Dispose()

            ' The second query repeats the ingreso and egreso conversion for every earlier
            ' movement of the account. It uses a strict '<' on the start date, so movements on the
            ' start day are counted only in the listing and not in the carried balance.
            Sta_SQL = "SELECT a.secuencia_movimientocaja,b.ingreso_egreso,"
            Sta_SQL += "ingreso=case when b.ingreso_egreso='I' THEN case when a.codigo_moneda='02' then a.importe*a.tipo_cambio else a.importe end else 0.0 end,"
            Sta_SQL += "egreso=case when b.ingreso_egreso='E' THEN case when a.codigo_moneda='02' then a.importe*a.tipo_cambio else a.importe end else 0.0 end "
            Sta_SQL += "from movimiento_cajaventa a left join m_tipo_movimientocaja b on a.codigo_tipo_movimientocaja=b.codigo_tipo_movimientocaja where a.codigo_banco=@codigo_banco and a.cuenta_banco=@cuenta_banco "
            Sta_SQL += "and a.codigo_empresa=@codigo_empresa and a.fecha<@fecha_inicio"
            Comando = Bd.GetSqlStringCommand(Sta_SQL)
            Agregar_Parametro(Bd, Comando, "@codigo_banco", Codigo_Banco)
            Agregar_Parametro(Bd, Comando, "@cuenta_banco", Cuenta_Banco)
            Agregar_Parametro(Bd, Comando, "@codigo_empresa", System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
            Agregar_Parametro(Bd, Comando, "@fecha_inicio", MiFecha(Fecha_Incio.Date))
            Comando.CommandTimeout = 100000000
            DtDate_Ayer = Bd.ExecuteDataSet(Comando).Tables(0)
            For Each Fila As DataRow In DtDate_Ayer.Rows
                If Fila("ingreso_egreso") = "I" Then
                    Dcm_Ingreso_Anterior += (Fila("ingreso"))
                    Dcm_Saldo += Fila("ingreso")
                ElseIf Fila("ingreso_egreso") = "E" Then
                    Dcm_Egreso_Anterior += (Fila("egreso"))
                    Dcm_Saldo -= Fila("egreso")
                End If
            Next
            ' Crear una columna temporal:
            Dim myDataColumn As New DataColumn
            ' The column is added after the fill because the SQL does not return it. It is Decimal
            ' so that it can hold Dcm_Saldo.
            myDataColumn.DataType = Type.GetType("System.Decimal")
            myDataColumn.ColumnName = "campo_calculado"
            ' Agregar la columna temporal a la DataTable:
            Dt_Lista.Columns.Add(myDataColumn)
            Dim Fila_Anterior As DataRow
            ' The synthetic first row has sequence 0 and glosa 'ULTIMO SALDO'. Its empty
            ' ingreso_egreso matches neither branch of the balance loop, so its campo_calculado
            ' stays at the opening balance. Its ingreso and egreso hold the earlier totals.
            Fila_Anterior = Dt_Lista.NewRow
            Fila_Anterior("secuencia_movimientocaja") = 0
            Fila_Anterior("glosa") = "ULTIMO SALDO"
            Fila_Anterior("ingreso_egreso") = ""
            Fila_Anterior("campo_calculado") = Dcm_Saldo
            Fila_Anterior("ingreso") = Dcm_Ingreso_Anterior
            Fila_Anterior("egreso") = Dcm_Egreso_Anterior
            ' InsertAt 0 puts the opening row first, so the balance loop starts from it.
            Dt_Lista.Rows.InsertAt(Fila_Anterior, 0)
            ' AcceptChanges marks the inserted row as Unchanged, like the fetched rows.
            Dt_Lista.AcceptChanges()
            ' Builds the running balance row by row. For example, an opening 150, then I 40, then
            ' E 25 gives 150, 190 and 165. Each row's result becomes the base for the next row.
            For Each Fila As DataRow In Dt_Lista.Rows
                If Fila("ingreso_egreso") = "I" Then
                    Fila("campo_calculado") = Dcm_Saldo + Fila("ingreso")
                ElseIf Fila("ingreso_egreso") = "E" Then
                    Fila("campo_calculado") = Dcm_Saldo - Fila("egreso")
                End If
                ' Reading campo_calculado back from every row, the opening row included, keeps
                ' Dcm_Saldo equal to the balance shown on the row just processed.
                Dcm_Saldo = Fila("campo_calculado")
            Next
            ' AcceptChanges again, so the returned table reports no pending changes from the
            ' balance edits.
            Dt_Lista.AcceptChanges()
            Return Dt_Lista
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Inserts one manual movement, with flag_automatico 'N' and the bank-transfer fields, under
    ''' the next sequence number of its bank account. It returns True only when the insert affects
    ''' exactly one row.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As MovimientoCajaVenta_BE) As Boolean
        Dim Bd As New SqlDatabase(General.Conexion)
        Dim Secuencia_Movimiento_Caja As Integer = 0
        Try
            ' TOP 1 with ORDER BY DESC returns the highest sequence already used for this company,
            ' bank and account.
            Dim Sta_SQL As String = "SELECT TOP 1 secuencia_movimientocaja FROM movimiento_cajaventa WHERE codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND codigo_empresa=@codigo_empresa ORDER BY secuencia_movimientocaja DESC"
            Dim Comando As DbCommand = Bd.GetSqlStringCommand(Sta_SQL)
            Agregar_Parametro(Bd, Comando, "@codigo_banco", BE.Codigo_Banco)
            Agregar_Parametro(Bd, Comando, "@cuenta_banco", BE.Cuenta_Banco)
            Agregar_Parametro(Bd, Comando, "@codigo_empresa", System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
            Comando.CommandTimeout = 100000000
            Using dr As DbDataReader = Bd.ExecuteReader(Comando)
                If dr.HasRows Then
                    While dr.Read
                        ' The next sequence is the highest plus one. For example, a highest value
                        ' of 41 gives 42. An account with no rows starts at 1.
                        Secuencia_Movimiento_Caja = dr("secuencia_movimientocaja") + 1
                    End While
                Else
                    Secuencia_Movimiento_Caja = 1
                End If
                ' The reader is closed before the insert command is built on the same database.
                dr.Close()
            End Using
            Comando.Dispose()
            Sta_SQL = ""
            ' This insert stores the transfer bank and account and fixes flag_automatico at 'N'.
            ' It does not set codigo_movimiento_caja.
            Sta_SQL = "INSERT INTO movimiento_cajaventa (codigo_empresa,codigo_banco,cuenta_banco,secuencia_movimientocaja,fecha,glosa,codigo_moneda,"
            Sta_SQL += "codigo_tipo_movimientocaja,transferencia_codigo_banco,transferencia_cuenta_banco,tipo_cambio,"
            Sta_SQL += "indicador,importe,fecha_creacion,usuario_creacion,maquina_creacion,flag_automatico,flag_transferencia_banco) VALUES ("
            Sta_SQL += "@codigo_empresa,@codigo_banco,"
            Sta_SQL += "@cuenta_banco,@secuencia_movimientocaja,@fecha,@glosa,"
            Sta_SQL += "@codigo_moneda,@codigo_tipo_movimientocaja,@transferencia_codigo_banco,@transferencia_cuenta_banco,"
            Sta_SQL += "@tipo_cambio,@indicador,@importe,@fecha_creacion,@usuario_creacion,"
            Sta_SQL += "@maquina_creacion,'N',@flag_transferencia_banco)"

            Comando = Bd.GetSqlStringCommand(Sta_SQL)
            Agregar_Parametro(Bd, Comando, "@codigo_empresa", System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
            Agregar_Parametro(Bd, Comando, "@codigo_banco", BE.Codigo_Banco)
            Agregar_Parametro(Bd, Comando, "@cuenta_banco", BE.Cuenta_Banco)
            Agregar_Parametro(Bd, Comando, "@secuencia_movimientocaja", Secuencia_Movimiento_Caja)
            Agregar_Parametro(Bd, Comando, "@fecha", MiFecha(BE.Fecha.Date))
            Agregar_Parametro(Bd, Comando, "@glosa", BE.Glosa)
            Agregar_Parametro(Bd, Comando, "@codigo_moneda", BE.Codigo_Moneda)
            Agregar_Parametro(Bd, Comando, "@codigo_tipo_movimientocaja", BE.Codigo_Tipo_MovimientoCaja)
            Agregar_Parametro(Bd, Comando, "@transferencia_codigo_banco", BE.Transferencia_Codigo_Banco)
            Agregar_Parametro(Bd, Comando, "@transferencia_cuenta_banco", BE.Transferencia_Cuenta_Banco)
            Agregar_Parametro(Bd, Comando, "@tipo_cambio", BE.Tipo_Cambio)
            Agregar_Parametro(Bd, Comando, "@indicador", BE.Indicador)
            Agregar_Parametro(Bd, Comando, "@importe", BE.Importe)
            ' The audit fields are the current time, the usuario_id app setting and the value of
            ' Maquina().
            Agregar_Parametro(Bd, Comando, "@fecha_creacion", MiFecha(Now))
            Agregar_Parametro(Bd, Comando, "@usuario_creacion", System.Configuration.ConfigurationManager.AppSettings("usuario_id"))
            Agregar_Parametro(Bd, Comando, "@maquina_creacion", Maquina())
            Agregar_Parametro(Bd, Comando, "@flag_transferencia_banco", BE.Flag_Transferencia_Banco)
            Comando.CommandTimeout = 100000000
            Return Bd.ExecuteNonQuery(Comando) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    'START: nuevo 2.2
    Public Shared Function Nuevo(ByVal BE As MovimientoCajaVenta_BE, ByVal Codigo_Movimiento_Caja As Integer, ByVal transaction As DbTransaction) As Boolean
        ' Transactional insert of an automatic movement linked to Codigo_Movimiento_Caja, with
        ' flag_automatico 'S' and flag_transferencia_banco 'N'. A Nothing BE, or an Importe of
        ' zero or less, writes nothing and returns True. For example, Importe 0 returns True with
        ' no row added.
        Dim Bd As New SqlDatabase(General.Conexion)
        Dim Secuencia_Movimiento_Caja As Integer = 0
        Try
            If IsNothing(BE) = False Then
                If Convert.ToDouble(BE.Importe) <= 0 Then
                    Return True
                End If
                Dim Sta_SQL As String = "SELECT TOP 1 secuencia_movimientocaja FROM movimiento_cajaventa WHERE codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND codigo_empresa=@codigo_empresa ORDER BY secuencia_movimientocaja DESC"
                Dim Comando As DbCommand = Bd.GetSqlStringCommand(Sta_SQL)
                Agregar_Parametro(Bd, Comando, "@codigo_banco", BE.Codigo_Banco)
                Agregar_Parametro(Bd, Comando, "@cuenta_banco", BE.Cuenta_Banco)
                Agregar_Parametro(Bd, Comando, "@codigo_empresa", System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
                Comando.CommandTimeout = 100000000
                ' The highest sequence is read through the caller's transaction. It therefore sees
                ' rows that the same transaction has already deleted or added, such as the delete
                ' in the transactional Actualiza.
                Using dr As DbDataReader = Bd.ExecuteReader(Comando, transaction)
                    If dr.HasRows Then
                        While dr.Read
                            Secuencia_Movimiento_Caja = dr("secuencia_movimientocaja") + 1
                        End While
                    Else
                        Secuencia_Movimiento_Caja = 1
                    End If
                    dr.Close()
                End Using
                Comando.Dispose()
                Sta_SQL = ""
                ' Unlike the plain Nuevo, this insert stores codigo_movimiento_caja, leaves the
                ' transfer fields out, and fixes flag_automatico 'S' and flag_transferencia_banco
                ' 'N'.
                Sta_SQL = "INSERT INTO movimiento_cajaventa (codigo_empresa,codigo_banco,cuenta_banco,secuencia_movimientocaja,fecha,glosa,codigo_moneda,"
                Sta_SQL += "codigo_tipo_movimientocaja,codigo_movimiento_caja,tipo_cambio,"
                Sta_SQL += "indicador,importe,fecha_creacion,usuario_creacion,maquina_creacion,flag_automatico,flag_transferencia_banco) VALUES ("
                Sta_SQL += "@codigo_empresa,@codigo_banco,"
                Sta_SQL += "@cuenta_banco,@secuencia_movimientocaja,@fecha,@glosa,"
                Sta_SQL += "@codigo_moneda,@codigo_tipo_movimientocaja,@codigo_movimiento_caja,"
                Sta_SQL += "@tipo_cambio,@indicador,@importe,@fecha_creacion,@usuario_creacion,"
                Sta_SQL += "@maquina_creacion,'S','N')"
                Comando = Bd.GetSqlStringCommand(Sta_SQL)
                Agregar_Parametro(Bd, Comando, "@codigo_empresa", System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
                Agregar_Parametro(Bd, Comando, "@codigo_banco", BE.Codigo_Banco)
                Agregar_Parametro(Bd, Comando, "@cuenta_banco", BE.Cuenta_Banco)
                Agregar_Parametro(Bd, Comando, "@secuencia_movimientocaja", Secuencia_Movimiento_Caja)
                Agregar_Parametro(Bd, Comando, "@fecha", MiFecha(BE.Fecha.Date))
                Agregar_Parametro(Bd, Comando, "@glosa", BE.Glosa)
                Agregar_Parametro(Bd, Comando, "@codigo_moneda", BE.Codigo_Moneda)
                Agregar_Parametro(Bd, Comando, "@codigo_tipo_movimientocaja", BE.Codigo_Tipo_MovimientoCaja)
                Agregar_Parametro(Bd, Comando, "@codigo_movimiento_caja", Codigo_Movimiento_Caja)
                Agregar_Parametro(Bd, Comando, "@tipo_cambio", BE.Tipo_Cambio)
                Agregar_Parametro(Bd, Comando, "@indicador", BE.Indicador)
                Agregar_Parametro(Bd, Comando, "@importe", BE.Importe)
                Agregar_Parametro(Bd, Comando, "@fecha_creacion", MiFecha(Now))
                Agregar_Parametro(Bd, Comando, "@usuario_creacion", System.Configuration.ConfigurationManager.AppSettings("usuario_id"))
                Agregar_Parametro(Bd, Comando, "@maquina_creacion", Maquina())
                Comando.CommandTimeout = 100000000
                ' Returns True only when exactly one row is inserted. The commit or rollback is
                ' left to whoever owns the transaction.
                Return Bd.ExecuteNonQuery(Comando, transaction) = 1
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    'FINISH: nuevo 2.2
    Public Shared Function Obtener(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Secuencia_MovimientoCaja As Integer) As MovimientoCajaVenta_BE
        ' Loads one movement by company, bank, account and sequence. When no row matches, it
        ' returns an empty BE whose Secuencia_MovimientoCaja is 0, which callers can test as the
        ' not-found marker.
        Dim Sta_SQL As String = "SELECT secuencia_movimientocaja,fecha,glosa,indicador,codigo_tipo_movimientocaja,codigo_moneda,tipo_cambio,importe,"
        Sta_SQL += "flag_transferencia_banco,transferencia_codigo_banco,transferencia_cuenta_banco "
        Sta_SQL += "FROM movimiento_cajaventa WHERE secuencia_movimientocaja=@secuencia_movimientocaja AND codigo_empresa=@codigo_empresa AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco"
        Dim Bd As New SqlDatabase(General.Conexion)
        Dim Comando As DbCommand = Bd.GetSqlStringCommand(Sta_SQL)
        Agregar_Parametro(Bd, Comando, "@secuencia_movimientocaja", Secuencia_MovimientoCaja)
        Agregar_Parametro(Bd, Comando, "@codigo_empresa", System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
        Agregar_Parametro(Bd, Comando, "@codigo_banco", Codigo_Banco)
        Agregar_Parametro(Bd, Comando, "@cuenta_banco", Cuenta_Banco)
        Dim BE As New MovimientoCajaVenta_BE
        Try
            Comando.CommandTimeout = 100000000
            Using dr As DbDataReader = Bd.ExecuteReader(Comando)
                If dr.HasRows Then
                    While dr.Read
                        ' Each column falls back to a default when it is DBNull: 0 or 0.0 for
                        ' numbers, an empty string for text, 'N' for the transfer flag, and
                        ' Nothing for the date.
                        BE.Secuencia_MovimientoCaja = IIf(IsDBNull(dr.Item("secuencia_movimientocaja")) = True, 0, dr.Item("secuencia_movimientocaja"))
                        BE.Fecha = IIf(IsDBNull(dr.Item("fecha")) = True, Nothing, dr.Item("fecha"))
                        BE.Glosa = IIf(IsDBNull(dr.Item("glosa")) = True, "", dr.Item("glosa"))
                        BE.Indicador = IIf(IsDBNull(dr.Item("indicador")) = True, 0, dr.Item("indicador"))
                        BE.Codigo_Tipo_MovimientoCaja = IIf(IsDBNull(dr.Item("codigo_tipo_movimientocaja")) = True, "", dr.Item("codigo_tipo_movimientocaja"))
                        BE.Codigo_Moneda = IIf(IsDBNull(dr.Item("codigo_moneda")) = True, "", dr.Item("codigo_moneda"))
                        BE.Tipo_Cambio = IIf(IsDBNull(dr.Item("tipo_cambio")) = True, 0.0, dr.Item("tipo_cambio"))
                        BE.Importe = IIf(IsDBNull(dr.Item("importe")) = True, 0.0, dr.Item("importe"))

                        BE.Flag_Transferencia_Banco = IIf(IsDBNull(dr.Item("flag_transferencia_banco")) = True, "N", dr.Item("flag_transferencia_banco"))
                        BE.Transferencia_Codigo_Banco = IIf(IsDBNull(dr.Item("transferencia_codigo_banco")) = True, "", dr.Item("transferencia_codigo_banco"))
                        BE.Transferencia_Cuenta_Banco = IIf(IsDBNull(dr.Item("transferencia_cuenta_banco")) = True, "", dr.Item("transferencia_cuenta_banco"))
                    End While
                    ' The WHERE clause covers the whole key, so the loop fills BE from the row it
                    ' reads and returns it.
                    Return BE
                End If
            End Using
            ' This line is reached only when the reader has no rows.
            BE.Secuencia_MovimientoCaja = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Actualiza(ByVal BE As MovimientoCajaVenta_BE) As Boolean
        ' Overwrites the editable fields of one movement, found by its full key, and stamps the
        ' update audit fields. The key columns and the creation audit fields are left as they are.
        Dim Sta_SQL As String = "UPDATE movimiento_cajaventa SET fecha=@fecha,glosa=@glosa,codigo_moneda=@codigo_moneda,"
        Sta_SQL += "codigo_tipo_movimientocaja=@codigo_tipo_movimientocaja,tipo_cambio=@tipo_cambio,"
        Sta_SQL += "indicador=@indicador,importe=@importe,flag_transferencia_banco=@flag_transferencia_banco,"
        Sta_SQL += "transferencia_codigo_banco=@transferencia_codigo_banco,transferencia_cuenta_banco=@transferencia_cuenta_banco,"
        Sta_SQL += "fecha_actualizacion=@fecha_actualizacion,usuario_actualizacion=@usuario_actualizacion,maquina_actualizacion=@maquina_actualizacion WHERE secuencia_movimientocaja=@secuencia_movimientocaja AND codigo_empresa=@codigo_empresa AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco"
        Dim Bd As New SqlDatabase(General.Conexion)
        Dim Comando As DbCommand = Bd.GetSqlStringCommand(Sta_SQL)
        Agregar_Parametro(Bd, Comando, "@fecha", MiFecha(BE.Fecha.Date))
        Agregar_Parametro(Bd, Comando, "@glosa", BE.Glosa)
        Agregar_Parametro(Bd, Comando, "@codigo_moneda", BE.Codigo_Moneda)
        Agregar_Parametro(Bd, Comando, "@codigo_tipo_movimientocaja", BE.Codigo_Tipo_MovimientoCaja)
        Agregar_Parametro(Bd, Comando, "@tipo_cambio", BE.Tipo_Cambio)
        Agregar_Parametro(Bd, Comando, "@indicador", BE.Indicador)
        Agregar_Parametro(Bd, Comando, "@importe", BE.Importe)
        Agregar_Parametro(Bd, Comando, "@flag_transferencia_banco", BE.Flag_Transferencia_Banco)
        Agregar_Parametro(Bd, Comando, "@transferencia_codigo_banco", BE.Transferencia_Codigo_Banco)
        Agregar_Parametro(Bd, Comando, "@transferencia_cuenta_banco", BE.Transferencia_Cuenta_Banco)
        Agregar_Parametro(Bd, Comando, "@fecha_actualizacion", MiFecha(Now))
        Agregar_Parametro(Bd, Comando, "@usuario_actualizacion", System.Configuration.ConfigurationManager.AppSettings("usuario_id"))
        Agregar_Parametro(Bd, Comando, "@maquina_actualizacion", Maquina())
        Agregar_Parametro(Bd, Comando, "@secuencia_movimientocaja", BE.Secuencia_MovimientoCaja)
        Agregar_Parametro(Bd, Comando, "@codigo_empresa", System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
        Agregar_Parametro(Bd, Comando, "@codigo_banco", BE.Codigo_Banco)
        Agregar_Parametro(Bd, Comando, "@cuenta_banco", BE.Cuenta_Banco)
        Try
            Comando.CommandTimeout = 100000000
            ' Returns True only when exactly one row matches the key and is updated.
            Return Bd.ExecuteNonQuery(Comando) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    'START 2.2
    Public Shared Function Actualiza(ByVal BE As MovimientoCajaVenta_BE, ByVal Codigo_Movimiento_Caja As Integer, ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal transaction As DbTransaction) As Boolean
        ' Replaces the automatic movement linked to Codigo_Movimiento_Caja inside the caller's
        ' transaction. It deletes the linked rows of type '001' with indicador '1' and then
        ' inserts BE through the transactional Nuevo.
        Dim Bd As New SqlDatabase(General.Conexion)
        Dim Sta_SQL As String = ""
        Try
            ' The delete is limited to the given bank and account and to rows with
            ' codigo_tipo_movimientocaja '001' and indicador '1'. Other rows linked to the same
            ' Codigo_Movimiento_Caja stay.
            Sta_SQL = "DELETE FROM movimiento_cajaventa WHERE codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND codigo_empresa=@codigo_empresa AND codigo_movimiento_caja=@codigo_movimiento_caja AND codigo_tipo_movimientocaja='001' AND indicador='1'"
            Dim Comando As DbCommand = Bd.GetSqlStringCommand(Sta_SQL)
            Agregar_Parametro(Bd, Comando, "@codigo_banco", Codigo_Banco)
            Agregar_Parametro(Bd, Comando, "@cuenta_banco", Cuenta_Banco)
            Agregar_Parametro(Bd, Comando, "@codigo_empresa", System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
            Agregar_Parametro(Bd, Comando, "@codigo_movimiento_caja", Codigo_Movimiento_Caja)
            Comando.CommandTimeout = 100000000
            ' The affected-row count is not checked, so deleting nothing is not treated as a
            ' failure.
            Bd.ExecuteNonQuery(Comando, transaction)
            ' The new row takes the next highest sequence, not the sequence of the deleted row. If
            ' BE is Nothing or its Importe is zero or less, nothing is inserted, the delete stands
            ' and True is returned.
            Return Nuevo(BE, Codigo_Movimiento_Caja, transaction)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    'FINISH 2.2
    Public Shared Function Elimina(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Secuencia_MovimientoCaja As Integer) As Boolean
        ' Deletes one movement by company, bank, account and sequence. It returns True only when
        ' exactly one row is removed.
        Dim Sta_SQL As String = "DELETE FROM movimiento_cajaventa WHERE secuencia_movimientocaja=@secuencia_movimientocaja AND codigo_empresa=@codigo_empresa AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco"
        Dim Bd As New SqlDatabase(General.Conexion)
        Dim Comando As DbCommand = Bd.GetSqlStringCommand(Sta_SQL)
        Agregar_Parametro(Bd, Comando, "@secuencia_movimientocaja", Secuencia_MovimientoCaja)
        Agregar_Parametro(Bd, Comando, "@codigo_empresa", System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
        Agregar_Parametro(Bd, Comando, "@codigo_banco", Codigo_Banco)
        Agregar_Parametro(Bd, Comando, "@cuenta_banco", Cuenta_Banco)
        Try
            Comando.CommandTimeout = 100000000
            Return Bd.ExecuteNonQuery(Comando) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    'START: Anula 2.2
    Public Shared Function Anula(ByVal Codigo_Movimiento_Caja As Integer, ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Documento As String, ByVal transaction As DbTransaction) As Boolean
        ' Voids the automatic movement linked to Codigo_Movimiento_Caja inside the caller's
        ' transaction. The row is kept, its importe is set to 0.00 and its glosa is replaced with
        ' a void note that names Documento.
        Dim Bd As New SqlDatabase(General.Conexion)
        Dim Secuencia_Movimiento As Integer = 0
        Try
            ' Uses the same filter as the delete in the transactional Actualiza: the given bank
            ' and account, type '001' and indicador '1'.
            Dim Sta_SQL As String = "SELECT secuencia_movimientocaja FROM movimiento_cajaventa WHERE codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND codigo_empresa=@codigo_empresa AND codigo_movimiento_caja=@codigo_movimiento_caja AND codigo_tipo_movimientocaja='001' AND indicador='1'"
            Dim Comando As DbCommand = Bd.GetSqlStringCommand(Sta_SQL)
            Agregar_Parametro(Bd, Comando, "@codigo_banco", Codigo_Banco)
            Agregar_Parametro(Bd, Comando, "@cuenta_banco", Cuenta_Banco)
            Agregar_Parametro(Bd, Comando, "@codigo_empresa", System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
            Agregar_Parametro(Bd, Comando, "@codigo_movimiento_caja", Codigo_Movimiento_Caja)
            Comando.CommandTimeout = 100000000
            Using dr As DbDataReader = Bd.ExecuteReader(Comando, transaction)
                If dr.HasRows Then
                    While dr.Read
                        ' If more than one row matches, the sequence of the last row read is the
                        ' one updated.
                        Secuencia_Movimiento = dr("secuencia_movimientocaja")
                    End While
                Else
                    ' With no linked movement there is nothing to void, so the method returns True
                    ' without writing.
                    dr.Close()
                    Return True
                End If
                dr.Close()
            End Using
            Comando.Dispose()
            Sta_SQL = ""
            ' Setting importe to zero keeps the row and its sequence in place, so the row still
            ' appears in Listar_Todos but adds nothing to ingreso or egreso.
            Sta_SQL = "UPDATE movimiento_cajaventa SET glosa=@glosa,importe='0.00',fecha_actualizacion=@fecha_actualizacion,usuario_actualizacion=@usuario_actualizacion,maquina_actualizacion=@maquina_actualizacion WHERE secuencia_movimientocaja=@secuencia_movimientocaja AND codigo_empresa=@codigo_empresa AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco"
            Comando = Bd.GetSqlStringCommand(Sta_SQL)
            ' For a Documento value X, the stored glosa is 'ANULACION DE DOCUMENTO X'.
            Agregar_Parametro(Bd, Comando, "@glosa", "ANULACION DE DOCUMENTO " & Documento)
            Agregar_Parametro(Bd, Comando, "@fecha_actualizacion", MiFecha(Now))
            Agregar_Parametro(Bd, Comando, "@usuario_actualizacion", System.Configuration.ConfigurationManager.AppSettings("usuario_id"))
            Agregar_Parametro(Bd, Comando, "@maquina_actualizacion", Maquina())
            Agregar_Parametro(Bd, Comando, "@secuencia_movimientocaja", Secuencia_Movimiento)
            Agregar_Parametro(Bd, Comando, "@codigo_empresa", System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
            Agregar_Parametro(Bd, Comando, "@codigo_banco", Codigo_Banco)
            Agregar_Parametro(Bd, Comando, "@cuenta_banco", Cuenta_Banco)
            Comando.CommandTimeout = 100000000
            ' Returns True only when exactly one row is updated.
            Return Bd.ExecuteNonQuery(Comando, transaction) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    'FINISH: Anula 2.2
    Public Shared Function NuevoSalida(ByVal BE As Movimiento_Caja_Venta_BE) As Boolean
        ' Inserts one movement row and one movement_documento_caja row for each detail in
        ' BE.Lista, all in a transaction that the method opens itself. It commits only when both
        ' batches report the expected affected-row counts. Otherwise it rolls back and returns
        ' False, or rolls back and rethrows on an error.
        Dim sql As String = "select top 1 SECUENCIA_MOVIMIENTOCAJA from movimiento_cajaventa" &
                     " where codigo_empresa=@codigo_empresa" &
                    " and CODIGO_BANCO=@codigo_banco" &
                    " AND CUENTA_BANCO=@cuenta_banco" &
                     " order by SECUENCIA_MOVIMIENTOCAJA desc"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cm As DbCommand = db.GetSqlStringCommand(sql)
        Agregar_Parametro(db, cm, "@codigo_empresa", System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
        ' The base sequence is read for BE's own bank and account, although each inserted row uses
        ' the bank and account of its detail.
        Agregar_Parametro(db, cm, "@codigo_banco", BE.Codigo_Banco)
        Agregar_Parametro(db, cm, "@cuenta_banco", BE.Cuenta_Banco)
        Dim nombre As String = My.Computer.Name
        Dim secuencia_movimientocaja As Integer = 0, secuenciacaja As Integer = 0
        Dim Parametros_Movimiento As New Dictionary(Of String, Object)
        Dim Parametros_Documento As New Dictionary(Of String, Object)
        Try
            ' The Using block disposes the connection on every exit path. The transaction is
            ' committed or rolled back explicitly before the method leaves.
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try
                    Dim dr As DbDataReader = db.ExecuteReader(cm, tr)
                    If dr.HasRows Then
                        While dr.Read
                            ' The base sequence is the highest stored value plus one, or 1 when
                            ' the account has no rows.
                            secuencia_movimientocaja = dr.Item("SECUENCIA_MOVIMIENTOCAJA") + 1
                        End While
                    Else
                        secuencia_movimientocaja = 1
                    End If
                    dr.Close()
                    cm.Dispose()

                    sql = ""
                    Dim sql_cab_documento_detalle As String = ""
                    Dim Sql_Det_caja As String = ""
                    ' Builds one batch of INSERT statements. Each detail gets its own parameter
                    ' names with suffix secuenciacaja, counted from 0, and the sequence base plus
                    ' that suffix. For example, base 42 with three details gives sequences 42, 43
                    ' and 44.
                    For Each Detalle As Movimiento_Caja_Venta_BE In BE.Lista
                        ' Both branches build the same SQL. The first branch stores the base
                        ' itself, which equals base plus suffix 0.
                        If secuenciacaja = 0 Then
                            sql += "INSERT INTO movimiento_cajaventa (CODIGO_EMPRESA,CODIGO_BANCO,CUENTA_BANCO,SECUENCIA_MOVIMIENTOCAJA,FECHA,GLOSA,CODIGO_MONEDA,CODIGO_TIPO_MOVIMIENTOCAJA,CODIGO_MOVIMIENTO_CAJA,TIPO_CAMBIO,INDICADOR,IMPORTE,FECHA_CREACION, USUARIO_CREACION, MAQUINA_CREACION,FLAG_AUTOMATICO,flag_transferencia_banco) " &
                                    "VALUES (@codigo_empresa,@codigo_banco" & secuenciacaja & ",@cuenta_banco" & secuenciacaja & ",@secuencia" & secuenciacaja & ",@fecha" & secuenciacaja & ",@glosa" & secuenciacaja & ",@codigo_moneda" & secuenciacaja & ",@codigo_tipo" & secuenciacaja & ",@codigo_movimiento" & secuenciacaja & ",@tipo_cambio" & secuenciacaja & ",@indicador" & secuenciacaja & ",@importe" & secuenciacaja & "," &
                                    "@fecha_creacion" & secuenciacaja & ",@usuario_id,@maquina,'S','N'); "
                            Parametros_Movimiento("@secuencia" & secuenciacaja) = secuencia_movimientocaja
                        Else
                            sql += "INSERT INTO movimiento_cajaventa (CODIGO_EMPRESA,CODIGO_BANCO,CUENTA_BANCO,SECUENCIA_MOVIMIENTOCAJA,FECHA,GLOSA,CODIGO_MONEDA,CODIGO_TIPO_MOVIMIENTOCAJA,CODIGO_MOVIMIENTO_CAJA,TIPO_CAMBIO,INDICADOR,IMPORTE,FECHA_CREACION, USUARIO_CREACION, MAQUINA_CREACION,FLAG_AUTOMATICO,flag_transferencia_banco) " &
                                    "VALUES (@codigo_empresa,@codigo_banco" & secuenciacaja & ",@cuenta_banco" & secuenciacaja & ",@secuencia" & secuenciacaja & ",@fecha" & secuenciacaja & ",@glosa" & secuenciacaja & ",@codigo_moneda" & secuenciacaja & ",@codigo_tipo" & secuenciacaja & ",@codigo_movimiento" & secuenciacaja & ",@tipo_cambio" & secuenciacaja & ",@indicador" & secuenciacaja & ",@importe" & secuenciacaja & "," &
                                    "@fecha_creacion" & secuenciacaja & ",@usuario_id,@maquina,'S','N'); "
                            Parametros_Movimiento("@secuencia" & secuenciacaja) = secuencia_movimientocaja + secuenciacaja
                        End If
                        ' Each detail's own bank, account, date, amounts and codes go into its
                        ' suffixed parameters. The company, user and machine parameters are shared
                        ' and added once.
                        Parametros_Movimiento("@codigo_banco" & secuenciacaja) = Detalle.Codigo_Banco
                        Parametros_Movimiento("@cuenta_banco" & secuenciacaja) = Detalle.Cuenta_Banco
                        Parametros_Movimiento("@fecha" & secuenciacaja) = MiFecha(Detalle.Fecha.Date)
                        Parametros_Movimiento("@glosa" & secuenciacaja) = Detalle.Glosa
                        Parametros_Movimiento("@codigo_moneda" & secuenciacaja) = Detalle.Codigo_Moneda
                        Parametros_Movimiento("@codigo_tipo" & secuenciacaja) = Detalle.Codigo_Tipo_MovimientoCaja
                        Parametros_Movimiento("@codigo_movimiento" & secuenciacaja) = Detalle.Codigo_Movimiento_Caja
                        Parametros_Movimiento("@tipo_cambio" & secuenciacaja) = Detalle.Tipo_Cambio
                        Parametros_Movimiento("@indicador" & secuenciacaja) = Detalle.Indicador
                        Parametros_Movimiento("@importe" & secuenciacaja) = Detalle.Importe
                        Parametros_Movimiento("@fecha_creacion" & secuenciacaja) = MiFecha(Now)
                        secuenciacaja = secuenciacaja + 1
                    Next
                    Dim str As Integer = 0
                    Dim cm_docu_detalle As DbCommand
                    Dim Secuencias_Documento As New Dictionary(Of String, Integer)
                    ' Each detail's document sequence is read before any document row is inserted,
                    ' so it counts rows already stored for that codigo_movimiento_caja plus earlier
                    ' details of this batch with the same codigo_movimiento_caja.
                    ' Document parameters are suffixed from 1 upward, and movement parameters from
                    ' 0. Each document row uses 7 suffixed parameters plus 3 shared ones.
                    For Each Detalle As Movimiento_Caja_Venta_BE In BE.Lista
                        sql_cab_documento_detalle = ""
                        str += 1
                        sql_cab_documento_detalle = "select top 1 SECUENCIA_MOVIMIENTO from movimiento_documento_caja where codigo_empresa=@codigo_empresa and codigo_movimiento_caja=@codigo_movimiento_caja order by SECUENCIA_MOVIMIENTO desc"
                        cm_docu_detalle = db.GetSqlStringCommand(sql_cab_documento_detalle)
                        Agregar_Parametro(db, cm_docu_detalle, "@codigo_empresa", System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
                        Agregar_Parametro(db, cm_docu_detalle, "@codigo_movimiento_caja", Detalle.Codigo_Movimiento_Caja)
                        Dim secuencia_movdoc As Integer = 0
                        ' This read also runs inside the transaction, before any document row of
                        ' the batch is inserted.
                        Dim dr_det As DbDataReader = db.ExecuteReader(cm_docu_detalle, tr)
                        If dr_det.HasRows Then
                            While dr_det.Read
                                secuencia_movdoc = dr_det.Item("SECUENCIA_MOVIMIENTO") + 1
                            End While
                        Else
                            secuencia_movdoc = 1
                        End If
                        dr_det.Close()
                        cm_docu_detalle.Dispose()
                        secuencia_movdoc = Util.SiguienteEnLote(Secuencias_Documento, CStr(Detalle.Codigo_Movimiento_Caja), secuencia_movdoc)
                        ' Each document row fixes flag_nc_otro_pos and flag_enviado at 'N',
                        ' codigo_devolucion at '15' and CODIGO_FORMA_PAGOVENTA at '001'. Its
                        ' IMPORTE_TOTAL is the detail's importe.
                        Sql_Det_caja += "INSERT INTO movimiento_documento_caja (CODIGO_EMPRESA,CODIGO_MOVIMIENTO_CAJA,SECUENCIA_MOVIMIENTO,FECHA,TIPO_CAMBIO,FECHA_CREACION,USUARIO_CREACION,MAQUINA_CREACION,flag_nc_otro_pos,flag_enviado,codigo_devolucion,CODIGO_FORMA_PAGOVENTA,CODIGO_MONEDA,IMPORTE_TOTAL) " &
                                    "VALUES (@codigo_empresa,@codigo_movimiento_caja" & str & ",@secuencia_movimiento" & str & ",@fecha" & str & ",@tipo_cambio" & str & ",@fecha_creacion" & str & ",@usuario_id,@maquina,'N','N'" &
                                    ",'15','001',@codigo_moneda" & str & ",@importe_total" & str & "); "
                        Parametros_Documento("@codigo_movimiento_caja" & str) = Detalle.Codigo_Movimiento_Caja
                        Parametros_Documento("@secuencia_movimiento" & str) = secuencia_movdoc
                        Parametros_Documento("@fecha" & str) = MiFecha(Detalle.Fecha.Date)
                        Parametros_Documento("@tipo_cambio" & str) = Detalle.Tipo_Cambio
                        Parametros_Documento("@fecha_creacion" & str) = MiFecha(Now)
                        Parametros_Documento("@codigo_moneda" & str) = Detalle.Codigo_Moneda
                        Parametros_Documento("@importe_total" & str) = Detalle.Importe
                    Next

                    ' The movement batch is executed only now, after every document sequence has
                    ' been read.
                    cm = db.GetSqlStringCommand(sql)
                    Agregar_Parametro(db, cm, "@codigo_empresa", System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
                    Agregar_Parametro(db, cm, "@usuario_id", System.Configuration.ConfigurationManager.AppSettings("usuario_id"))
                    Agregar_Parametro(db, cm, "@maquina", Maquina())
                    For Each Parametro As KeyValuePair(Of String, Object) In Parametros_Movimiento
                        Agregar_Parametro(db, cm, Parametro.Key, Parametro.Value)
                    Next
                    ' The movement batch must report one affected row per detail. For example,
                    ' three details must report 3, or the transaction is rolled back.
                    If db.ExecuteNonQuery(cm, tr) = secuenciacaja Then
                        cm_docu_detalle = db.GetSqlStringCommand(Sql_Det_caja)
                        Agregar_Parametro(db, cm_docu_detalle, "@codigo_empresa", System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
                        Agregar_Parametro(db, cm_docu_detalle, "@usuario_id", System.Configuration.ConfigurationManager.AppSettings("usuario_id"))
                        Agregar_Parametro(db, cm_docu_detalle, "@maquina", Maquina())
                        For Each Parametro As KeyValuePair(Of String, Object) In Parametros_Documento
                            Agregar_Parametro(db, cm_docu_detalle, Parametro.Key, Parametro.Value)
                        Next
                        ' The document batch must report twice the number of details. For example,
                        ' three details must report 6 before the commit.
                        If db.ExecuteNonQuery(cm_docu_detalle, tr) = str * 2 Then
                            tr.Commit()
                            Return True
                        End If
                    End If
                    ' Reached when either count differs from what is expected. Nothing is kept and
                    ' the method returns False.
                    tr.Rollback()
                    Return False
                Catch ex As Exception
                    ' The transaction is rolled back before the message is rethrown, so a failure
                    ' in either batch leaves no partial rows.
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function ListarTodos_EnviarCentral(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        ' Lists the movements of an account in a date range that are either manual
        ' (flag_automatico 'N') or have indicador '-1'. ISNULL replaces missing link and transfer
        ' values with 0, 'N' or an empty string. No CommandTimeout is set here, so the provider
        ' default applies.
        Dim Sta_SQL As String = "select fecha,glosa,codigo_moneda,codigo_tipo_movimientocaja,isnull(codigo_movimiento_caja,0) as codigo_movimiento_caja,tipo_cambio,indicador,importe,flag_automatico,isnull(flag_transferencia_banco,'N') as flag_transferencia_banco,isnull(transferencia_codigo_banco,'') as transferencia_codigo_banco,isnull(transferencia_cuenta_banco,'') as transferencia_cuenta_banco from movimiento_cajaventa where codigo_empresa=@codigo_empresa and (flag_automatico='N' or indicador='-1') and fecha between @fecha_inicio and @fecha_fin and codigo_banco=@codigo_banco and cuenta_banco=@cuenta_banco"
        Dim Bd As New SqlDatabase(General.Conexion)
        Dim Comando As DbCommand = Bd.GetSqlStringCommand(Sta_SQL)
        Agregar_Parametro(Bd, Comando, "@codigo_empresa", System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
        Agregar_Parametro(Bd, Comando, "@fecha_inicio", MiFecha(Fecha_Incio.Date))
        ' Uses the same whole-day window as Listar_Todos: midnight of the first day to 23:59 of
        ' the last.
        Agregar_Parametro(Bd, Comando, "@fecha_fin", MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)))
        Agregar_Parametro(Bd, Comando, "@codigo_banco", Codigo_Banco)
        Agregar_Parametro(Bd, Comando, "@cuenta_banco", Cuenta_Banco)
        Try
            Return Bd.ExecuteDataSet(Comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Private Shared Sub Agregar_Parametro(ByVal Bd As Database, ByVal Comando As DbCommand, ByVal Nombre As String, ByVal Valor As Object)
        ' Every parameter is declared as DbType.String, and the value is converted with CStr, so
        ' SQL Server converts the text to each column's type. For example, sequence 7 is sent as
        ' '7'. Nothing is sent as an empty string, not as NULL.
        Bd.AddInParameter(Comando, Nombre, DbType.String, If(Valor Is Nothing, "", CStr(Valor)))
    End Sub
End Class
