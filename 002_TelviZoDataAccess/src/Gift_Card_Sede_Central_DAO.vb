Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
''' <summary>
''' Shared data-access functions for gift cards. They write and read a header table
''' (cabecera_gift_card) and a movement table (detalle_gift_card), always filtered by the
''' "idempresa" app setting. The write methods take an optional caller transaction and commit it
''' only when they opened it themselves. Each method rethrows any error as a new Exception that
''' carries only the original message, so the original exception type and stack trace are lost.
''' </summary>
Public Class Gift_Card_Sede_Central_DAO

#Region "TRX_GIFT_CARD"
    ''' <summary>
    ''' Nueva Transaccion Tienda, gift_card_pos
    ''' </summary>
    ''' <param name="BE"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Nuevo(ByVal BE As BusinessEntities.Gift_Pos_BE, ByVal Flag_SC As Boolean, Optional ByVal transaccion As DbTransaction = Nothing) As Boolean
        ' db and db1 use the same connection string. Only db1 runs commands. The connection from
        ' db holds transaction tx, which is committed or rolled back together with tx_th but never
        ' has a command executed under it.
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim db1 As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmdCommand As DbCommand
        Dim secuencia_detalle As Integer = 0
        Dim secuencia As Integer = 0
        Dim sSQL, sSQL1, sSQL2 As String
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                ' tx stays on cn for the whole call and must be ended on every exit path, because
                ' the Using block only disposes the connection.
                Dim tx As DbTransaction = cn.BeginTransaction
                Using cn1 As DbConnection = db1.CreateConnection()
                    cn1.Open()
                    Dim tx_th As DbTransaction
                    ' When the caller supplies a transaction, every command below runs on that
                    ' transaction's connection, because the Enterprise Library overloads that take
                    ' a DbTransaction use it. cn1 then stays open but idle.
                    If Not IsNothing(transaccion) Then
                        tx_th = transaccion
                    Else
                        tx_th = cn1.BeginTransaction
                    End If

                    Try
                        'validando la transaccion
                        secuencia = 0
                        ' Counts the existing headers for this card and company. The result in
                        ' secuencia later decides between inserting a new header and only
                        ' appending details.
                        sSQL = "SELECT COUNT(gift_card) AS cont FROM cabecera_gift_card WHERE gift_card=@gift_card AND idempresa=@idempresa"
                        cmdCommand = db1.GetSqlStringCommand(sSQL)
                        db1.AddInParameter(cmdCommand, "@gift_card", DbType.String, "" & BE.Gift_Card)
                        db1.AddInParameter(cmdCommand, "@idempresa", DbType.String, "" & System.Configuration.ConfigurationManager.AppSettings("idempresa"))
                        ' CommandTimeout is in seconds, so 100,000,000 is about 3.2 years. In
                        ' practice this means no timeout. The same value is used on every command
                        ' in this class.
                        cmdCommand.CommandTimeout = 100000000
                        Using rstApertura As DbDataReader = db1.ExecuteReader(cmdCommand, tx_th)
                            With rstApertura
                                If .HasRows Then
                                    Do While .Read
                                        ' The count arrives as an Object and is narrowed to
                                        ' Integer by implicit conversion. COUNT returns a single
                                        ' row, so the loop runs once.
                                        secuencia = .Item("cont")
                                    Loop
                                End If
                                .Close()
                            End With
                        End Using
                        ' A negative count commits both transactions and reports success without
                        ' writing anything.
                        If (secuencia < 0) Then
                            tx.Commit()
                            tx_th.Commit()
                            Return True
                        End If
                        cmdCommand.Dispose()


                        Dim n As Integer = 0
                        ' With idauditoria zero or negative, execution skips straight to the
                        ' rollback and returns False. Nothing is written.
                        If BE.idauditoria > 0 Then

                            'Secuencia Apertura
                            Dim secuencia_apertura As Integer = 1
                            ' Assigns a sequence number to every detail before any insert runs.
                            ' The highest stored secuencia for the card is re-read on each pass,
                            ' but nothing is inserted inside the loop, so every pass reads the
                            ' same maximum. The offset n then spreads the rows apart.
                            For Each row As BusinessEntities.Gift_Pos_BE.DetalleBE In BE.detalles
                                ' The lookup filters by gift_card only, not by idempresa. It runs
                                ' inside tx_th, so it sees rows already written earlier in a
                                ' caller's transaction.
                                sSQL = "SELECT TOP 1 secuencia FROM detalle_gift_card WHERE gift_card=@gift_card ORDER BY secuencia DESC"
                                cmdCommand = db1.GetSqlStringCommand(sSQL)
                                db1.AddInParameter(cmdCommand, "@gift_card", DbType.String, "" & BE.Gift_Card)
                                cmdCommand.CommandTimeout = 100000000
                                Using rstDetalle As DbDataReader = db1.ExecuteReader(cmdCommand, tx_th)
                                    With rstDetalle
                                        If .HasRows Then
                                            Do While .Read
                                                ' Example: if the card's highest stored secuencia is
                                                ' 4, this yields 5. With no stored rows the Else
                                                ' branch gives 1.
                                                secuencia_apertura = (.Item("secuencia") + 1)
                                            Loop
                                        Else
                                            secuencia_apertura = 1
                                        End If
                                        .Close()
                                    End With
                                End Using
                                cmdCommand.Dispose()
                                sSQL = ""
                                ' Writes the number back into the caller's detail object, so the
                                ' caller sees the assigned sequences afterwards. Example: stored
                                ' maximum 4 and three details give 5, 6 and 7. With no stored rows
                                ' they get 1, 2 and 3.
                                row.Secuencia = secuencia_apertura + n
                                n += 1
                            Next

                            sSQL = ""
                            ' codigo_empresa is built in SQL as the text '0' prefixed to
                            ' idempresa, so an idempresa of "1" stores "01". idauditoria is
                            ' written into the statement as a numeric literal, not as a parameter.
                            sSQL = "INSERT INTO cabecera_gift_card (codigo_empresa,idempresa,gift_card,idsucursal,codigo_estado,idauditoria) " &
                            "VALUES ('0' + @idempresa" &
                            ",@idempresa" &
                            ",@gift_card" &
                            ",@idsucursal" &
                            ",@codigo_estado" &
                            "," & BE.idauditoria & ")"
                            cmdCommand = db1.GetSqlStringCommand(sSQL)
                            db1.AddInParameter(cmdCommand, "@idempresa", DbType.String, "" & System.Configuration.ConfigurationManager.AppSettings("idempresa"))
                            db1.AddInParameter(cmdCommand, "@gift_card", DbType.String, "" & BE.Gift_Card)
                            db1.AddInParameter(cmdCommand, "@codigo_estado", DbType.String, "" & BE.Codigo_Estado)
                            db1.AddInParameter(cmdCommand, "@idsucursal", DbType.String, "" & BE.idsucursal)
                            cmdCommand.CommandTimeout = 100000000
                            ' Only a card with no existing header gets a new one. When the card
                            ' already exists, the Else branch appends the details alone.
                            If secuencia = 0 Then
                                ' The header insert must affect exactly one row before any detail
                                ' is written. Any other count falls through to the rollback.
                                If db1.ExecuteNonQuery(cmdCommand, tx_th) = 1 Then
                                    'generando la el detalle
                                    sSQL1 = ""
                                    sSQL2 = ""
                                    ' valores collects the per-row parameters. Their names carry
                                    ' the running row number secuencia_detalle, so names stay
                                    ' unique inside the single batch (the second row uses
                                    ' @docrefer2, @beneficiario2, and so on).
                                    Dim valores As New Dictionary(Of String, String)
                                    For Each row As BusinessEntities.Gift_Pos_BE.DetalleBE In BE.detalles
                                        secuencia_detalle = secuencia_detalle + 1
                                        ' Appends one INSERT per detail to a single batch, with
                                        ' statements separated by "; ". The codigo_gift column
                                        ' receives @gift_card, the same value as the gift_card
                                        ' column. secuencia, importe and factor are embedded as
                                        ' quoted literals taken from the row's values.
                                        sSQL1 = sSQL1 & "INSERT INTO detalle_gift_card (" _
                                                & "codigo_empresa," _
                                                & "idempresa," _
                                                & "gift_card" _
                                                & ",secuencia," _
                                                & "fecha" _
                                                & ",codigo_gift" _
                                                & ",docrefer," _
                                                & "beneficiario" _
                                                & ",codigo_movimiento_caja," _
                                                & "codigo_moneda" _
                                                & ",importe," _
                                                & "factor" _
                                                & ",codigo_estado" _
                                          & ")" _
                                        & "VALUES ('0' + @idempresa" _
                                                & "," _
                                                & "@idempresa" _
                                                & ",@gift_card" _
                                                & ",'" & row.Secuencia & "'," _
                                                & "'"
                                        ' The date part is dropped with .Date and the result is
                                        ' formatted by BusinessEntities.Definiciones.MiFecha
                                        ' before being placed between quotes.
                                        sSQL1 = sSQL1 & BusinessEntities.Definiciones.MiFecha(row.Fecha.Date) _
                                                & "'" _
                                                & ",@gift_card," _
                                                & "@docrefer" & secuencia_detalle & "," _
                                                & "@beneficiario" & secuencia_detalle _
                                                & "," & IIf(row.Codigo_Movimiento_Caja = 0, "NULL", "'" & row.Codigo_Movimiento_Caja & "'") _
                                                & "," & "@moneda" & secuencia_detalle _
                                                & ",'" & row.Importe & "'," _
                                                & "'" & row.Factor & "'" _
                                                & ",@estado" & secuencia_detalle _
                                          & "); "
                                        ' Each value is turned into a string with "" &, so a
                                        ' Nothing value becomes an empty string rather than
                                        ' DBNull.
                                        valores("@docrefer" & secuencia_detalle) = "" & row.DocRefer
                                        valores("@beneficiario" & secuencia_detalle) = "" & row.Beneficiario
                                        valores("@moneda" & secuencia_detalle) = "" & row.Codigo_Moneda
                                        valores("@estado" & secuencia_detalle) = "" & row.Codigo_Estado
                                    Next
                                    ' @idempresa and @gift_card are added once and shared by every
                                    ' INSERT in the batch.
                                    cmdCommand = db1.GetSqlStringCommand(sSQL1)
                                    db1.AddInParameter(cmdCommand, "@idempresa", DbType.String, "" & System.Configuration.ConfigurationManager.AppSettings("idempresa"))
                                    db1.AddInParameter(cmdCommand, "@gift_card", DbType.String, "" & BE.Gift_Card)
                                    For Each valor As KeyValuePair(Of String, String) In valores
                                        db1.AddInParameter(cmdCommand, valor.Key, DbType.String, valor.Value)
                                    Next
                                    cmdCommand.CommandTimeout = 100000000
                                    ' For a batch, ExecuteNonQuery returns the total rows affected
                                    ' by all statements. At least one row per detail is required,
                                    ' so three details need a result of 3 or more.
                                    If db1.ExecuteNonQuery(cmdCommand, tx_th) >= secuencia_detalle Then
                                        tx.Commit()
                                        ' tx_th is committed only when this method began it. A
                                        ' caller-supplied transaction is left open for the caller
                                        ' to commit.
                                        If IsNothing(transaccion) Then tx_th.Commit()
                                        Return True
                                    End If
                                End If
                            Else
                                'generando la el detalle
                                sSQL1 = ""
                                sSQL2 = ""
                                Dim valores As New Dictionary(Of String, String)
                                For Each row As BusinessEntities.Gift_Pos_BE.DetalleBE In BE.detalles
                                    secuencia_detalle = secuencia_detalle + 1
                                    sSQL1 = sSQL1 & "INSERT INTO detalle_gift_card (" _
                                                & "codigo_empresa," _
                                                & "idempresa," _
                                                & "gift_card" _
                                                & ",secuencia," _
                                                & "fecha" _
                                                & ",codigo_gift" _
                                                & ",docrefer," _
                                                & "beneficiario" _
                                                & ",codigo_movimiento_caja," _
                                                & "codigo_moneda" _
                                                & ",importe," _
                                                & "factor" _
                                                & ",codigo_estado" _
                                          & ")" _
                                        & "VALUES ('0' + @idempresa" _
                                                & "," _
                                                & "@idempresa" _
                                                & ",@gift_card" _
                                                & ",'" & row.Secuencia & "'," _
                                                & "'"
                                    sSQL1 = sSQL1 & BusinessEntities.Definiciones.MiFecha(row.Fecha.Date) _
                                                & "'" _
                                                & ",@gift_card," _
                                                & "@docrefer" & secuencia_detalle & "," _
                                                & "@beneficiario" & secuencia_detalle _
                                                & "," & IIf(row.Codigo_Movimiento_Caja = 0, "NULL", "'" & row.Codigo_Movimiento_Caja & "'") _
                                                & "," & "@moneda" & secuencia_detalle _
                                                & ",'" & row.Importe & "'," _
                                                & "'" & row.Factor & "'" _
                                                & ",@estado" & secuencia_detalle _
                                          & "); "
                                    valores("@docrefer" & secuencia_detalle) = "" & row.DocRefer
                                    valores("@beneficiario" & secuencia_detalle) = "" & row.Beneficiario
                                    valores("@moneda" & secuencia_detalle) = "" & row.Codigo_Moneda
                                    valores("@estado" & secuencia_detalle) = "" & row.Codigo_Estado
                                Next
                                cmdCommand = db1.GetSqlStringCommand(sSQL1)
                                db1.AddInParameter(cmdCommand, "@idempresa", DbType.String, "" & System.Configuration.ConfigurationManager.AppSettings("idempresa"))
                                db1.AddInParameter(cmdCommand, "@gift_card", DbType.String, "" & BE.Gift_Card)
                                For Each valor As KeyValuePair(Of String, String) In valores
                                    db1.AddInParameter(cmdCommand, valor.Key, DbType.String, valor.Value)
                                Next
                                cmdCommand.CommandTimeout = 100000000
                                ' Same success rule as the first branch: the total affected rows
                                ' must reach the number of details.
                                If db1.ExecuteNonQuery(cmdCommand, tx_th) >= secuencia_detalle Then
                                    tx.Commit()
                                    If IsNothing(transaccion) Then tx_th.Commit()
                                    Return True
                                End If
                            End If
                        End If
                        ' Reached when idauditoria was not positive or an insert affected fewer
                        ' rows than required. tx_th is rolled back even when it is the caller's
                        ' transaction.
                        tx.Rollback()
                        tx_th.Rollback()
                        Return False
                    Catch ex As Exception
                        ' Any database or conversion error rolls back both transactions, including
                        ' a caller-supplied one, before rethrowing.
                        tx.Rollback()
                        tx_th.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Appends movement rows to detalle_gift_card for any number of cards in one batch. Each row is
    ''' keyed by its own Codigo_Gift rather than a single card. No header is checked or created. The
    ''' call succeeds when the batch affects at least one row. Flag_SC is not read.
    ''' </summary>
    Public Shared Function Nuevo_Detalle(ByVal BE As BusinessEntities.Gift_Card_Sede_Central_BE, ByVal Flag_SC As Boolean, Optional ByVal transaccion As DbTransaction = Nothing) As Boolean
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim db1 As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmdCommand As DbCommand
        Dim secuencia_detalle As Integer = 0
        ' nSecuencia is reused for every row. It holds the next stored sequence for that row's
        ' card, then the value actually inserted.
        Dim nSecuencia As Integer = 0
        Dim sSQL, sSQL2 As String
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction
                Using cn1 As DbConnection = db1.CreateConnection()
                    cn1.Open()
                    Dim tx_th As DbTransaction
                    If Not IsNothing(transaccion) Then
                        tx_th = transaccion
                    Else
                        tx_th = cn1.BeginTransaction
                    End If

                    Try
                        sSQL2 = ""
                        Dim valores As New Dictionary(Of String, String)
                        ' secuencias is keyed by card code and shared across the loop, so rows for
                        ' the same card within one call can be numbered apart by
                        ' Util.SiguienteEnLote.
                        Dim secuencias As New Dictionary(Of String, Integer)
                        For Each row As BusinessEntities.Gift_Card_Sede_Central_BE.DetalleBE In BE.Detalles
                            secuencia_detalle = secuencia_detalle + 1
                            ' Reads the highest stored secuencia for this row's card within tx_th.
                            ' The batch has not run yet, so earlier rows of the same call are not
                            ' visible here.
                            sSQL = "SELECT TOP 1 secuencia FROM detalle_gift_card WHERE gift_card=@codigo_gift ORDER BY secuencia DESC"
                            cmdCommand = db1.GetSqlStringCommand(sSQL)
                            db1.AddInParameter(cmdCommand, "@codigo_gift", DbType.String, "" & row.Codigo_Gift)
                            cmdCommand.CommandTimeout = 100000000
                            Using rstDetalle As DbDataReader = db1.ExecuteReader(cmdCommand, tx_th)
                                With rstDetalle
                                    If .HasRows Then
                                        Do While .Read
                                            ' Example: a stored maximum of 9 gives 10. A card with
                                            ' no movements starts at 1.
                                            nSecuencia = (.Item("secuencia") + 1)
                                        Loop
                                    Else
                                        nSecuencia = 1
                                    End If
                                    .Close()
                                End With
                            End Using
                            cmdCommand.Dispose()
                            sSQL = ""
                            ' The stored next value and this card's entry in secuencias go to
                            ' Util.SiguienteEnLote, and its result becomes the secuencia written
                            ' for the row.
                            nSecuencia = Util.SiguienteEnLote(secuencias, "" & row.Codigo_Gift, nSecuencia)
                            ' The gift_card column always gets the numbered @codigo_gift
                            ' parameter. idsucursal, docrefer, idtransaccion, moneda and estado
                            ' are all numbered per row so they stay distinct within the batch.
                            sSQL2 = sSQL2 & "INSERT INTO detalle_gift_card (codigo_empresa,idempresa,gift_card" &
                                ",secuencia,fecha,codigo_gift,idsucursal,docrefer,idtransaccion,codigo_moneda,importe,factor,codigo_estado)" &
                            "VALUES ('0' + @idempresa" &
                                ",@idempresa" &
                                ",@codigo_gift" & secuencia_detalle &
                                ",'" & nSecuencia & "'," &
                                "'"

                            sSQL2 = sSQL2 & BusinessEntities.Definiciones.MiFecha(row.Fecha.Date) &
                                "'," &
                                "" &
                                 IIf(row.Codigo_Gift = 0, "NULL", "@codigo_gift" & secuencia_detalle) &
                                "," & "@idsucursal" & secuencia_detalle &
                                ",@docrefer" & secuencia_detalle & "," &
                                 "@idtransaccion" & secuencia_detalle & "," &
                                "@moneda" & secuencia_detalle &
                                ",'" & row.Importe & "'," &
                                "'" & row.Factor & "'" &
                                ",@estado" & secuencia_detalle &
                                "); "
                            ' Codigo_Gift is numeric here and is stored as its string form.
                            valores("@codigo_gift" & secuencia_detalle) = "" & row.Codigo_Gift
                            valores("@idsucursal" & secuencia_detalle) = "" & row.idsucursal
                            valores("@docrefer" & secuencia_detalle) = "" & row.DocRefer
                            valores("@idtransaccion" & secuencia_detalle) = "" & row.idtransaccion
                            valores("@moneda" & secuencia_detalle) = "" & row.Codigo_Moneda
                            valores("@estado" & secuencia_detalle) = "" & row.Codigo_Estado
                        Next
                        cmdCommand = db1.GetSqlStringCommand(sSQL2)
                        db1.AddInParameter(cmdCommand, "@idempresa", DbType.String, "" & System.Configuration.ConfigurationManager.AppSettings("idempresa"))
                        For Each valor As KeyValuePair(Of String, String) In valores
                            db1.AddInParameter(cmdCommand, valor.Key, DbType.String, valor.Value)
                        Next
                        cmdCommand.CommandTimeout = 100000000
                        ' Unlike Nuevo, success needs only one affected row in total, not one per
                        ' detail.
                        If (db1.ExecuteNonQuery(cmdCommand, tx_th) >= 1) Then
                            ' With a caller-supplied transaction nothing is committed here, not
                            ' even the local tx. The Using block then disposes cn while tx is
                            ' still open.
                            If Not (IsNothing(transaccion)) Then
                            Else
                                tx.Commit()
                                tx_th.Commit()
                            End If
                            Return True
                        End If
                        ' No rows were affected, so both transactions are rolled back. A supplied
                        ' caller transaction is rolled back too.
                        tx.Rollback()
                        tx_th.Rollback()
                        Return False
                    Catch ex As Exception
                        tx.Rollback()
                        tx_th.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads one card's header totals with a NOLOCK hint and no transaction. Con is appended
    ''' verbatim after the WHERE clause, so it must be SQL that continues that clause, for example
    ''' starting with " and ". An empty string adds nothing.
    ''' </summary>
    Public Shared Function Obtener_Cabecera(ByVal Gift_Card As String,
                                       ByVal Con As String) As BusinessEntities.Gift_Card_Sede_Central_BE
        Dim db As SqlDatabase
        Dim sSQL As String = "select a.gift_card,isnull(a.ingresos,0.0) as ingresos,isnull(a.egresos,0.0) as egresos," &
               "a.fecha_creacion " &
               "from cabecera_gift_card a with (nolock) " &
               "where a.idempresa=@idempresa and a.gift_card=@gift_card "
        If Con <> "" Then
            sSQL = sSQL & Con
        End If

        db = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmdCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        db.AddInParameter(cmdCommand, "@idempresa", DbType.String, "" & System.Configuration.ConfigurationManager.AppSettings("idempresa"))
        db.AddInParameter(cmdCommand, "@gift_card", DbType.String, "" & Gift_Card)
        Dim q As New BusinessEntities.Gift_Card_Sede_Central_BE
        Try
            Using rst As DbDataReader = db.ExecuteReader(cmdCommand)
                If rst.HasRows Then
                    ' If several headers match, each Read overwrites the fields, so the last row
                    ' returned wins.
                    Do While rst.Read
                        With rst
                            q.Gift_Card = IIf(IsDBNull(.Item("gift_card")), "", .Item("gift_card"))
                            ' Null totals are already turned into 0.0 by isnull in the query. This
                            ' check only guards the conversion.
                            q.Ingresos = IIf(IsDBNull(.Item("ingresos")), 0.0, .Item("ingresos"))
                            q.Egresos = IIf(IsDBNull(.Item("egresos")), 0.0, .Item("egresos"))
                            ' A null fecha_creacion becomes Nothing, which for a Date field means
                            ' its default value.
                            q.Fecha_Creacion = IIf(IsDBNull(.Item("fecha_creacion")), Nothing, .Item("fecha_creacion"))
                        End With
                    Loop
                    Return q
                End If
                ' When nothing is found, the method still returns an entity, but with Gift_Card
                ' set to "" so callers can tell it is empty.
                q.Gift_Card = ""
                Return q
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)


        End Try
    End Function

    ''' <summary>
    ''' Lists every header of the company with its balance, branch, state, and beneficiary name and
    ''' date from gift_pos. The rows are ordered by card. saldo treats null totals as 0: ingresos
    ''' 100 and egresos 30 give 70. The left joins keep cards with no matching branch, state or
    ''' gift_pos row. A card with several gift_pos rows appears once per row.
    ''' </summary>
    Public Shared Function ListaCabecera() As DataTable
        Dim sSQL As String = "select a.gift_card,isnull(a.ingresos,0.0) as ingresos,isnull(a.egresos,0.0) as egresos,(isnull(a.ingresos,0.0) - isnull(a.egresos,0.0)) as saldo,movimientos," &
        "c.estado, b.sucursal " &
              ",beneficiario=d.nombre ,d.fecha ,a.codigo_estado from cabecera_gift_card a left join m_sucursales b on a.idsucursal=b.idsucursal " &
                "left join m_estados c on a.codigo_estado=c.codigo_estado " &
                "left join gift_pos d on a.gift_Card=d.gift_card " &
                "where a.idempresa=@idempresa order by a.gift_card"

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmdCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        db.AddInParameter(cmdCommand, "@idempresa", DbType.String, "" & System.Configuration.ConfigurationManager.AppSettings("idempresa"))
        Dim Table As DataTable
        Try
            Table = db.ExecuteDataSet(cmdCommand).Tables(0)
            Return Table

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try
    End Function


    ''' <summary>
    ''' Lists corporate cards only: flag_corporativo must be 'S', and a null flag counts as 'N'. The
    ''' inner join with CENTROCOSTO drops any card whose cost center has no row with a non-null
    ''' CENTRO_COSTO_PADRE.
    ''' </summary>
    Public Shared Function ListaGCCorporativo() As DataTable
        ' Beneficiario is taken from the card's newest movement, by highest secuencia, that has a
        ' non-empty beneficiario. It is NULL when there is none.
        Dim sSQL As String = "select " &
                            "a.gift_card as 'Gift Card',isnull(a.ingresos,0.0) as Ingresos,isnull(a.egresos,0.0) as Egresos,(isnull(a.ingresos,0.0) - isnull(a.egresos,0.0)) as Saldo," &
                            "Beneficiario=(select top 1 beneficiario from detalle_gift_card with (nolock) where gift_card = a.gift_card and beneficiario is not null and beneficiario <> '' order by secuencia desc )" &
                            " ,a.fecha_creacion as 'Fecha', D.Descripcion as 'Centro Costo'" &
                            " from cabecera_gift_card a WITH (NOLOCK)" &
                            " left join m_estados c WITH (NOLOCK) on a.codigo_estado=c.codigo_estado" &
                            " INNER JOIN CENTROCOSTO D WITH (NOLOCK) ON A.CENTRO_COSTO = D.CENTRO_COSTO AND D.CENTRO_COSTO_PADRE IS NOT NULL" &
                " where a.idempresa=@idempresa" &
                " and isnull(a.flag_corporativo,'N') = 'S'" &
                " order by a.gift_card"

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmdCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        db.AddInParameter(cmdCommand, "@idempresa", DbType.String, "" & System.Configuration.ConfigurationManager.AppSettings("idempresa"))
        Dim Table As DataTable
        Try
            Table = db.ExecuteDataSet(cmdCommand).Tables(0)
            Return Table

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Lists one card's movements in sequence order, excluding rows whose codigo_estado is '05'.
    ''' The amount is split by sign: factor 1 puts importe in ingresos and factor -1 puts it in
    ''' egresos. Any other factor shows 0.0 in both columns.
    ''' </summary>
    Public Shared Function ListaDetalle(ByVal Gift_Card As String) As DataTable
        ' documento joins the document's abbreviation with its series and number, each passed
        ' through dbo.formatnum with masks '000' and '0000000', for the cabecera_documento row
        ' that shares the movement's idtransaccion. The estado column is also returned twice, once
        ' from the join and once from the subquery.
        Dim sSQL As String = "select a.secuencia,a.fecha,b.sucursal,a.docrefer,c.estado,a.beneficiario,gift_card,ingresos=case when factor=1 then importe else 0.0 end,egresos=case when factor=-1 then importe else 0.0 end ,a.codigo_estado ," &
                             "documento = (select (select abreviado from documentos x where x.codigo_documento = x1.codigo_documento )+' '+ dbo.formatnum(x1.numero_serie,'000')+'-'+dbo.formatnum(x1.numero_documento,'0000000') from cabecera_documento x1 where x1.idtransaccion = a.idtransaccion) ," &
                             "estado=(select estado from m_estados where codigo_estado = a.codigo_estado) " &
                             "from detalle_gift_card a " &
                             "left join m_sucursales b on a.idsucursal=b.idsucursal " &
                             "left join m_estados c on a.codigo_estado=c.codigo_estado " &
                             "where a.idempresa=@idempresa " &
            " and a.codigo_estado<>'05' and a.gift_card=@gift_card order by a.secuencia"

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmdCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        db.AddInParameter(cmdCommand, "@idempresa", DbType.String, "" & System.Configuration.ConfigurationManager.AppSettings("idempresa"))
        db.AddInParameter(cmdCommand, "@gift_card", DbType.String, "" & Gift_Card)
        Dim Table As DataTable
        Try
            Table = db.ExecuteDataSet(cmdCommand).Tables(0)
            Return Table
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a new corporate card with its first movements. It fails with a message box and
    ''' returns False if the card already exists for the company. Header fields are fixed here:
    ''' sucursal '1', idauditoria 0, flag_corporativo 'S', flag_contabilizado 'N' and the server's
    ''' current time. Detail sequences are taken from the caller's rows as they are. Flag_SC is not
    ''' read.
    ''' </summary>
    Public Shared Function Nuevo_Corporativo(ByVal BE As BusinessEntities.Gift_Card_Sede_Central_BE, ByVal Flag_SC As Boolean, Optional ByVal transaccion As DbTransaction = Nothing) As Boolean
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim db1 As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmdCommand As DbCommand
        Dim secuencia_detalle As Integer = 0
        Dim secuencia As Integer = 0
        Dim sSQL, sSQL1, sSQL2 As String
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction
                Using cn1 As DbConnection = db1.CreateConnection()
                    cn1.Open()
                    Dim tx_th As DbTransaction
                    If Not IsNothing(transaccion) Then
                        tx_th = transaccion
                    Else
                        tx_th = cn1.BeginTransaction
                    End If

                    Try
                        'validando la transaccion
                        secuencia = 0
                        ' Same existence count as in Nuevo, but here any existing header aborts
                        ' the whole call.
                        sSQL = "SELECT COUNT(gift_card) AS cont FROM cabecera_gift_card WHERE gift_card=@gift_card AND idempresa=@idempresa"
                        cmdCommand = db1.GetSqlStringCommand(sSQL)
                        db1.AddInParameter(cmdCommand, "@gift_card", DbType.String, "" & BE.Gift_Card)
                        db1.AddInParameter(cmdCommand, "@idempresa", DbType.String, "" & System.Configuration.ConfigurationManager.AppSettings("idempresa"))
                        cmdCommand.CommandTimeout = 100000000
                        Using rstApertura As DbDataReader = db1.ExecuteReader(cmdCommand, tx_th)
                            With rstApertura
                                If .HasRows Then
                                    Do While .Read
                                        secuencia = .Item("cont")
                                    Loop
                                End If
                                .Close()
                            End With
                        End Using
                        If (secuencia > 0) Then
                            ' A blocking dialog is shown before the rollback, so the transactions
                            ' stay open until the user closes it.
                            MsgBox("El GC:" & BE.Gift_Card & " ya existe", MsgBoxStyle.Critical, "Sistemas")
                            tx.Rollback()
                            tx_th.Rollback()
                            Return False
                        End If
                        cmdCommand.Dispose()


                        ' The caller's entity is changed: idAuditoria is reset to 0 before being
                        ' written into the header.
                        BE.idAuditoria = 0

                        sSQL = ""
                        ' idpersona is embedded as a literal. The creating user comes from the
                        ' "usuario_id" app setting and the machine from
                        ' BusinessEntities.Definiciones.Maquina.
                        sSQL = "INSERT INTO cabecera_gift_card (codigo_empresa,idempresa,gift_card,idsucursal,codigo_estado,idauditoria, flag_corporativo, flag_contabilizado, fecha_creacion,centro_costo, usuario_creacion, maquina_creacion, idpersona )" &
                            " VALUES ('0' + @idempresa" &
                            ",@idempresa" &
                            ",@gift_card" &
                            ",'" & "1" &
                            "',@codigo_estado" &
                            "," & BE.idAuditoria &
                            ",'S','N',getdate(),@centro_costo,@usuario,@maquina" &
                            "," & BE.idpersona &
                            ")"

                        cmdCommand = db1.GetSqlStringCommand(sSQL)
                        db1.AddInParameter(cmdCommand, "@idempresa", DbType.String, "" & System.Configuration.ConfigurationManager.AppSettings("idempresa"))
                        db1.AddInParameter(cmdCommand, "@gift_card", DbType.String, "" & BE.Gift_Card)
                        db1.AddInParameter(cmdCommand, "@codigo_estado", DbType.String, "" & BE.Codigo_Estado)
                        db1.AddInParameter(cmdCommand, "@centro_costo", DbType.String, "" & BE.centro_costos)
                        db1.AddInParameter(cmdCommand, "@usuario", DbType.String, "" & System.Configuration.ConfigurationManager.AppSettings("usuario_id"))
                        db1.AddInParameter(cmdCommand, "@maquina", DbType.String, "" & BusinessEntities.Definiciones.Maquina)
                        cmdCommand.CommandTimeout = 100000000
                        If db1.ExecuteNonQuery(cmdCommand, tx_th) = 1 Then

                            'generando la el detalle
                            sSQL1 = ""
                            sSQL2 = ""
                            Dim valores As New Dictionary(Of String, String)
                            For Each row As BusinessEntities.Gift_Card_Sede_Central_BE.DetalleBE In BE.Detalles
                                secuencia_detalle = secuencia_detalle + 1
                                ' Differs from Nuevo's detail batch in three ways: fecha and
                                ' fecha_creacion both use the server's getdate() instead of
                                ' row.Fecha, the audit user and machine are added, and
                                ' row.Secuencia is used as given with no lookup of stored
                                ' sequences.
                                sSQL1 = sSQL1 & "INSERT INTO detalle_gift_card (" _
                                                 & "codigo_empresa," _
                                                 & "idempresa," _
                                                 & "gift_card" _
                                                 & ",secuencia," _
                                                 & "fecha" _
                                                 & ",codigo_gift" _
                                                 & ",docrefer," _
                                                 & "beneficiario" _
                                                 & ",codigo_movimiento_caja," _
                                                 & "codigo_moneda" _
                                                 & ",importe," _
                                                 & "factor" _
                                                 & ",codigo_estado, fecha_creacion," _
                                                 & "usuario_creacion, maquina_creacion" _
                                           & ")" _
                                         & "VALUES ('0' + @idempresa" _
                                                 & "," _
                                                 & "@idempresa" _
                                                 & ",@gift_card" _
                                                 & ",'" & row.Secuencia & "'," _
                                                 & "getdate()" _
                                                 & ",@gift_card," _
                                                 & "@docrefer" & secuencia_detalle & "," _
                                                 & "@beneficiario" & secuencia_detalle _
                                                 & "," & IIf(row.Codigo_Movimiento_Caja = 0, "NULL", "'" & row.Codigo_Movimiento_Caja & "'") _
                                                 & "," & "@moneda" & secuencia_detalle _
                                                 & ",'" & row.Importe & "'," _
                                                 & "'" & row.Factor & "'" _
                                                 & ",@estado" & secuencia_detalle & ",getdate()," _
                                                 & "@usuario,@maquina" _
                                           & "); "
                                valores("@docrefer" & secuencia_detalle) = "" & row.DocRefer
                                valores("@beneficiario" & secuencia_detalle) = "" & row.Beneficiario
                                valores("@moneda" & secuencia_detalle) = "" & row.Codigo_Moneda
                                valores("@estado" & secuencia_detalle) = "" & row.Codigo_Estado
                            Next
                            cmdCommand = db1.GetSqlStringCommand(sSQL1)
                            db1.AddInParameter(cmdCommand, "@idempresa", DbType.String, "" & System.Configuration.ConfigurationManager.AppSettings("idempresa"))
                            db1.AddInParameter(cmdCommand, "@gift_card", DbType.String, "" & BE.Gift_Card)
                            ' @usuario and @maquina are shared by every statement in the batch,
                            ' like @idempresa and @gift_card.
                            db1.AddInParameter(cmdCommand, "@usuario", DbType.String, "" & System.Configuration.ConfigurationManager.AppSettings("usuario_id"))
                            db1.AddInParameter(cmdCommand, "@maquina", DbType.String, "" & BusinessEntities.Definiciones.Maquina)
                            For Each valor As KeyValuePair(Of String, String) In valores
                                db1.AddInParameter(cmdCommand, valor.Key, DbType.String, valor.Value)
                            Next
                            cmdCommand.CommandTimeout = 100000000
                            ' Needs at least one affected row per detail. tx_th is committed only
                            ' when this method began it.
                            If db1.ExecuteNonQuery(cmdCommand, tx_th) >= secuencia_detalle Then
                                tx.Commit()
                                If IsNothing(transaccion) Then tx_th.Commit()
                                Return True

                            End If

                        End If

                        ' Reached when the header insert did not affect exactly one row or the
                        ' details fell short.
                        tx.Rollback()
                        tx_th.Rollback()
                        Return False
                    Catch ex As Exception
                        tx.Rollback()
                        tx_th.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using


            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs the stored procedure USP_GENERA_VOUCHER_CONTABLE_GC_CORPORATIVO for one card in its own
    ''' transaction. It commits and returns True when the procedure reports at least one affected
    ''' row.
    ''' </summary>
    Public Shared Function Genera_Voucher_Contable_GC_Corporativo(ByVal Gift_Card As String) As Boolean
        Dim sSQL As String
        sSQL = "exec USP_GENERA_VOUCHER_CONTABLE_GC_CORPORATIVO @gift_card"
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmdCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction
                Try
                    ' The command is built again inside the transaction block, so only this
                    ' instance carries the @gift_card parameter.
                    cmdCommand = db.GetSqlStringCommand(sSQL)
                    db.AddInParameter(cmdCommand, "@gift_card", DbType.String, "" & Gift_Card)
                    cmdCommand.CommandTimeout = 100000000

                    ' The affected-row count is whatever the procedure reports. A reported count
                    ' of zero or -1 rolls back everything it did.
                    If (db.ExecuteNonQuery(cmdCommand, tx) >= 1) Then
                        tx.Commit()
                        Return True
                    End If
                    tx.Rollback()
                    ' Nothing converts to False for a Boolean return, so callers see False here.
                    Return Nothing
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Nuevo_Detalle for a sale received through the asynchronous queue: the gift card
    ''' movements of BE.DetalleGiftCard.
    ''' </summary>
    Public Shared Function Nuevo_Detalle2(ByVal BE As BusinessEntities.DocumentoVentaAsincrono_BE, ByVal Flag_SC As Boolean, Optional ByVal transaccion As DbTransaction = Nothing) As Boolean
        ' Copies each asynchronous gift-card line into a Gift_Card_Sede_Central_BE detail so the
        ' batch logic of Nuevo_Detalle can be reused. No sequence is set here, because
        ' Nuevo_Detalle assigns one per card from the stored maximum.
        Dim GiftCard As New BusinessEntities.Gift_Card_Sede_Central_BE
        GiftCard.Detalles = New List(Of BusinessEntities.Gift_Card_Sede_Central_BE.DetalleBE)
        For Each d As BusinessEntities.DocumentoVentaAsincrono_BE.DetalleGiftCardBE In BE.DetalleGiftCard
            Dim Detalle As New BusinessEntities.Gift_Card_Sede_Central_BE.DetalleBE
            Detalle.Codigo_Gift = d.Codigo_Gift
            Detalle.Fecha = d.Fecha
            Detalle.idsucursal = d.idsucursal
            Detalle.DocRefer = d.DocRefer
            Detalle.idtransaccion = d.idtransaccion
            Detalle.Codigo_Moneda = d.Codigo_Moneda
            Detalle.Importe = d.Importe
            Detalle.Factor = d.Factor
            Detalle.Codigo_Estado = d.Codigo_Estado
            GiftCard.Detalles.Add(Detalle)
        Next
        ' Passes the caller's transaction through unchanged, so the commit rules of Nuevo_Detalle
        ' apply as they are.
        Return Nuevo_Detalle(GiftCard, Flag_SC, transaccion)
    End Function

End Class
