Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports System.Data.Common
Imports TelviZo.BusinessEntities

''' <summary>
''' Data access for cash-register closings: it inserts a closing header with its payment movements
''' and optional bank deposits, registers batched deposits for several closings, lists closings and
''' pending deposits, looks up existing closings, and changes a closing's account, state or deposit
''' date. Each method builds its own SqlDatabase from the shared connection string, and the writing
''' methods run their statements inside one transaction per call.
''' </summary>
Public Class CierreCaja_DAO

    ''' <summary>
    ''' Stores one closing. The header, one movement row per TBMov row and, when valor is
    ''' "IDGRUPODEPOSITO", up to two deposit rows are concatenated into one SQL batch and run in a
    ''' single transaction, so either all of them are saved or none are. It returns True only after
    ''' the commit. On any failure it rolls back and throws an exception that carries only the
    ''' original message.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As BusinessEntities.CierreCaja_BE, ByVal TBMov As DataTable, ByRef valor As String) As Boolean

        Dim oCmd As DbCommand
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim Nro As Integer = 0
        Dim id, contador, grupodeposito, v As Integer
        Dim parametros As New Dictionary(Of String, String)
        v = 0
        contador = 0
        grupodeposito = 0

        Try
            Using oCn As DbConnection = db.CreateConnection
                oCn.Open()
                ' The key reads and the insert batch below all run on this transaction, so the row
                ' locks taken by the key reads stay held until the commit or rollback.
                Dim oTrn As DbTransaction = oCn.BeginTransaction
                Dim Sql As String
                Try
                    ' The next closing number is the current maximum plus one, or 1 on an empty
                    ' table (for example, a maximum of 41 gives Nro = 42). UPDLOCK with HOLDLOCK
                    ' keeps the range locked until the transaction ends, so a concurrent call
                    ' waits here instead of reading the same maximum.
                    Sql = "SELECT isnull(max(IDCIERRE),0)+1 FROM CIERRE_CAJA_CABECERA WITH (UPDLOCK, HOLDLOCK) "
                    oCmd = db.GetSqlStringCommand(Sql)
                    oCmd.CommandTimeout = 100000000
                    Nro = db.ExecuteScalar(oCmd, oTrn)

                    ' First sequence number for this closing's movement rows; it grows by one for
                    ' each row in TBMov.
                    Sql = "SELECT isnull(max(IDSECUENCIA),0)+1 FROM CIERRE_CAJA_MOVIMIENTOS WITH (UPDLOCK, HOLDLOCK) "
                    oCmd = db.GetSqlStringCommand(Sql)
                    oCmd.CommandTimeout = 100000000
                    id = db.ExecuteScalar(oCmd, oTrn)

                    ' First sequence number for deposit rows, taken from the same kind of locked
                    ' maximum-plus-one read.
                    Sql = "SELECT isnull(max(IDSECUENCIA),0)+1 FROM CIERRE_CAJA_DEPOSITO WITH (UPDLOCK, HOLDLOCK) "
                    oCmd = db.GetSqlStringCommand(Sql)
                    oCmd.CommandTimeout = 100000000
                    contador = db.ExecuteScalar(oCmd, oTrn)

                    ' valor acts only as a switch: when it equals "IDGRUPODEPOSITO", a new deposit
                    ' group number is computed and deposit rows are inserted further down. Any
                    ' other value stores only the header and movements.
                    If valor = "IDGRUPODEPOSITO" Then
                        Sql = "SELECT isnull(max(IDGRUPODEPOSITO),0)+1 FROM CIERRE_CAJA_DEPOSITO "
                        oCmd = db.GetSqlStringCommand(Sql)
                        oCmd.CommandTimeout = 100000000
                        grupodeposito = db.ExecuteScalar(oCmd, oTrn)
                    End If

                    ' The insert is positional, so the value order must follow the table's column
                    ' order. Dates and numeric amounts are written directly into the text, and
                    ' text fields are passed as parameters. The last three columns are set to
                    ' NULL.
                    Sql = "insert into CIERRE_CAJA_CABECERA  values (" & Nro & ",'" & BusinessEntities.Definiciones.MiFecha(BE.FECHA_CIERRE.Date) & "',@codigo_banco," _
                    & "@cuenta_banco,'" & BusinessEntities.Definiciones.MiFecha(BE.FECHA_DEPOSITO.Date) & "' , " & BE.VENTA_EFECTIVO_SOLES & ", " & BE.VENTA_EFECTIVO_DOLARES & ", " _
                    & BE.VENTA_NOEFECTIVO_TARJETAS & ", " & BE.VENTA_NOEFECTIVO_OTROS & ", " & BE.FONDO_CAJA & ", " & BE.SALDO_CAJA_CHICA & ", " _
                    & "@codigo_estado, @observacion, '" & BE.TIPO_CAMBIO_COMERCIAL & "', '" & BE.IDEMPRESA & "', '" & BE.IDSUCURSAL & "', '" & BusinessEntities.Definiciones.MiFecha(Now) & "', @maquina_creacion, @usuario_creacion, NULL,NULL,NULL)"
                    ' Each Nothing text value becomes an empty string. Dictionary.Add throws on a
                    ' duplicate key, so every parameter name added to this batch must be unique.
                    parametros.Add("@codigo_banco", If(BE.CODIGO_BANCO, ""))
                    parametros.Add("@cuenta_banco", If(BE.CUENTA_BANCO, ""))
                    parametros.Add("@codigo_estado", If(BE.CODIGO_ESTADO, ""))
                    parametros.Add("@observacion", If(BE.OBSERVACION, ""))
                    parametros.Add("@maquina_creacion", If(BE.MAQUINA_CREACION, ""))
                    parametros.Add("@usuario_creacion", If(BE.USUARIO_CREACION, ""))

                    v = 0
                    ' Each movement row is appended to the same batch. Its parameter names are
                    ' suffixed with the running sequence id, which keeps them unique. Example: if
                    ' id starts at 7 and there are three rows, the rows get ids 7, 8 and 9 with
                    ' parameters @forma7 to @forma9. An empty table adds no movements.
                    For Each fila As DataRow In TBMov.Rows
                        v = v + v
                        Sql = Sql & " " & "insert into CIERRE_CAJA_MOVIMIENTOS values (" & Nro & "," & id & ",@forma" & id & ",@imp_s" & id & ",@imp_d" & id & ") "
                        parametros.Add("@forma" & id, fila("codigo_forma_pagoventa").ToString())
                        parametros.Add("@imp_s" & id, fila("imp_s").ToString())
                        parametros.Add("@imp_d" & id, fila("imp_d").ToString())
                        id = id + 1
                    Next


                    ' Deposit rows for this closing all share the single grupodeposito value. A
                    ' currency's row is skipped when its operation number is the literal
                    ' "NO_GRABAR_OPERACION".
                    If valor = "IDGRUPODEPOSITO" Then
                        If BE.NUMERO_OPERACION_DOLARES <> "NO_GRABAR_OPERACION" Then
                            Sql = Sql & " INSERT INTO CIERRE_CAJA_DEPOSITO values (" & Nro & "," & contador & ",@banco_dolares,@cuenta_dolares,@moneda_dolares,'" & BE.IMPORTES_DOLARES & "',@operacion_dolares,'" & grupodeposito & "') "
                            parametros.Add("@banco_dolares", If(BE.CODIGO_BANCO_DOLARES, ""))
                            parametros.Add("@cuenta_dolares", If(BE.CUENTA_BANCO_DOLARES, ""))
                            parametros.Add("@moneda_dolares", If(BE.CODIGO_MONEDA_DOLARES, ""))
                            parametros.Add("@operacion_dolares", If(BE.NUMERO_OPERACION_DOLARES, ""))
                            ' Advancing contador gives the soles row the next sequence. Example:
                            ' with contador 10, dollars gets 10 and soles gets 11. If dollars is
                            ' skipped, soles gets 10.
                            contador = contador + 1
                        End If
                        If BE.NUMERO_OPERACION_SOLES <> "NO_GRABAR_OPERACION" Then
                            Sql = Sql & " INSERT INTO CIERRE_CAJA_DEPOSITO values (" & Nro & "," & contador & ",@banco_soles,@cuenta_soles,@moneda_soles,'" & BE.IMPORTES_SOLES & "',@operacion_soles,'" & grupodeposito & "') "
                            parametros.Add("@banco_soles", If(BE.CODIGO_BANCO_SOLES, ""))
                            parametros.Add("@cuenta_soles", If(BE.CUENTA_BANCO_SOLES, ""))
                            parametros.Add("@moneda_soles", If(BE.CODIGO_MONEDA_SOLES, ""))
                            parametros.Add("@operacion_soles", If(BE.NUMERO_OPERACION_SOLES, ""))
                        End If
                    End If


                    ' The whole batch runs as one command. All collected parameters are attached
                    ' as strings, so the server converts them to the column types.
                    oCmd = db.GetSqlStringCommand(Sql)
                    oCmd.CommandTimeout = 100000000
                    For Each p As KeyValuePair(Of String, String) In parametros
                        db.AddInParameter(oCmd, p.Key, DbType.String, p.Value)
                    Next
                    db.ExecuteNonQuery(oCmd, oTrn)

                    oTrn.Commit()

                    Return True
                Catch ex As Exception
                    ' The rollback must happen before rethrowing, so that no partial header or
                    ' movements remain.
                    oTrn.Rollback()

                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers deposits for several closings at once. Every row in TBMov with SELECCION "SI" can
    ''' add a dollars deposit and a soles deposit, and it moves its header to state '15' with that
    ''' row's FECHA_DEPOSITO. All deposits inserted in one call share a single new deposit group
    ''' number. The statements run as one batch inside one transaction.
    ''' </summary>
    Public Shared Function NuevoMasivo(ByVal TBMov As DataTable) As Boolean

        Dim oCmd As DbCommand
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim Nro As Integer = 0
        Dim contador, grupodeposito As Integer
        Dim parametros As New Dictionary(Of String, String)
        Dim n As Integer = 0
        contador = 0
        grupodeposito = 0

        Try
            Using oCn As DbConnection = db.CreateConnection
                oCn.Open()
                Dim oTrn As DbTransaction = oCn.BeginTransaction
                Dim Sql As String
                Try

                    ' Both counters come from plain maximum-plus-one reads on this transaction.
                    ' contador then grows across all rows of the call, while grupodeposito stays
                    ' fixed for the whole call.
                    Sql = "SELECT isnull(max(IDSECUENCIA),0)+1 FROM CIERRE_CAJA_DEPOSITO "
                    oCmd = db.GetSqlStringCommand(Sql)
                    oCmd.CommandTimeout = 100000000
                    contador = db.ExecuteScalar(oCmd, oTrn)

                    Sql = "SELECT isnull(max(IDGRUPODEPOSITO),0)+1 FROM CIERRE_CAJA_DEPOSITO "
                    oCmd = db.GetSqlStringCommand(Sql)
                    oCmd.CommandTimeout = 100000000
                    grupodeposito = db.ExecuteScalar(oCmd, oTrn)


                    Sql = ""


                    ' n is the row index and suffixes every parameter name, which keeps the
                    ' dictionary keys unique. It advances for every row, whether or not the row is
                    ' selected.
                    For Each fila As DataRow In TBMov.Rows

                        ' VB's And evaluates both sides. A row is written only when it is selected
                        ' and its operation number is not the "NO_GRABAR_OPERACION" sentinel. An
                        ' empty operation number still counts as something to write.
                        If fila("NUMERO_OPERACION_DOLARES") <> "NO_GRABAR_OPERACION" And fila("SELECCION") = "SI" Then
                            Sql = Sql & " " & "INSERT INTO CIERRE_CAJA_DEPOSITO values (@idcierre" & n & "," & contador & ",@banco_dolares" & n & ",@cuenta_dolares" & n & ",@moneda_dolares" & n & ",@importe_dolares" & n & ",@operacion_dolares" & n & ",'" & grupodeposito & "') "
                            parametros.Add("@banco_dolares" & n, fila("CODIGO_BANCO_DOLARES").ToString())
                            parametros.Add("@cuenta_dolares" & n, fila("CUENTA_BANCO_DOLARES").ToString())
                            parametros.Add("@moneda_dolares" & n, fila("CODIGO_MONEDA_DOLARES").ToString())
                            parametros.Add("@importe_dolares" & n, fila("IMPORTE_DOLARES").ToString())
                            parametros.Add("@operacion_dolares" & n, fila("NUMERO_OPERACION_DOLARES").ToString())
                            contador = contador + 1
                        End If
                        If fila("NUMERO_OPERACION_SOLES") <> "NO_GRABAR_OPERACION" And fila("SELECCION") = "SI" Then
                            Sql = Sql & " " & "INSERT INTO CIERRE_CAJA_DEPOSITO values (@idcierre" & n & "," & contador & ",@banco_soles" & n & ",@cuenta_soles" & n & ",@moneda_soles" & n & ",@importe_soles" & n & ",@operacion_soles" & n & ",'" & grupodeposito & "') "
                            parametros.Add("@banco_soles" & n, fila("CODIGO_BANCO_SOLES").ToString())
                            parametros.Add("@cuenta_soles" & n, fila("CUENTA_BANCO_SOLES").ToString())
                            parametros.Add("@moneda_soles" & n, fila("CODIGO_MONEDA_SOLES").ToString())
                            parametros.Add("@importe_soles" & n, fila("IMPORTE_SOLES").ToString())
                            parametros.Add("@operacion_soles" & n, fila("NUMERO_OPERACION_SOLES").ToString())
                            contador = contador + 1
                        End If

                        ' The @idcierre parameter used by the deposit inserts above is added here.
                        ' That works because parameters are attached only after the loop, and this
                        ' block runs under the same SELECCION "SI" condition the inserts require.
                        If fila("SELECCION") = "SI" Then
                            Sql = Sql & "" & "UPDATE CIERRE_CAJA_CABECERA set CODIGO_ESTADO='15', FECHA_DEPOSITO='" & BusinessEntities.Definiciones.MiFecha(CDate(fila("FECHA_DEPOSITO"))) & "' where idcierre = @idcierre" & n & " "
                            parametros.Add("@idcierre" & n, fila("IDCIERRE").ToString())
                        End If

                        n = n + 1
                    Next


                    ' If no row was selected, nothing is executed, but the empty transaction is
                    ' still committed and True is returned.
                    If Sql <> "" Then
                    oCmd = db.GetSqlStringCommand(Sql)
                    oCmd.CommandTimeout = 100000000
                    For Each p As KeyValuePair(Of String, String) In parametros
                        db.AddInParameter(oCmd, p.Key, DbType.String, p.Value)
                    Next
                    db.ExecuteNonQuery(oCmd, oTrn)
                    End If

                    oTrn.Commit()

                    Return True
                Catch ex As Exception
                    oTrn.Rollback()

                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Returns one row per account with bank code '000' and per date in CIERRE_CAJA_FECHAS within
    ''' the range, whether or not a closing exists for it. Filtro is appended unchanged to both
    ''' inner WHERE clauses, so it must be valid SQL there and refer only to columns that alias A
    ''' has in both subqueries.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal Filtro As String) As DataTable
        Dim oCmd As DbCommand
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim data As DataTable = New DataTable
        Dim sql As String

        Try

            sql = " SELECT X.IDCIERRE,Y.FECHA as FECHA_CIERRE, ISNULL(X.FECHA_DEPOSITO,NULL) AS FECHA_DEPOSITO, Y.DESCRIPCION as CAJA, ISNULL(X.ESTADO,'PENDIENTE') AS ESTADO,"
            sql = sql & " Y.ESTADO AS ESTADO_TIENDA, "
            sql = sql & " ISNULL(X.VENTA_EFECTIVO_SOLES,'0.00') AS VENTA_EFECTIVO_SOLES , "
            sql = sql & " ISNULL(X.VENTA_EFECTIVO_DOLARES,'0.00') AS VENTA_EFECTIVO_DOLARES , "
            sql = sql & " ISNULL(X.VENTA_NOEFECTIVO_TARJETAS,'0.00') AS VENTA_NOEFECTIVO_TARJETAS , "
            sql = sql & " ISNULL(X.VENTA_NOEFECTIVO_OTROS,'0.00') AS VENTA_NOEFECTIVO_OTROS , "
            ' TOTAL_VENTA is cash soles, plus cash dollars times the commercial exchange rate,
            ' plus cards, plus other non-cash sales, with each missing part counted as zero.
            ' Example: 100 + 10 × 3.5 + 20 + 5 = 160.
            sql = sql & " ISNULL(ISNULL(X.VENTA_EFECTIVO_SOLES,'0.00') + (ISNULL(VENTA_EFECTIVO_DOLARES,'0.00') * "
            sql = sql & " ISNULL(TIPO_CAMBIO_COMERCIAL,'0.00') ) +  "
            sql = sql & " ISNULL(X.VENTA_NOEFECTIVO_TARJETAS,'0.00') + ISNULL(VENTA_NOEFECTIVO_OTROS,'0.00'),'0.00') "
            sql = sql & " AS TOTAL_VENTA ,"
            sql = sql & " ISNULL(X.FONDO_CAJA,'0.00') AS FONDO_CAJA,ISNULL(SALDO_CAJA_CHICA,'0.00') AS SALDO_CAJA_CHICA , "
            ' TOTAL_CAJA is the same sum plus FONDO_CAJA and SALDO_CAJA_CHICA. Continuing the
            ' example, with a fund of 50 and petty cash of 30 it gives 240.
            sql = sql & " ISNULL(ISNULL(X.VENTA_EFECTIVO_SOLES,'0.00') + (ISNULL(VENTA_EFECTIVO_DOLARES,'0.00') *"
            sql = sql & " ISNULL(TIPO_CAMBIO_COMERCIAL,'0.00') ) +  "
            sql = sql & " ISNULL(X.VENTA_NOEFECTIVO_TARJETAS,'0.00') + ISNULL(VENTA_NOEFECTIVO_OTROS,'0.00') +  "
            sql = sql & " ISNULL(X.FONDO_CAJA,'0.00')+ ISNULL(SALDO_CAJA_CHICA,'0.00') ,'0.00')AS TOTAL_CAJA, "
            ' The soles and dollars operation numbers come from the closing's deposit rows with
            ' currency code '01' and '02' respectively. For a date with no closing, they are NULL.
            sql = sql & " (select p.NUMERO_OPERACION from CIERRE_CAJA_DEPOSITO p with(nolock) where p.IDCIERRE=X.IDCIERRE and p.CODIGO_MONEDA='01'  ) as NRO_OP_SOLES,"
            sql = sql & " (select p.NUMERO_OPERACION from CIERRE_CAJA_DEPOSITO p with(nolock) where p.IDCIERRE=X.IDCIERRE and p.CODIGO_MONEDA='02'  ) as NRO_OP_DOLARES,"
            sql = sql & " ISNULL(X.OBSERVACION,'') AS OBSERVACION  "
            sql = sql & "  ,Y.IDEMPRESA,Y.IDSUCURSAL,Y.CODIGO_BANCO,Y.CUENTA_BANCO "
            sql = sql & " ,X.CODIGO_ESTADO "
            ' Deposit group of the closing, or NULL when it has no deposits.
            sql = sql & " ,(select distinct p.IDGRUPODEPOSITO from CIERRE_CAJA_DEPOSITO p with(nolock)"
            sql = sql & " where p.IDCIERRE=X.IDCIERRE   ) as IDGRUPODEPOSITO"
            sql = sql & " FROM  "
            ' Y pairs every matching account with every stored date (ON 1=1). That pairing is how
            ' dates without any closing still appear, showing ESTADO 'PENDIENTE' and zero amounts.
            sql = sql & " (SELECT A.DESCRIPCION ,F.FECHA,A.IDEMPRESA,A.IDSUCURSAL,A.CUENTA_BANCO,A.CODIGO_BANCO, G.ESTADO"
            sql = sql & " FROM M_CUENTABANCO A  with (nolock)  "
            sql = sql & " INNER JOIN M_SUCURSALES E with (nolock) ON a.idsucursal=e.IDSUCURSAL "
            sql = sql & " INNER JOIN CIERRE_CAJA_FECHAS F with (nolock)  ON 1=1"
            sql = sql & " INNER JOIN M_ESTADOS G WITH(NOLOCK) ON E.CODIGO_ESTADO=G.CODIGO_ESTADO "
            ' The end bound is moved to 23:59 of Fecha_Fin so that the last day of the range is
            ' included.
            sql = sql & " WHERE F.FECHA BETWEEN '" & BusinessEntities.Definiciones.MiFecha(Fecha_Inicio.Date) & "' AND '" & BusinessEntities.Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' AND A.CODIGO_BANCO='000'  " & Filtro & "  ) Y "
            sql = sql & " LEFT JOIN "
            ' X holds the existing closing headers with their state description. It is filtered by
            ' the same dates, bank and Filtro as Y.
            sql = sql & " (SELECT  A.*, E.ESTADO "
            sql = sql & " FROM CIERRE_CAJA_CABECERA A with(nolock)  "
            sql = sql & " INNER JOIN M_ESTADOS E with(nolock) ON A.CODIGO_ESTADO=E.CODIGO_ESTADO "
            sql = sql & "  where A.FECHA_CIERRE BETWEEN '" & BusinessEntities.Definiciones.MiFecha(Fecha_Inicio.Date) & "' AND '" & BusinessEntities.Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' AND A.CODIGO_BANCO='000'  " & Filtro & "  ) X"
            ' A closing matches a date/account row only when date, company, branch, bank and
            ' account are all equal.
            sql = sql & " ON X.FECHA_CIERRE= Y.FECHA AND Y.IDEMPRESA=X.IDEMPRESA AND "
            sql = sql & "  Y.IDSUCURSAL=X.IDSUCURSAL AND Y.CODIGO_BANCO=X.CODIGO_BANCO AND Y.CUENTA_BANCO=X.CUENTA_BANCO "
            sql = sql & " ORDER BY Y.DESCRIPCION ,Y.FECHA DESC "

            oCmd = db.GetSqlStringCommand(sql)
            oCmd.CommandTimeout = 100000000
            data = db.ExecuteDataSet(oCmd).Tables(0)

            Return data

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists closings in state 43 with bank code '000' within the date range, newest first. The
    ''' blank deposit columns and the SELECCION value 'NO' have the same names that NuevoMasivo
    ''' reads from each row. Filtro is appended unchanged to the WHERE clause.
    ''' </summary>
    Public Shared Function Listar_Fechas_a_Depositar(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal Filtro As String) As DataTable
        Dim oCmd As DbCommand
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim data As DataTable = New DataTable
        Dim sql As String

        Try

            sql = "select b.IDCIERRE, '' as IDSECUENCIA ,B.FECHA_CIERRE,b.FECHA_DEPOSITO, b.VENTA_EFECTIVO_SOLES as IMPORTE_SOLES, " & _
                  "b.VENTA_EFECTIVO_DOLARES as IMPORTE_DOLARES, " & _
                  " '' as CODIGO_BANCO_SOLES, '' as CUENTA_BANCO_SOLES, " & _
                  " '' as CODIGO_MONEDA_SOLES, '' as NUMERO_OPERACION_SOLES," & _
                  "'' as CODIGO_BANCO_DOLARES, '' as CUENTA_BANCO_DOLARES, " & _
                  "'' as CODIGO_MONEDA_DOLARES,  '' as NUMERO_OPERACION_DOLARES,'NO' as SELECCION " & _
                  " from CIERRE_CAJA_CABECERA B with (nolock) " & _
                  " WHERE B.CODIGO_ESTADO=43  AND B.CODIGO_BANCO='000' " + Filtro + " " & _
                  " AND B.FECHA_CIERRE BETWEEN '" & BusinessEntities.Definiciones.MiFecha(Fecha_Inicio.Date) & "' AND '" & BusinessEntities.Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' " & _
                  " ORDER BY B.FECHA_CIERRE DESC "
            oCmd = db.GetSqlStringCommand(sql)
            oCmd.CommandTimeout = 100000000
            data = db.ExecuteDataSet(oCmd).Tables(0)

            Return data

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the deposit rows of the closing identified by date, company, branch, bank and
    ''' account. A closing without deposits gives an empty table, because the join is an inner join.
    ''' </summary>
    Public Shared Function Existe(ByVal FechaCierre As Date, ByVal IdEmpresa As Integer, ByVal IdSucursal As Integer, ByVal CodigoBanco As String, ByVal CuentaBanco As String) As DataTable
        Dim oCmd As DbCommand
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim data As DataTable = New DataTable
        Dim sql As String

        Try
            Using oCn As DbConnection = db.CreateConnection
                oCn.Open()


                Try
                    ' LLAVE joins bank, account and currency with dashes. For example, bank B,
                    ' account C and currency M give "B-C-M".
                    sql = "SELECT b.FECHA_DEPOSITO,b.CODIGO_ESTADO,A.CODIGO_BANCO +'-'+ A.CUENTA_BANCO +'-'+ A.CODIGO_MONEDA AS LLAVE, " & _
                          "A.IMPORTE,A.NUMERO_OPERACION, B.OBSERVACION " & _
                          "FROM CIERRE_CAJA_DEPOSITO a with(nolock), CIERRE_CAJA_CABECERA b with(nolock)  where a.IDCIERRE=b.IDCIERRE and" & _
                          " b.FECHA_CIERRE='" & BusinessEntities.Definiciones.MiFecha(FechaCierre.Date) & "' and b.IDEMPRESA=" & IdEmpresa & " " & _
                          "and b.IDSUCURSAL=" & IdSucursal & "  and b.CODIGO_BANCO=@codigo_banco and b.CUENTA_BANCO=@cuenta_banco "
                    oCmd = db.GetSqlStringCommand(sql)
                    oCmd.CommandTimeout = 100000000
                    db.AddInParameter(oCmd, "@codigo_banco", DbType.String, If(CodigoBanco, ""))
                    db.AddInParameter(oCmd, "@cuenta_banco", DbType.String, If(CuentaBanco, ""))
                    data = db.ExecuteDataSet(oCmd).Tables(0)

                    Return data

                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try

            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Returns the matching closing headers with their deposit group and state. The left join keeps
    ''' closings without deposits, with IDGRUPODEPOSITO set to NULL. A closing whose deposits span
    ''' two groups appears twice.
    ''' </summary>
    Public Shared Function Existe2(ByVal FechaCierre As Date, ByVal IdEmpresa As Integer, ByVal IdSucursal As Integer, ByVal CodigoBanco As String, ByVal CuentaBanco As String) As DataTable
        Dim oCmd As DbCommand
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim data As DataTable = New DataTable
        Dim sql As String

        Try
            Using oCn As DbConnection = db.CreateConnection
                oCn.Open()


                Try
                    sql = "select a.IDCIERRE,b.IDGRUPODEPOSITO,a.CODIGO_ESTADO from CIERRE_CAJA_CABECERA a with (nolock)  " & _
                    "left join (select distinct IDCIERRE,IDGRUPODEPOSITO from CIERRE_CAJA_DEPOSITO with (nolock) ) " & _
                    "b on a.IDCIERRE=b.IDCIERRE " & _
                    " where a.FECHA_CIERRE='" & BusinessEntities.Definiciones.MiFecha(FechaCierre.Date) & "' and a.IDEMPRESA=" & IdEmpresa & _
                    " and a.IDSUCURSAL=" & IdSucursal & " and a.CODIGO_BANCO=@codigo_banco and a.CUENTA_BANCO=@cuenta_banco"

                    oCmd = db.GetSqlStringCommand(sql)
                    oCmd.CommandTimeout = 100000000
                    db.AddInParameter(oCmd, "@codigo_banco", DbType.String, If(CodigoBanco, ""))
                    db.AddInParameter(oCmd, "@cuenta_banco", DbType.String, If(CuentaBanco, ""))

                    data = db.ExecuteDataSet(oCmd).Tables(0)

                    Return data

                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try

            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Marks one closing, found by date, company, branch, bank and account, as state '05'. It
    ''' records the update time, the machine and the configured user. It commits and returns True
    ''' only when exactly one row changed. If zero rows or more than one row match, the change is
    ''' rolled back and False is returned.
    ''' </summary>
    Public Shared Function Actualizar(ByVal FechaCierre As DateTime, ByVal IdEmpresa As Integer, ByVal IdSucursal As Integer, ByVal CodigoBanco As String, ByVal CuentaBanco As String) As Boolean
        Dim oCmd As DbCommand
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim sql As String = ""
        Dim item As New Despachos_BE.DetelleBE
        Dim secuencia As Integer = 0
        Dim secuencia2 As Integer = 0

        Try
            Using oCn As DbConnection = db.CreateConnection
                oCn.Open()
                Dim oTrn As DbTransaction = oCn.BeginTransaction
                Try

                    ' The account is replaced by '-' plus characters 2 to 3 of the old value (for
                    ' example 'ABCDEF' becomes '-BC'). After this, lookups by the original account
                    ' no longer match this closing.
                    sql = "UPDATE CIERRE_CAJA_CABECERA " & _
                        " SET  CUENTA_BANCO='-' + SUBSTRING(CUENTA_BANCO,2,2), " & _
                        " CODIGO_ESTADO='05', " & _
                        " FECHA_ACTUALIZA='" & BusinessEntities.Definiciones.MiFecha(Now) & "', " & _
                        " MAQUINA_ACTUALIZA='" & BusinessEntities.Definiciones.Maquina() & "', " & _
                        " USUARIO_ACTUALIZA='" & ConfigurationManager.AppSettings("usuario_id") & "' " & _
                        " WHERE CODIGO_BANCO=@codigo_banco AND CUENTA_BANCO=@cuenta_banco " & _
                        "AND IDEMPRESA='" & IdEmpresa & "' AND IDSUCURSAL='" & IdSucursal & "' " & _
                        "AND FECHA_CIERRE='" & BusinessEntities.Definiciones.MiFecha(FechaCierre) & "'  "
                    oCmd = db.GetSqlStringCommand(sql)
                    oCmd.CommandTimeout = 100000000
                    db.AddInParameter(oCmd, "@codigo_banco", DbType.String, If(CodigoBanco, ""))
                    db.AddInParameter(oCmd, "@cuenta_banco", DbType.String, If(CuentaBanco, ""))
                    ' The exactly-one check guards against a key that matches several headers: in
                    ' that case nothing is changed.
                    If db.ExecuteNonQuery(oCmd, oTrn) = 1 Then
                        oTrn.Commit()
                        Actualizar = True
                    Else
                        Actualizar = False
                        oTrn.Rollback()
                    End If

                Catch ex As Exception
                    Actualizar = False
                    oTrn.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Applies the same state '05' and account change as Actualizar to every closing that has a
    ''' deposit in the given group. It returns the group's closing dates in yyyy-mm-dd form (SQL
    ''' Server style 23).
    ''' </summary>
    Public Shared Function Actualizar2(ByVal IDGRUPODEPOSITO As String) As DataTable
        Dim oCmd As DbCommand
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim sql As String = ""
        Dim data As New DataTable
        Dim item As New Despachos_BE.DetelleBE
        Dim secuencia As Integer = 0
        Dim secuencia2 As Integer = 0

        Try
            Using oCn As DbConnection = db.CreateConnection
                oCn.Open()
                Dim oTrn As DbTransaction = oCn.BeginTransaction
                Try

                    ' The dates are read before the update and without the transaction. They are
                    ' returned even when the update affects no rows and is rolled back.
                    sql = "SELECT CONVERT(CHAR(10), FECHA_CIERRE, 23) AS FECHA_CIERRE " & _
                          " FROM CIERRE_CAJA_CABECERA with (nolock)" & _
                        " WHERE IDCIERRE IN (  select distinct IDCIERRE from CIERRE_CAJA_DEPOSITO with (nolock)" & _
                        " where IDGRUPODEPOSITO=@grupo_deposito) "
                    oCmd = db.GetSqlStringCommand(sql)
                    oCmd.CommandTimeout = 100000000
                    db.AddInParameter(oCmd, "@grupo_deposito", DbType.String, If(IDGRUPODEPOSITO, ""))
                    data = db.ExecuteDataSet(oCmd).Tables(0)

                    sql = ""
                    sql = "UPDATE CIERRE_CAJA_CABECERA " & _
                        " SET  CUENTA_BANCO='-' + SUBSTRING(CUENTA_BANCO,2,2), " & _
                        " CODIGO_ESTADO='05', " & _
                        " FECHA_ACTUALIZA='" & BusinessEntities.Definiciones.MiFecha(Now) & "', " & _
                        " MAQUINA_ACTUALIZA='" & BusinessEntities.Definiciones.Maquina() & "', " & _
                        " USUARIO_ACTUALIZA='" & ConfigurationManager.AppSettings("usuario_id") & "' " & _
                        " WHERE IDCIERRE IN (select distinct IDCIERRE from CIERRE_CAJA_DEPOSITO where IDGRUPODEPOSITO=@grupo_deposito)"
                    oCmd = db.GetSqlStringCommand(sql)
                    oCmd.CommandTimeout = 100000000
                    db.AddInParameter(oCmd, "@grupo_deposito", DbType.String, If(IDGRUPODEPOSITO, ""))
                    ' At least one changed row is enough to commit. If the group has no closings,
                    ' the empty update is rolled back.
                    If db.ExecuteNonQuery(oCmd, oTrn) >= 1 Then
                        oTrn.Commit()
                    Else
                        oTrn.Rollback()
                    End If

                Catch ex As Exception
                    oTrn.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return data
    End Function

    ''' <summary>
    ''' Sets FECHA_DEPOSITO to the given date on every closing that has a deposit in the group, and
    ''' records the update audit columns. It returns the group's closing dates, read before the
    ''' update in the same way as Actualizar2.
    ''' </summary>
    Public Shared Function CambioFechaDeposito(ByVal IDGRUPODEPOSITO As String, ByVal FechaCierre As DateTime) As DataTable
        Dim oCmd As DbCommand
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim sql As String = ""
        Dim data As New DataTable
        Dim item As New Despachos_BE.DetelleBE
        Dim secuencia As Integer = 0
        Dim secuencia2 As Integer = 0

        Try
            Using oCn As DbConnection = db.CreateConnection
                oCn.Open()
                Dim oTrn As DbTransaction = oCn.BeginTransaction
                Try

                    sql = "SELECT CONVERT(CHAR(10), FECHA_CIERRE, 23) AS FECHA_CIERRE " & _
                          " FROM CIERRE_CAJA_CABECERA with (nolock)" & _
                        " WHERE IDCIERRE IN (  select distinct IDCIERRE from CIERRE_CAJA_DEPOSITO with (nolock)" & _
                        " where IDGRUPODEPOSITO=@grupo_deposito) "
                    oCmd = db.GetSqlStringCommand(sql)
                    oCmd.CommandTimeout = 100000000
                    db.AddInParameter(oCmd, "@grupo_deposito", DbType.String, If(IDGRUPODEPOSITO, ""))
                    data = db.ExecuteDataSet(oCmd).Tables(0)

                    sql = ""
                    sql = "UPDATE CIERRE_CAJA_CABECERA " & _
                        " SET  FECHA_DEPOSITO='" & BusinessEntities.Definiciones.MiFecha(FechaCierre) & "', " & _
                        " FECHA_ACTUALIZA='" & BusinessEntities.Definiciones.MiFecha(Now) & "', " & _
                        " MAQUINA_ACTUALIZA='" & BusinessEntities.Definiciones.Maquina() & "', " & _
                        " USUARIO_ACTUALIZA='" & ConfigurationManager.AppSettings("usuario_id") & "' " & _
                        " WHERE IDCIERRE IN (select distinct IDCIERRE from CIERRE_CAJA_DEPOSITO where IDGRUPODEPOSITO=@grupo_deposito)"
                    oCmd = db.GetSqlStringCommand(sql)
                    oCmd.CommandTimeout = 100000000
                    db.AddInParameter(oCmd, "@grupo_deposito", DbType.String, If(IDGRUPODEPOSITO, ""))
                    ' Commits only when some closing was updated. Otherwise it rolls back, and the
                    ' dates read earlier are still returned.
                    If db.ExecuteNonQuery(oCmd, oTrn) >= 1 Then
                        oTrn.Commit()
                    Else
                        oTrn.Rollback()
                    End If

                Catch ex As Exception
                    oTrn.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return data
    End Function

    ''' <summary>
    ''' Returns True when the branch has, on that date, at least one document whose movement amounts
    ''' add up to more than its total. Document codes '003', '026' and '069' and payment form '021'
    ''' are left out of the check.
    ''' </summary>
    Public Shared Function Valida_Movimientos(ByVal idsucursal As Integer, ByVal fecha As Date) As Boolean
        Dim rpta As Boolean
        Dim oCmd As DbCommand
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim Dr As DbDataReader
        Dim sql As String = ""

        Try
            Using oCn As DbConnection = db.CreateConnection
                oCn.Open()
                Dim oTrn As DbTransaction = oCn.BeginTransaction
                Try

                    ' Rows are grouped per document, and HAVING keeps only the documents whose
                    ' movements exceed the total. Example: a document totalling 100 with movements
                    ' of 60 and 50 sums to 110, so it is returned, and the method yields True.
                    sql = "SELECT A.FECHA_DOCUMENTO, A.IDSUCURSAL, A.MAQUINA_CREACION, A.CODIGO_DOCUMENTO, " _
                        & "A.NUMERO_SERIE, " _
                        & "A.NUMERO_DOCUMENTO, A.IMPORTE_TOTAL, SUM(B.IMPORTE) AS 'IMPORTE MOVIMIENTO' " _
                        & "FROM CABECERA_DOCUMENTO A WITH (NOLOCK) INNER JOIN MOVIMIENTO_DOCUMENTO B WITH (NOLOCK) ON A.IDTRANSACCION = B.IDTRANSACCION " _
                        & "WHERE A.CODIGO_DOCUMENTO NOT IN ( '003', '026', '069' ) " _
                        & "AND B.CODIGO_FORMA_PAGOVENTA NOT IN('021') " _
                        & "AND A.FECHA_DOCUMENTO = CONVERT(VARCHAR(8),'" + BusinessEntities.Definiciones.MiFecha(fecha) + "',112) " _
                        & "AND A.idsucursal = " + CStr(idsucursal) _
                        & " GROUP BY " _
                        & "A.FECHA_DOCUMENTO, A.IDSUCURSAL, A.MAQUINA_CREACION, A.CODIGO_DOCUMENTO, A.NUMERO_SERIE, A.NUMERO_DOCUMENTO, " _
                        & "A.IMPORTE_TOTAL HAVING SUM(B.IMPORTE) > A.IMPORTE_TOTAL ORDER BY 1"

                    oCmd = db.GetSqlStringCommand(sql)
                    oCmd.CommandTimeout = 100000000
                    Dr = db.ExecuteReader(oCmd)
                    Using Dr
                    ' Any returned row sets the result to True. The loop only reads through the
                    ' rows, and an empty result gives False.
                    If Dr.HasRows Then
                        Do While Dr.Read
                            rpta = True
                        Loop
                    Else
                        rpta = False
                    End If
                    End Using

                    Return rpta

                Catch ex As Exception
                    rpta = False
                    Throw New Exception(ex.Message)
                End Try

            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
