' Stand-in for SQL Server: one session on one database. It runs T-SQL batches statement by
' statement on SQLite (IF/ELSE, BEGIN/END, WHILE, DECLARE/SET of variables, SET NOCOUNT, DDL,
' queries and DML), keeps the transaction of the session and reports results with SQL Server
' types.
Imports Mono.Data.Sqlite

Friend Class Variable
    Public Tipo As TipoSql
    Public Valor As Object

    Public Sub New(tipo As TipoSql, valor As Object)
        Me.Tipo = tipo
        Me.Valor = valor
    End Sub
End Class

Friend Class SesionSql
    Implements IDisposable

    Public Const SinNombre As String = "__sinnombre"
    Public ReadOnly BaseDatos As String
    Public EnTransaccion As Boolean
    Public NoCount As Boolean
    Public XactAbort As Boolean
    Public FmtOnly As Boolean
    Public FilasAfectadas As Long
    Private ReadOnly cn As SqliteConnection
    Private ReadOnly adjuntas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly puntos As New List(Of String)
    Private variables As New Dictionary(Of String, Variable)(StringComparer.OrdinalIgnoreCase)
    Private tablasVariables As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private cacheVersion As Integer = -1
    Private ReadOnly cacheColumnas As New Dictionary(Of String, Dictionary(Of String, TipoSql))(StringComparer.OrdinalIgnoreCase)
    Private cacheGlobal As Dictionary(Of String, TipoSql)

    Private Class Retorno
        Inherits Exception
    End Class

    Public Sub New(nombre As String, Optional creando As Boolean = False)
        BaseDatos = nombre
        If Not creando Then Catalogo.Asegurar(nombre)
        ' WAL lets sessions read while another one writes. Named here because Open otherwise sets
        ' journal_mode=Delete, which waits for every other session that has the file open.
        cn = New SqliteConnection("Data Source=" & Catalogo.Ruta(nombre) & ";Version=3;Pooling=False;Journal Mode=WAL")
        cn.Open()
        AddHandler cn.Update, Sub(o, e) If recolector IsNot Nothing Then recolector.Add(e.Database & "|" & e.Table & "|" & e.RowId)
        Escalar("PRAGMA busy_timeout=30000")
        For Each vista As String In VistasSistema()
            Ejecutar(vista)
        Next
        AdjuntarTodas()
    End Sub

    Private Function VistasSistema() As String()
        ' sysobjects here lists only the tables and views of the SQLite file, plus one fixed row
        ' of type 'FN', all with uid and schema_id 1. SQL Server's sysobjects also lists
        ' procedures, constraints, triggers and its other objects.
        Dim filtro As String = " m.type IN ('table','view') AND m.name NOT LIKE 'sqlite!_%' ESCAPE '!' AND m.name NOT LIKE '!_!_%' ESCAPE '!'"
        Dim bd As String = BaseDatos.Replace("'", "''")
        ' sysservers is always empty here, while SQL Server's holds at least the local server
        ' under srvid 0. The INFORMATION_SCHEMA views put every table under schema dbo. The
        ' identity view gives seed 1, increment 1 and a null last_value for every identity column,
        ' whatever the table declares.
        Return {
            "CREATE TEMP VIEW sysobjects AS SELECT m.name COLLATE TSQL AS name, m.rowid AS id, CASE m.type WHEN 'table' THEN 'U' ELSE 'V' END AS xtype, " &
            "CASE m.type WHEN 'table' THEN 'U' ELSE 'V' END AS type, 1 AS uid, m.rowid AS object_id, 1 AS schema_id FROM main.sqlite_master m WHERE" & filtro &
            " UNION ALL SELECT 'FormatNum', -1, 'FN', 'FN', 1, -1, 1",
            "CREATE TEMP VIEW syscolumns AS SELECT p.name COLLATE TSQL AS name, m.rowid AS id, m.rowid AS object_id, p.cid + 1 AS colid, p.cid + 1 AS column_id " &
            "FROM main.sqlite_master m JOIN pragma_table_info(m.name) p WHERE" & filtro,
            "CREATE TEMP VIEW systables AS SELECT name, object_id, type, schema_id FROM sysobjects WHERE xtype = 'U'",
            "CREATE TEMP VIEW sysservers AS SELECT 0 AS srvid, '' AS srvname WHERE 0",  ' master..sysservers: no linked servers
            "CREATE TEMP VIEW information_schema_tables AS SELECT '" & bd & "' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, m.name COLLATE TSQL AS TABLE_NAME, " &
            "CASE m.type WHEN 'table' THEN 'BASE TABLE' ELSE 'VIEW' END AS TABLE_TYPE FROM main.sqlite_master m WHERE" & filtro,
            "CREATE TEMP VIEW information_schema_columns AS SELECT '" & bd & "' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, m.name COLLATE TSQL AS TABLE_NAME, " &
            "p.name COLLATE TSQL AS COLUMN_NAME, p.cid + 1 AS ORDINAL_POSITION, p.dflt_value AS COLUMN_DEFAULT, CASE WHEN p.""notnull"" THEN 'NO' ELSE 'YES' END AS IS_NULLABLE, " &
            "lower(CASE WHEN instr(p.type, '(') > 0 THEN substr(p.type, 1, instr(p.type, '(') - 1) ELSE p.type END) AS DATA_TYPE " &
            "FROM main.sqlite_master m JOIN pragma_table_info(m.name) p WHERE" & filtro,
            "CREATE TEMP VIEW sysidentity_columns AS SELECT substr(g.name, length(g.tbl_name) + 14) COLLATE TSQL AS name, m.rowid AS object_id, " &
            "1 AS is_identity, 1 AS seed_value, 1 AS increment_value, 0 AS is_not_for_replication, NULL AS last_value " &
            "FROM main.sqlite_master g JOIN main.sqlite_master m ON m.type = 'table' AND m.name = g.tbl_name WHERE g.type = 'trigger' AND g.name LIKE '!_!_identidad!_%' ESCAPE '!'"}
    End Function

    ' ---------------------------------------------------------------- SQLite helpers

    Private Function Ejecutar(sql As String) As Integer
        Using cmd As SqliteCommand = cn.CreateCommand()
            cmd.CommandText = sql
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Private Function Escalar(sql As String) As Object
        Using cmd As SqliteCommand = cn.CreateCommand()
            cmd.CommandText = sql
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Shared Function ParaSqlite(v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
        If TypeOf v Is String OrElse TypeOf v Is Byte() OrElse TypeOf v Is Double OrElse TypeOf v Is Long Then Return v
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return Convert.ToInt64(v)
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return Convert.ToDouble(v)
        If TypeOf v Is DateTime Then Return TipoSql.FormatoFecha(CDate(v))
        If TypeOf v Is Guid Then Return v.ToString().ToUpperInvariant()
        Return TipoSql.ATexto(v)
    End Function

    ''' <summary>A command for the translated tokens, with the variables it names bound.</summary>
    Private Function Comando(tokens As List(Of Token)) As SqliteCommand
        Dim cmd As SqliteCommand = cn.CreateCommand()
        cmd.CommandText = Lexico.Texto(tokens)
        cmd.CommandTimeout = 30
        Dim vistos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each tk In tokens
            If tk.Tipo = TipoToken.Variable AndAlso Not tk.Texto.StartsWith("@@") AndAlso vistos.Add(tk.Texto) Then
                Dim v As Variable = Nothing
                If Not variables.TryGetValue(tk.Texto, v) Then
                    cmd.Dispose()
                    Throw New ErrorSql(137, "Must declare the scalar variable """ & tk.Texto & """.", 15)
                End If
                cmd.Parameters.Add(New SqliteParameter(tk.Texto.ToLowerInvariant(), ParaSqlite(v.Valor)))
            End If
        Next
        Return cmd
    End Function

    Private Function ErrorDe(ex As SqliteException, sql As String) As ErrorSql
        Dim lineas As String() = ex.Message.Split(ChrW(10))
        Dim m As String = lineas(lineas.Length - 1).Trim()
        ' beside another transaction a duplicate key is logged once it is known not to be a key
        ' that transaction holds (ChocaConNuevas)
        If Not (m.StartsWith("UNIQUE") AndAlso (vigilando OrElse alLado)) Then Console.Error.WriteLine("SqlServer (stand-in): " & m & " <- " & sql)
        Dim r As Text.RegularExpressions.Match
        r = Text.RegularExpressions.Regex.Match(m, "UNIQUE constraint failed: (\w+)\.")
        ' Every UNIQUE failure, from a primary key or from any other unique index, becomes error
        ' 2627 naming 'PK_' plus the table. SQL Server names the constraint that was violated and
        ' gives 2601 for a unique index that is not a constraint.
        If r.Success Then Return New ErrorSql(2627, "Violation of PRIMARY KEY constraint 'PK_" & r.Groups(1).Value & "'. Cannot insert duplicate key in object 'dbo." & r.Groups(1).Value & "'.", 14)
        r = Text.RegularExpressions.Regex.Match(m, "NOT NULL constraint failed: (\w+)\.(\w+)")
        If r.Success Then Return New ErrorSql(515, "Cannot insert the value NULL into column '" & r.Groups(2).Value & "', table '" & r.Groups(1).Value & "'; column does not allow nulls.")
        r = Text.RegularExpressions.Regex.Match(m, "no such table: (?:\w+\.)?(.+)$")
        If r.Success Then Return New ErrorSql(208, "Invalid object name '" & r.Groups(1).Value & "'.")
        r = Text.RegularExpressions.Regex.Match(m, "no such column: (.+)$")
        If r.Success Then Return New ErrorSql(207, "Invalid column name '" & r.Groups(1).Value & "'.")
        r = Text.RegularExpressions.Regex.Match(m, "near ""(.*)"": syntax error")
        If r.Success Then Return New ErrorSql(102, "Incorrect syntax near '" & r.Groups(1).Value & "'.", 15)
        r = Text.RegularExpressions.Regex.Match(m, "table (.+) already exists")
        If r.Success Then Return New ErrorSql(2714, "There is already an object named '" & r.Groups(1).Value.Trim(""""c, "["c, "]"c) & "' in the database.")
        r = Text.RegularExpressions.Regex.Match(m, "duplicate column name: (.+)$")
        If r.Success Then Return New ErrorSql(2705, "Column names in each table must be unique. Column name '" & r.Groups(1).Value & "' is specified more than once.")
        r = Text.RegularExpressions.Regex.Match(m, "no such function: (.+)$")
        If r.Success Then Return New ErrorSql(195, "'" & r.Groups(1).Value & "' is not a recognized built-in function name.", 15)
        r = Text.RegularExpressions.Regex.Match(m, "ambiguous column name: (.+)$")
        If r.Success Then Return New ErrorSql(209, "Ambiguous column name '" & r.Groups(1).Value & "'.")
        ' SQLite's locked and busy errors become 1222, the lock time-out. Any message not matched
        ' above keeps SQLite's own text under number 50000.
        If m.Contains("locked") OrElse m.Contains("busy") Then Return New ErrorSql(1222, "Lock request time out period exceeded.")
        Return New ErrorSql(50000, m)
    End Function

    ' ---------------------------------------------------------------- schema info for the translator

    Private Sub RevisarCache()
        If cacheVersion <> Catalogo.VersionEsquema Then
            cacheColumnas.Clear()
            cacheGlobal = Nothing
            cacheVersion = Catalogo.VersionEsquema
        End If
    End Sub

    Private Function Columnas(esquema As String, tabla As String) As Dictionary(Of String, TipoSql)
        RevisarCache()
        Dim clave As String = esquema & "." & tabla
        Dim r As Dictionary(Of String, TipoSql) = Nothing
        If cacheColumnas.TryGetValue(clave, r) Then Return r
        r = New Dictionary(Of String, TipoSql)(StringComparer.OrdinalIgnoreCase)
        If tabla.StartsWith("#") Then esquema = "temp"
        Try
            Using cmd As SqliteCommand = cn.CreateCommand()
                cmd.CommandText = "PRAGMA [" & esquema.Replace("]", "]]") & "].table_info([" & tabla.Replace("]", "]]") & "])"
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim nombre As String = CStr(rd("name"))
                        If Not r.ContainsKey(nombre) Then r(nombre) = TipoSql.Parsear(Convert.ToString(rd("type")))
                    End While
                End Using
            End Using
        Catch ex As SqliteException
        End Try
        cacheColumnas(clave) = r
        Return r
    End Function

    Public Function TipoColumna(esquema As String, tabla As String, columna As String) As TipoSql
        Dim cols = Columnas(esquema, tabla)
        Dim r As TipoSql = Nothing
        cols.TryGetValue(columna, r)
        Return r
    End Function

    ''' <summary>Column names of a table in their order.</summary>
    Public Function NombresColumnas(esquema As String, tabla As String) As List(Of String)
        Return Columnas(esquema, tabla).Keys.ToList()
    End Function

    Public Function BuscarColumna(columna As String) As TipoSql
        RevisarCache()
        If cacheGlobal Is Nothing Then
            cacheGlobal = New Dictionary(Of String, TipoSql)(StringComparer.OrdinalIgnoreCase)
            Dim tablas As New List(Of String)
            Using cmd As SqliteCommand = cn.CreateCommand()
                cmd.CommandText = "SELECT name FROM main.sqlite_master WHERE type IN ('table','view') ORDER BY type, name"
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        tablas.Add(rd.GetString(0))
                    End While
                End Using
            End Using
            For Each tb In tablas
                For Each kv In Columnas("main", tb)
                    If kv.Value IsNot Nothing AndAlso Not cacheGlobal.ContainsKey(kv.Key) Then cacheGlobal(kv.Key) = kv.Value
                Next
            Next
        End If
        Dim r As TipoSql = Nothing
        cacheGlobal.TryGetValue(columna, r)
        Return r
    End Function

    Public Function TipoVariable(nombre As String) As TipoSql
        Dim v As Variable = Nothing
        If variables.TryGetValue(nombre, v) Then Return v.Tipo
        Return Nothing
    End Function

    Private Function TipoAlias(nombre As String) As TipoSql
        Try
            Using cmd As SqliteCommand = cn.CreateCommand()
                cmd.CommandText = "SELECT base FROM main.__tsql_tipos WHERE nombre = @n"
                cmd.Parameters.Add(New SqliteParameter("@n", nombre))
                Dim r As Object = cmd.ExecuteScalar()
                If r IsNot Nothing AndAlso Not TypeOf r Is DBNull Then Return TipoSql.Parsear(CStr(r))
            End Using
        Catch ex As SqliteException
        End Try
        Return Nothing
    End Function

    ' ---------------------------------------------------------------- databases

    ''' <summary>Schema name under which another database is reached (ATTACH on first use).</summary>
    Public Function Adjuntar(nombre As String) As String
        Dim clave As String = Path.GetFileNameWithoutExtension(Catalogo.Ruta(nombre))
        If clave.Equals(Path.GetFileNameWithoutExtension(Catalogo.Ruta(BaseDatos)), StringComparison.OrdinalIgnoreCase) Then Return "main"
        If adjuntas.Contains(clave) Then Return clave
        Catalogo.Asegurar(nombre)
        ' SQLite attaches only outside its transaction: one that has written nothing yet (its first
        ' write is the statement naming this database) is begun again after the attach.
        Dim reabrir As Boolean = escribiendo
        ' In SQL Server a transaction can reach any database of the server at any point. Here a
        ' database not yet attached can join only before the transaction's first write.
        If reabrir AndAlso Not sinCambios Then Throw New ErrorSql(911, "Database '" & nombre & "' cannot be opened inside this transaction (stand-in: it is attached when a transaction begins or before its first write).")
        If reabrir Then TerminarEscritura("ROLLBACK")
        Using cmd As SqliteCommand = cn.CreateCommand()
            cmd.CommandText = "ATTACH DATABASE @ruta AS [" & clave & "]"
            cmd.Parameters.Add(New SqliteParameter("@ruta", Catalogo.Ruta(nombre)))
            cmd.ExecuteNonQuery()
        End Using
        adjuntas.Add(clave)
        If reabrir Then AsegurarEscritura()
        Return clave
    End Function

    Private Sub AdjuntarTodas()
        For Each b In Catalogo.Bases()
            If Not adjuntas.Contains(b) AndAlso Not b.Equals(Path.GetFileNameWithoutExtension(Catalogo.Ruta(BaseDatos)), StringComparison.OrdinalIgnoreCase) Then
                Try
                    Adjuntar(b)
                Catch ex As Exception
                End Try
            End If
        Next
    End Sub

    ' ---------------------------------------------------------------- transactions

    ' SQLite's transaction (and its write lock) begins with the first statement that writes: until
    ' then the reads see what is committed, as READ COMMITTED does, and other sessions can still
    ' write while this one only holds an open transaction.
    Private escribiendo As Boolean
    Private sinCambios As Boolean

    Public Sub IniciarTransaccion()
        ' A second BEGIN TRAN fails with 3910 in this stub. SQL Server nests it and raises
        ' @@TRANCOUNT. Here one COMMIT or ROLLBACK ends the whole transaction.
        If EnTransaccion Then Throw New ErrorSql(3910, "Transaction context in use by another session.")
        AdjuntarTodas()
        EnTransaccion = True
        escribiendo = False
        puntos.Clear()
    End Sub

    Private Sub AsegurarEscritura()
        If EnTransaccion AndAlso Not escribiendo Then
            RetenerOtra()
            Dim empezada As Boolean
            Try
                Ejecutar("BEGIN IMMEDIATE")
                empezada = True
                If retenida IsNot Nothing Then nuevasRetenida = PonerNuevas(filasRetenida)
            Catch
                If empezada Then Ejecutar("ROLLBACK")
                SoltarRetenida()
                Throw
            End Try
            propias.Clear()
            recolector = propias
            escribiendo = True
            sinCambios = True
            conEsquema = False
            SyncLock escritoras
                escritoras.Add(Me)
            End SyncLock
        End If
    End Sub

    Private Sub TerminarEscritura(sql As String)
        If Not escribiendo Then Return
        escribiendo = False
        recolector = Nothing
        Try
            If retenida IsNot Nothing AndAlso sql = "COMMIT" Then QuitarNuevas(nuevasRetenida)
            Ejecutar(sql)
        Finally
            SyncLock escritoras
                escritoras.Remove(Me)
            End SyncLock
            SoltarRetenida()
        End Try
    End Sub

    Public Sub ConfirmarTransaccion()
        EsperarTurno()
        If Not EnTransaccion Then Throw New ErrorSql(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        TerminarEscritura("COMMIT")
        EnTransaccion = False
    End Sub

    Public Sub RevertirTransaccion()
        EsperarTurno()
        If Not EnTransaccion Then Throw New ErrorSql(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        TerminarEscritura("ROLLBACK")
        EnTransaccion = False
    End Sub

    Public Sub PuntoGuardado(nombre As String)
        EsperarTurno()
        If Not EnTransaccion Then Throw New ErrorSql(628, "Cannot issue SAVE TRANSACTION when there is no active transaction.")
        AsegurarEscritura()
        sinCambios = False
        Ejecutar("SAVEPOINT [" & nombre.Replace("]", "]]") & "]")
        puntos.Add(nombre)
    End Sub

    Public Function RevertirAPunto(nombre As String) As Boolean
        If Not puntos.Contains(nombre) Then Return False
        Ejecutar("ROLLBACK TO [" & nombre.Replace("]", "]]") & "]")
        Return True
    End Function

    ' ---------------------------------------------------------------- writes beside another transaction

    ' SQL Server locks rows: a write of a connection without a transaction goes through at once
    ' while another connection's transaction holds other rows. SQLite has one writer a database, so
    ' the open transaction steps aside: its rows are read as they stand, it is rolled back, the write
    ' runs and commits on its own connection, and the transaction begins again with its rows written
    ' back. A write that meets a row of that transaction is undone and waits
    ' for its end, as the row lock makes it wait. A transaction that changed the schema or holds a
    ' save point does not step aside: the write waits.
    Private Shared ReadOnly escritoras As New List(Of SesionSql)
    Private ReadOnly propias As New HashSet(Of String)
    Private recolector As HashSet(Of String)
    Private conEsquema As Boolean
    Private alLado As Boolean

    Private Function OtraEscritora() As SesionSql
        SyncLock escritoras
            Return escritoras.FirstOrDefault(Function(e) e IsNot Me AndAlso e.apartadaPor Is Nothing AndAlso Catalogo.Ruta(e.BaseDatos) = Catalogo.Ruta(BaseDatos))
        End SyncLock
    End Function

    Private Function PuedeApartarse() As Boolean
        Return escribiendo AndAlso apartadaPor Is Nothing AndAlso retenida Is Nothing AndAlso Not conEsquema AndAlso puntos.Count = 0
    End Function

    Private Function EscribirAlLado(s As List(Of Token), res As List(Of Resultado)) As Boolean
        Dim a As SesionSql = OtraEscritora()
        If a Is Nothing Then Return False
        Dim antes As Integer = res.Count
        Dim choca As Boolean
        SyncLock a
            If Not a.PuedeApartarse() Then Return False
            Dim filas As Dictionary(Of String, String) = a.Apartarse()
            Try
                Dim mias As New HashSet(Of String)
                Ejecutar("BEGIN IMMEDIATE")
                Dim nuevas As List(Of String) = PonerNuevas(filas)
                recolector = mias
                alLado = True
                Try
                    EjecutarSentencia(s, res)
                    choca = mias.Overlaps(filas.Keys)
                Catch ex As Exception When ChocaConNuevas(ex, nuevas, s)
                    choca = True
                Catch
                    Ejecutar("ROLLBACK")
                    Throw
                Finally
                    recolector = Nothing
                    alLado = False
                End Try
                If Not choca Then QuitarNuevas(nuevas)
                Ejecutar(If(choca, "ROLLBACK", "COMMIT"))
            Finally
                a.Volver(filas)
            End Try
        End SyncLock
        If Not choca Then Return True
        res.RemoveRange(antes, res.Count - antes)
        ' A write that meets a row of the other transaction gives up with 1222 after 30 seconds.
        ' SQL Server's default LOCK_TIMEOUT of -1 makes it wait until that transaction ends.
        Dim limite As DateTime = DateTime.Now.AddSeconds(30)
        While a.escribiendo
            If DateTime.Now > limite Then Throw EsperaAgotada(s)
            Threading.Thread.Sleep(20)
        End While
        Return False
    End Function

    ' A transaction's first write beside another connection's transaction: the other one steps
    ' aside (as above) until this one ends, and waits meanwhile. A statement of this one that meets
    ' a row of the other is undone and fails, as it would wait for a transaction that waits for it.
    Private apartadaPor As SesionSql
    Private retenida As SesionSql
    Private filasRetenida As Dictionary(Of String, String)
    Private nuevasRetenida As List(Of String)
    Private vigilando As Boolean

    Private Sub RetenerOtra()
        Dim a As SesionSql = OtraEscritora()
        If a Is Nothing Then Return
        SyncLock a
            If Not a.PuedeApartarse() Then Return
            filasRetenida = a.Apartarse()
            a.apartadaPor = Me
            retenida = a
        End SyncLock
    End Sub

    Private Sub SoltarRetenida()
        Dim a As SesionSql = retenida
        If a Is Nothing Then Return
        retenida = Nothing
        SyncLock a
            Try
                a.Volver(filasRetenida)
            Finally
                a.apartadaPor = Nothing
                Threading.Monitor.PulseAll(a)
            End Try
        End SyncLock
    End Sub

    ''' <summary>Waits while another transaction holds this one aside; the caller holds the session.</summary>
    Private Sub EsperarTurno()
        ' Being held aside also ends with 1222 after 30 seconds. SQL Server's default lock wait
        ' has no limit.
        Dim limite As DateTime = DateTime.Now.AddSeconds(30)
        While apartadaPor IsNot Nothing
            If DateTime.Now > limite OrElse Not Threading.Monitor.Wait(Me, limite - DateTime.Now) Then
                Throw New ErrorSql(1222, "Lock request time out period exceeded.")
            End If
        End While
    End Sub

    Private Sub VigilarRetenida(s As List(Of Token), res As List(Of Resultado))
        Dim mias As New HashSet(Of String)
        vigilando = True
        recolector = mias
        Ejecutar("SAVEPOINT [__retenida]")
        Dim choca As Boolean
        Try
            EjecutarSentencia(s, res)
            choca = mias.Overlaps(filasRetenida.Keys)
        Catch ex As Exception When ChocaConNuevas(ex, nuevasRetenida, s)
            choca = True
        Catch
            Ejecutar("RELEASE [__retenida]")
            Throw
        Finally
            recolector = propias
            vigilando = False
        End Try
        If choca Then
            Ejecutar("ROLLBACK TO [__retenida]")
            Ejecutar("RELEASE [__retenida]")
            Throw EsperaAgotada(s)
        End If
        Ejecutar("RELEASE [__retenida]")
        propias.UnionWith(mias)
    End Sub

    ''' <summary>Steps this transaction aside: the rows it wrote as they stand now (Nothing: gone),
    ''' and its SQLite transaction rolled back.</summary>
    Private Function Apartarse() As Dictionary(Of String, String)
        Dim filas As Dictionary(Of String, String) = propias.ToDictionary(Function(k) k, Function(k) Imagen(k))
        Ejecutar("ROLLBACK")
        Return filas
    End Function

    ''' <summary>Begins this transaction again with the rows it had written.</summary>
    Private Sub Volver(filas As Dictionary(Of String, String))
        Ejecutar("BEGIN IMMEDIATE")
        Reaplicar(filas)
    End Sub

    ''' <summary>Writes the rows the transaction stepped aside had added, so that this session's
    ''' new rows take the next ids; QuitarNuevas takes them out again before it commits.</summary>
    Private Function PonerNuevas(filas As Dictionary(Of String, String)) As List(Of String)
        Dim nuevas As List(Of String) = filas.Keys.Where(Function(k) filas(k) IsNot Nothing AndAlso Imagen(k) Is Nothing).ToList()
        For Each k In nuevas
            Ejecutar(filas(k))
        Next
        Return nuevas
    End Function

    Private Sub QuitarNuevas(nuevas As List(Of String))
        Reaplicar(nuevas.ToDictionary(Function(k) k, Function(k) CStr(Nothing)))
    End Sub

    Private Shared Function EsperaAgotada(s As List(Of Token)) As ErrorSql
        Console.Error.WriteLine("SqlServer (stand-in): row lock wait timed out <- " & Lexico.Texto(s))
        Return New ErrorSql(1222, "Lock request time out period exceeded.")
    End Function

    ''' <summary>A key that one of the other transaction's new rows holds: SQL Server's key lock
    ''' makes the statement wait for that transaction.</summary>
    Private Function ChocaConNuevas(ex As Exception, nuevas As List(Of String), s As List(Of Token)) As Boolean
        Dim r As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(ex.Message, "duplicate key in object 'dbo\.(?<t>\w+)'|UNIQUE constraint failed: (?<t>\w+)\.")
        Dim choca As Boolean = r.Success AndAlso nuevas.Any(Function(k) k.Split("|"c)(1).Equals(r.Groups("t").Value, StringComparison.OrdinalIgnoreCase))
        If r.Success AndAlso Not choca Then Console.Error.WriteLine("SqlServer (stand-in): UNIQUE constraint failed: " & r.Groups("t").Value & " <- " & Lexico.Texto(s))
        Return choca
    End Function

    ''' <summary>The INSERT that writes the row again as it is now, or Nothing when it is gone.</summary>
    Private Function Imagen(clave As String) As String
        Dim partes As String() = clave.Split("|"c)
        Dim tabla As String = "[" & partes(0) & "].[" & partes(1) & "]"
        Dim cols As List(Of String) = NombresColumnas(partes(0), partes(1))
        Dim r As Object = Escalar("SELECT 'INSERT INTO " & tabla & " (rowid" & String.Concat(cols.Select(Function(c) ", [" & c & "]")) & ") VALUES (' || rowid" &
                                  String.Concat(cols.Select(Function(c) " || ', ' || quote([" & c & "])")) & " || ')' FROM " & tabla & " WHERE rowid = " & partes(2))
        Return If(TypeOf r Is String, CStr(r), Nothing)
    End Function

    Private Sub Reaplicar(filas As Dictionary(Of String, String))
        For Each fila In filas
            Dim partes As String() = fila.Key.Split("|"c)
            Ejecutar("DELETE FROM [" & partes(0) & "].[" & partes(1) & "] WHERE rowid = " & partes(2))
            If fila.Value IsNot Nothing Then Ejecutar(fila.Value)
        Next
    End Sub

    ''' <summary>sp_reset_connection: a pooled connection is handed out again. Returns True when an
    ''' open transaction was rolled back.</summary>
    Public Function Reiniciar(conservarTransaccion As Boolean) As Boolean
        ' Only these three SET options and the transaction are reset here. SQL Server's
        ' sp_reset_connection also drops the session's temporary tables and resets its other SET
        ' options, which this stub leaves as they are.
        NoCount = False
        XactAbort = False
        FmtOnly = False
        If EnTransaccion AndAlso Not conservarTransaccion Then
            Try
                RevertirTransaccion()
            Catch ex As Exception
                EnTransaccion = False
            End Try
            Return True
        End If
        Return False
    End Function

    Public Sub Cerrar()
        Try
            If EnTransaccion Then RevertirTransaccion()
        Catch ex As Exception
        End Try
        cn.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Cerrar()
    End Sub

    ' ---------------------------------------------------------------- batches and RPC

    Public Sub EjecutarLote(texto As String, parametros As List(Of ParametroRpc), resultados As List(Of Resultado))
        EsperarTurno()
        variables = New Dictionary(Of String, Variable)(StringComparer.OrdinalIgnoreCase)
        If parametros IsNot Nothing Then
            For Each p In parametros
                Dim nombre As String = If(p.Nombre.StartsWith("@"), p.Nombre, "@" & p.Nombre)
                variables(nombre) = New Variable(p.Tipo, p.Valor)
            Next
        End If
        Dim sentencias = Lexico.Dividir(Lexico.Tokenizar(texto))
        Dim tablasFuera = tablasVariables
        tablasVariables = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim acabado As Boolean = False
        ' Any error ends the whole batch here. In SQL Server with XACT_ABORT OFF, most run-time
        ' errors, such as a duplicate key or a null in a NOT NULL column, end only the statement,
        ' and the batch goes on.
        Try
            EjecutarRango(sentencias, 0, sentencias.Count, resultados)
            acabado = True
        Catch ex As Retorno
            acabado = True
        Catch ex As ErrorSql
            Throw
        Catch ex As SqliteException
            Throw ErrorDe(ex, texto)
        Catch ex As Exception
            Console.Error.WriteLine("SqlServer (stand-in): " & ex.ToString() & " <- " & texto)
            Throw New ErrorSql(50000, ex.Message)
        Finally
            ' SET XACT_ABORT ON: an error rolls back the open transaction
            If Not acabado AndAlso XactAbort AndAlso EnTransaccion Then RevertirTransaccion()
            For Each tv In tablasVariables
                Ejecutar("DROP TABLE IF EXISTS temp.[#" & tv.Replace("]", "]]") & "]")
            Next
            tablasVariables = tablasFuera
            If parametros IsNot Nothing Then
                For Each p In parametros
                    Dim v As Variable = Nothing
                    If p.Salida AndAlso variables.TryGetValue(If(p.Nombre.StartsWith("@"), p.Nombre, "@" & p.Nombre), v) Then p.Valor = v.Valor
                Next
            End If
        End Try
    End Sub

    Public Sub EjecutarRpc(llamada As LlamadaRpc, resultados As List(Of Resultado))
        ' Only sp_executesql is served; any other procedure named in an RPC gets 2812. The
        ' declaration string is skipped unread, so the values are bound with the types the client
        ' sent, not the types declared as SQL Server uses them.
        Select Case llamada.Procedimiento.ToLowerInvariant().Replace("[", "").Replace("]", "").Replace("dbo.", "")
            Case "sp_executesql"
                If llamada.Parametros.Count = 0 Then Throw New ErrorSql(201, "Procedure or function 'sp_executesql' expects parameter '@statement', which was not supplied.")
                Dim sql As String = Convert.ToString(llamada.Parametros(0).Valor)
                Dim valores As List(Of ParametroRpc) = llamada.Parametros.Skip(If(llamada.Parametros.Count > 1, 2, 1)).ToList()
                EjecutarLote(sql, valores, resultados)
            Case Else
                Throw New ErrorSql(2812, "Could not find stored procedure '" & llamada.Procedimiento & "'.")
        End Select
    End Sub

    Private Function EsBloque(s As List(Of Token)) As Boolean
        Return s.Count = 1 AndAlso s(0).Es("BEGIN")
    End Function

    ''' <summary>Index after the statement (or BEGIN...END block, or IF/ELSE) starting at j.</summary>
    Private Function FinBloque(st As List(Of List(Of Token)), j As Integer) As Integer
        If j >= st.Count Then Return j
        Dim s As List(Of Token) = st(j)
        If EsBloque(s) Then
            Dim nivel As Integer = 0
            For k As Integer = j To st.Count - 1
                If EsBloque(st(k)) Then nivel += 1
                If st(k).Count = 1 AndAlso st(k)(0).Es("END") Then
                    nivel -= 1
                    If nivel = 0 Then Return k + 1
                End If
            Next
            Return st.Count
        End If
        If s(0).Es("IF") Then
            Dim k As Integer = FinBloque(st, j + 1)
            If k < st.Count AndAlso st(k).Count = 1 AndAlso st(k)(0).Es("ELSE") Then Return FinBloque(st, k + 1)
            Return k
        End If
        If s(0).Es("WHILE") Then Return FinBloque(st, j + 1)
        Return j + 1
    End Function

    Private Sub EjecutarRango(st As List(Of List(Of Token)), desde As Integer, hasta As Integer, res As List(Of Resultado))
        Dim i As Integer = desde
        While i < hasta
            i = EjecutarUna(st, i, res)
        End While
    End Sub

    Private Function EjecutarUna(st As List(Of List(Of Token)), i As Integer, res As List(Of Resultado)) As Integer
        Dim s As List(Of Token) = st(i)
        If EsBloque(s) Then
            Dim fin As Integer = FinBloque(st, i)
            EjecutarRango(st, i + 1, fin - 1, res)
            Return fin
        End If
        If s(0).Es("IF") Then
            Dim finEntonces As Integer = FinBloque(st, i + 1)
            Dim conSino As Boolean = finEntonces < st.Count AndAlso st(finEntonces).Count = 1 AndAlso st(finEntonces)(0).Es("ELSE")
            If Condicion(s.GetRange(1, s.Count - 1)) Then
                If i + 1 < st.Count Then EjecutarUna(st, i + 1, res)
            ElseIf conSino Then
                EjecutarUna(st, finEntonces + 1, res)
            End If
            Return If(conSino, FinBloque(st, finEntonces + 1), finEntonces)
        End If
        If s(0).Es("WHILE") Then
            Dim vueltas As Integer = 0
            While Condicion(s.GetRange(1, s.Count - 1))
                EjecutarUna(st, i + 1, res)
                vueltas += 1
                ' The loop is cut off with an error after a million passes; SQL Server sets no
                ' such limit.
                If vueltas > 1000000 Then Throw New ErrorSql(50000, "WHILE sin fin.")
            End While
            Return FinBloque(st, i + 1)
        End If
        ' GO is not T-SQL, and SQL Server reports a syntax error when GO reaches it. This stub
        ' skips GO, as client tools that split batches on it do.
        If s.Count = 1 AndAlso (s(0).Es("END") OrElse s(0).Es("GO")) Then Return i + 1
        If tablasVariables.Count > 0 Then s = s.Select(Function(x) If(x.Tipo = TipoToken.Variable AndAlso tablasVariables.Contains(x.Texto), New Token(TipoToken.Nombre, "#" & x.Texto), x)).ToList()
        EjecutarSentencia(s, res)
        If escribiendo Then sinCambios = False
        Return i + 1
    End Function

    Private Function Condicion(cond As List(Of Token)) As Boolean
        Dim tk As New List(Of Token)(Lexico.Tokenizar("SELECT CASE WHEN"))
        tk.AddRange(cond)
        tk.AddRange(Lexico.Tokenizar("THEN 1 ELSE 0 END"))
        Return Convert.ToInt64(Evaluar(tk)) = 1
    End Function

    ''' <summary>Value of a one-value SELECT (variables bound).</summary>
    Private Function Evaluar(seleccion As List(Of Token)) As Object
        Dim tr As New Traductor(Me, seleccion)
        tr.Traducir(False)
        Using cmd = Comando(tr.Tokens)
            Dim v As Object = cmd.ExecuteScalar()
            Return If(v, DBNull.Value)
        End Using
    End Function

    Private Function ValorExpresion(expr As List(Of Token)) As Object
        Dim tk As New List(Of Token) From {New Token(TipoToken.Palabra, "SELECT")}
        tk.AddRange(expr)
        Return Evaluar(tk)
    End Function

    Private Sub EjecutarSentencia(s As List(Of Token), res As List(Of Resultado))
        Dim p As Token = s(0)
        Dim escribe As Boolean = Not p.EsAlguna("SELECT", "(", "DECLARE", "SET", "PRINT", "USE", "GO", "RETURN", "RAISERROR", "THROW", "BEGIN", "COMMIT", "ROLLBACK", "SAVE", "ELSE") OrElse
           s.Any(Function(x) x.Es("INTO"))
        If escribe Then AsegurarEscritura()
        If escribe AndAlso retenida IsNot Nothing AndAlso Not vigilando Then
            VigilarRetenida(s, res)
            Return
        End If
        If escribe AndAlso Not EnTransaccion AndAlso Not alLado AndAlso Not p.EsAlguna("EXEC", "EXECUTE") AndAlso EscribirAlLado(s, res) Then Return
        Select Case p.Mayus
            Case "SELECT", "WITH", "("
                If p.Es("SELECT") AndAlso s.Count > 2 AndAlso s(1).Tipo = TipoToken.Variable AndAlso (s(2).EsSimbolo("=") OrElse s(2).EsSimbolo("+=")) Then
                    AsignarSeleccion(s)
                ElseIf s.Any(Function(x) x.Es("INTO")) AndAlso p.Es("SELECT") AndAlso SelectInto(s) Then
                    Versionar()
                Else
                    res.Add(Consulta(s))
                End If
            Case "INSERT", "UPDATE", "DELETE", "MERGE"
                If s.Count > 2 AndAlso s(1).Es("BULK") Then
                    InsertBulk(s)
                    res.Add(New Resultado())
                Else
                    res.Add(Dml(s))
                End If
            Case "CREATE"
                Ddl.Crear(Me, s)
                Versionar()
                res.Add(New Resultado())
            Case "ALTER"
                Ddl.Alterar(Me, s)
                Versionar()
                res.Add(New Resultado())
            Case "DROP"
                Ddl.Eliminar(Me, s)
                Versionar()
                res.Add(New Resultado())
            Case "TRUNCATE"
                Dim tk As New List(Of Token)(Lexico.Tokenizar("DELETE FROM"))
                tk.AddRange(s.Skip(2))
                Dml(tk)
                res.Add(New Resultado())
            Case "DECLARE"
                Declarar(s)
            Case "SET"
                Asignar(s)
            Case "EXEC", "EXECUTE"
                Exec(s, res)
            ' PRINT is not evaluated and sends no message, while SQL Server returns its text as an
            ' informational message. USE of the current database does nothing here and USE of any
            ' other fails, where SQL Server switches the session's database.
            Case "PRINT", "USE", "GO"
                If p.Es("USE") AndAlso s.Count > 1 AndAlso Not s(1).Texto.Equals(BaseDatos, StringComparison.OrdinalIgnoreCase) Then
                    Throw New ErrorSql(50000, "USE de otra base de datos no soportado por el stand-in; conecte con Initial Catalog=" & s(1).Texto & ".")
                End If
            Case "RETURN"
                Throw New Retorno()
            Case "RAISERROR"
                Dim args = Lexico.PartirComas(s, If(s.Count > 1 AndAlso s(1).EsSimbolo("("), 2, 1), s.Count)
                Dim mensaje As String = Convert.ToString(ValorExpresion(s.GetRange(args(0)(0), args(0)(1) - args(0)(0))))
                ' A severity of 10 or less makes RAISERROR do nothing here, where SQL Server sends
                ' an informational message. A severity above 18 is lowered to 18. The state and
                ' substitution arguments are never read, so a %d or %s in the message stays as
                ' written.
                Dim severidad As Integer = If(args.Count > 1, CInt(Convert.ToInt64(ValorExpresion(s.GetRange(args(1)(0), args(1)(1) - args(1)(0))))), 16)
                If severidad > 10 Then Throw New ErrorSql(50000, mensaje, CByte(Math.Min(severidad, 18)))
            Case "THROW"
                Dim args = Lexico.PartirComas(s, 1, s.Count)
                Dim numero As Integer = CInt(Convert.ToInt64(ValorExpresion(s.GetRange(args(0)(0), args(0)(1) - args(0)(0)))))
                Throw New ErrorSql(numero, Convert.ToString(ValorExpresion(s.GetRange(args(1)(0), args(1)(1) - args(1)(0)))))
            Case "BEGIN"
                If s.Count > 1 AndAlso s(1).EsAlguna("TRAN", "TRANSACTION") Then
                    IniciarTransaccion()
                Else
                    ' BEGIN here starts only a block or a transaction. BEGIN TRY, BEGIN CATCH and
                    ' BEGIN DISTRIBUTED TRANSACTION, which SQL Server accepts, fail here with 102.
                    Throw New ErrorSql(102, "Incorrect syntax near '" & s(1).Texto & "' (no soportado por el stand-in).", 15)
                End If
            Case "COMMIT"
                ConfirmarTransaccion()
            Case "ROLLBACK"
                If s.Count > 2 AndAlso s(1).EsAlguna("TRAN", "TRANSACTION") AndAlso RevertirAPunto(s(2).Texto) Then Return
                RevertirTransaccion()
            Case "SAVE"
                PuntoGuardado(s(s.Count - 1).Texto)
            Case "ELSE"
                Throw New ErrorSql(156, "Incorrect syntax near the keyword 'ELSE'.", 15)
            Case Else
                Throw New ErrorSql(102, "Incorrect syntax near '" & p.Texto & "'.", 15)
        End Select
    End Sub

    Private Sub Versionar()
        If escribiendo Then conEsquema = True
        Threading.Interlocked.Increment(Catalogo.VersionEsquema)
    End Sub

    ''' <summary>Runs SQL already written for SQLite (DDL from the Ddl module).</summary>
    Public Sub EjecutarSqlite(sql As String, Optional tokens As List(Of Token) = Nothing)
        Try
            If tokens IsNot Nothing Then
                Using cmd = Comando(tokens)
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                End Using
            Else
                Ejecutar(sql)
            End If
        Catch ex As SqliteException
            Throw ErrorDe(ex, sql)
        End Try
    End Sub

    Public Function ConsultarSqlite(sql As String) As Object
        Try
            Return Escalar(sql)
        Catch ex As SqliteException
            Throw ErrorDe(ex, sql)
        End Try
    End Function

    Public Function BuscarTipo(texto As String, nombreCorto As String) As TipoSql
        Dim r As TipoSql = TipoSql.Parsear(texto)
        If r Is Nothing Then r = TipoAlias(nombreCorto)
        Return r
    End Function

    ' ---------------------------------------------------------------- queries

    Private Function Consulta(s As List(Of Token)) As Resultado
        Dim tr As New Traductor(Me, s)
        Dim sql As String = tr.Traducir(True)
        Dim r As New Resultado With {.Comando = &HC1}
        Try
            Using cmd = Comando(tr.Tokens)
                Using rd As SqliteDataReader = cmd.ExecuteReader()
                    LeerFilas(rd, tr, r)
                End Using
            End Using
        Catch ex As SqliteException
            Throw ErrorDe(ex, sql)
        End Try
        If FmtOnly Then r.Filas.Clear()
        FilasAfectadas = r.Filas.Count
        r.Conteo = If(NoCount, -1, r.Filas.Count)
        Return r
    End Function

    Private Sub LeerFilas(rd As SqliteDataReader, tr As Traductor, r As Resultado)
        Dim n As Integer = rd.FieldCount
        Dim declarados(n - 1) As TipoSql
        Dim nombres(n - 1) As String
        For i As Integer = 0 To n - 1
            nombres(i) = rd.GetName(i)
            declarados(i) = TipoSql.Parsear(rd.GetDataTypeName(i))
        Next
        While rd.Read()
            Dim fila(n - 1) As Object
            For i As Integer = 0 To n - 1
                Try
                    fila(i) = rd.GetValue(i)
                Catch ex As Exception
                    Throw New ErrorSql(241, "Conversion failed for column '" & nombres(i) & "': " & ex.Message)
                End Try
            Next
            r.Filas.Add(fila)
        End While
        ' item types of the select list, matched to columns around "*"
        Dim pistas(n - 1) As TipoSql
        If tr IsNot Nothing AndAlso tr.Pistas.Count > 0 Then
            Dim primera As Integer = tr.Estrellas.IndexOf(True)
            If primera < 0 Then
                For i As Integer = 0 To Math.Min(n, tr.Pistas.Count) - 1
                    pistas(i) = tr.Pistas(i)
                Next
            Else
                For i As Integer = 0 To Math.Min(primera, n) - 1
                    pistas(i) = tr.Pistas(i)
                Next
                Dim ultima As Integer = tr.Estrellas.LastIndexOf(True)
                Dim despues As Integer = tr.Pistas.Count - ultima - 1
                For k As Integer = 1 To despues
                    If n - k >= 0 Then pistas(n - k) = tr.Pistas(tr.Pistas.Count - k)
                Next
            End If
        End If
        r.Columnas = New List(Of ColumnaSql)
        For i As Integer = 0 To n - 1
            Dim tipo As TipoSql = If(declarados(i), pistas(i))
            If tipo Is Nothing Then tipo = TipoPorValores(r.Filas, i)
            tipo = New TipoSql(tipo.Base, tipo.Longitud, tipo.Precision, tipo.Escala)
            Dim nombre As String = If(nombres(i).StartsWith(SinNombre), "", nombres(i))
            For Each fila In r.Filas
                fila(i) = tipo.Convertir(fila(i))
            Next
            If tipo.EsTexto AndAlso tipo.Longitud > 0 Then
                Dim mayor As Integer = 0
                For Each fila In r.Filas
                    If TypeOf fila(i) Is String Then mayor = Math.Max(mayor, CStr(fila(i)).Length)
                Next
                If mayor > tipo.Longitud Then tipo.Longitud = If(mayor > If(tipo.Base.StartsWith("n"), 4000, 8000), -1, mayor)
            End If
            If (tipo.Base = "varbinary" OrElse tipo.Base = "binary") AndAlso tipo.Longitud > 0 Then
                For Each fila In r.Filas
                    If TypeOf fila(i) Is Byte() AndAlso CType(fila(i), Byte()).Length > tipo.Longitud Then tipo.Longitud = -1 : tipo.Base = "varbinary"
                Next
            End If
            If tipo.Base = "decimal" AndAlso tipo.Precision < 38 Then
                Dim limite As Decimal = CDec(Math.Pow(10, tipo.Precision - tipo.Escala))
                If r.Filas.Any(Function(f) TypeOf f(i) Is Decimal AndAlso Math.Abs(CDec(f(i))) >= limite) Then tipo.Precision = 38
            End If
            r.Columnas.Add(New ColumnaSql(nombre, tipo))
        Next
    End Sub

    Private Shared Function TipoPorValores(filas As List(Of Object()), i As Integer) As TipoSql
        Dim tipo As TipoSql = Nothing
        Dim largo As Integer = 1
        For Each f In filas
            Dim v As Object = f(i)
            If v Is Nothing OrElse TypeOf v Is DBNull Then Continue For
            If TypeOf v Is String Then
                largo = Math.Max(largo, CStr(v).Length)
                tipo = New TipoSql("nvarchar", 0)
            ElseIf tipo Is Nothing OrElse tipo.Base = "int" Then
                tipo = TipoSql.DeValor(v)
            End If
        Next
        If tipo Is Nothing Then Return New TipoSql("int")
        If tipo.Base = "nvarchar" Then tipo.Longitud = If(largo > 4000, -1, largo)
        If tipo.Base = "decimal" Then
            Dim escala As Integer = 0
            For Each f In filas
                If TypeOf f(i) Is Decimal Then escala = Math.Max(escala, TipoSql.EscalaDe(CDec(f(i))))
            Next
            tipo.Escala = Math.Min(escala, 10)
        End If
        Return tipo
    End Function

    Private Sub AsignarSeleccion(s As List(Of Token))
        ' SELECT @a = expr, @b += expr FROM ...
        Dim inicio As Integer = 1
        Dim fin As Integer = s.Count
        Dim nivel As Integer = 0
        For j As Integer = 1 To s.Count - 1
            If s(j).EsSimbolo("(") Then nivel += 1
            If s(j).EsSimbolo(")") Then nivel -= 1
            If nivel = 0 AndAlso s(j).EsAlguna("FROM", "WHERE", "GROUP", "ORDER", "HAVING", "UNION") Then fin = j : Exit For
        Next
        Dim destinos As New List(Of Tuple(Of String, Boolean))
        Dim tk As New List(Of Token) From {s(0)}
        For Each item In Lexico.PartirComas(s, inicio, fin)
            If tk.Count > 1 Then tk.Add(New Token(TipoToken.Simbolo, ","))
            destinos.Add(Tuple.Create(s(item(0)).Texto, s(item(0) + 1).EsSimbolo("+=")))
            tk.AddRange(s.GetRange(item(0) + 2, item(1) - item(0) - 2))
        Next
        tk.AddRange(s.Skip(fin))
        Dim tr As New Traductor(Me, tk)
        Dim sql As String = tr.Traducir(False)
        Try
            Using cmd = Comando(tr.Tokens)
                Using rd = cmd.ExecuteReader()
                    Dim filas As Long = 0
                    While rd.Read()
                        filas += 1
                        For k As Integer = 0 To destinos.Count - 1
                            Dim valor As Object = rd.GetValue(k)
                            If destinos(k).Item2 Then valor = Sumar(variables(destinos(k).Item1).Valor, valor)
                            Fijar(destinos(k).Item1, valor)
                        Next
                    End While
                    FilasAfectadas = filas
                End Using
            End Using
        Catch ex As SqliteException
            Throw ErrorDe(ex, sql)
        End Try
    End Sub

    Private Shared Function Sumar(a As Object, b As Object) As Object
        If a Is Nothing OrElse TypeOf a Is DBNull OrElse b Is Nothing OrElse TypeOf b Is DBNull Then Return DBNull.Value
        If TypeOf a Is String OrElse TypeOf b Is String Then Return TipoSql.ATexto(a) & TipoSql.ATexto(b)
        Return Convert.ToDecimal(a) + Convert.ToDecimal(b)
    End Function

    Private Sub Fijar(nombre As String, valor As Object)
        Dim v As Variable = Nothing
        If Not variables.TryGetValue(nombre, v) Then Throw New ErrorSql(137, "Must declare the scalar variable """ & nombre & """.", 15)
        v.Valor = If(v.Tipo IsNot Nothing, v.Tipo.Convertir(valor), valor)
    End Sub

    Private Function SelectInto(s As List(Of Token)) As Boolean
        ' SELECT ... INTO nueva FROM ...  ->  CREATE TABLE nueva AS SELECT ...
        Dim nivel As Integer = 0
        For j As Integer = 1 To s.Count - 2
            If s(j).EsSimbolo("(") Then nivel += 1
            If s(j).EsSimbolo(")") Then nivel -= 1
            If nivel = 0 AndAlso s(j).Es("INTO") Then
                Dim k As Integer = j + 1
                Dim nombre As New List(Of Token)
                While k < s.Count AndAlso Not s(k).Es("FROM")
                    nombre.Add(s(k))
                    k += 1
                End While
                Dim sel As New List(Of Token)(s.Take(j))
                sel.AddRange(s.Skip(k))
                Dim tr As New Traductor(Me, sel)
                tr.Traducir(True)
                Dim trn As New Traductor(Me, nombre)
                trn.Preparar()
                Dim temporal As Boolean = nombre.Count = 1 AndAlso nombre(0).Texto.StartsWith("#")
                ' SQLite's CREATE TABLE AS declares each new column only by the affinity of its
                ' expression (TEXT, NUM, INT, REAL or none). SQL Server's SELECT INTO keeps the
                ' source column types and lengths.
                Dim sql As String = "CREATE " & If(temporal, "TEMP ", "") & "TABLE " & Lexico.Texto(trn.Tokens) & " AS " & Lexico.Texto(tr.Tokens)
                EjecutarSqlite(sql, tr.Tokens)
                Return True
            End If
        Next
        Return False
    End Function

    Private Function Dml(s As List(Of Token)) As Resultado
        Dim conExec As Integer = s.FindIndex(Function(x) x.EsAlguna("EXEC", "EXECUTE"))
        If s(0).Es("INSERT") AndAlso conExec > 0 Then Return InsertarExec(s, conExec)
        Dim tr As New Traductor(Me, s)
        tr.Preparar()
        Dim t As List(Of Token) = tr.Tokens
        Dim comandoTds As UShort = 0
        Select Case s(0).Mayus
            Case "INSERT"
                comandoTds = &HC3
                If Not t(1).Es("INTO") Then t.Insert(1, New Token(TipoToken.Palabra, "INTO"))
                Ddl.FechasInsertadas(Me, t)
            Case "UPDATE"
                comandoTds = &HC5
                Ddl.UpdateDesde(t)
            Case "DELETE"
                comandoTds = &HC4
                If Not t(1).Es("FROM") Then t.Insert(1, New Token(TipoToken.Palabra, "FROM"))
                Ddl.DeleteDesde(t)
        End Select
        tr.Finalizar()
        Dim sql As String = Lexico.Texto(tr.Tokens)
        Dim n As Integer
        Try
            Using cmd = Comando(tr.Tokens)
                n = cmd.ExecuteNonQuery()
            End Using
        Catch ex As SqliteException
            Throw ErrorDe(ex, sql)
        End Try
        FilasAfectadas = n
        Return New Resultado With {.Conteo = If(NoCount, -1, n), .Comando = comandoTds}
    End Function

    ' ---------------------------------------------------------------- bulk copy

    ' SqlBulkCopy reads the table's columns (SET FMTONLY ON select * from t) and their collations
    ' (sp_tablecollations_100), sends INSERT BULK t (...) and then the rows in a bulk-load message.
    Private destinoBulk As String
    Private conservarNulos As Boolean

    Private Function Colaciones(tabla As String) As Resultado
        Dim nombre As String = tabla.Split("."c).Last().Trim("["c, "]"c)
        Dim r As New Resultado With {.Comando = &HC1, .Columnas = New List(Of ColumnaSql) From {
            New ColumnaSql("colid", New TipoSql("int")), New ColumnaSql("name", New TipoSql("nvarchar", 128)),
            New ColumnaSql("tds_collation", New TipoSql("binary", 5)), New ColumnaSql("collation_name", New TipoSql("nvarchar", 128))}}
        Dim esquema As String = If(nombre.StartsWith("#"), "temp", "main")
        For Each c In NombresColumnas(esquema, nombre)
            Dim tipo As TipoSql = TipoColumna(esquema, nombre, c)
            Dim texto As Boolean = tipo IsNot Nothing AndAlso tipo.EsTexto
            ' Every text column is reported with the one collation SQL_Latin1_General_CP1_CI_AS,
            ' whatever its table declares. SQL Server reports each column's own collation.
            r.Filas.Add({r.Filas.Count + 1, c, If(texto, CObj(New Byte() {&H9, &H4, &HD0, &H0, &H34}), DBNull.Value),
                         If(texto, CObj("SQL_Latin1_General_CP1_CI_AS"), DBNull.Value)})
        Next
        If r.Filas.Count = 0 Then Throw New ErrorSql(208, "Invalid object name '" & tabla & "'.")
        r.Conteo = r.Filas.Count
        Return r
    End Function

    Private Sub InsertBulk(s As List(Of Token))
        Dim fin As Integer = s.FindIndex(2, Function(x) x.EsSimbolo("("))
        Dim tr As New Traductor(Me, s.GetRange(2, If(fin < 0, s.Count, fin) - 2))
        tr.Preparar()
        destinoBulk = Lexico.Texto(tr.Tokens)
        conservarNulos = s.Any(Function(x) x.Es("KEEP_NULLS"))
    End Sub

    ''' <summary>Inserts the rows of a bulk load into the table of the last INSERT BULK. Without
    ''' KEEP_NULLS a null value leaves the column to its default, as in SQL Server.</summary>
    Public Function CargarFilas(columnas As List(Of String), filas As List(Of Object())) As Long
        If destinoBulk Is Nothing Then Throw New ErrorSql(4804, "The bulk load data came without INSERT BULK.")
        Dim destino As String = destinoBulk
        destinoBulk = Nothing
        AsegurarEscritura()
        Dim sql As String = ""
        Try
            Using cmd As SqliteCommand = cn.CreateCommand()
                For Each fila In filas
                    ' Each row goes in as an ordinary SQLite INSERT, so CHECK constraints are
                    ' always enforced and triggers always fire. SQL Server's bulk load skips both
                    ' unless the load asks for them, and this stub reads no such option.
                    Dim usadas As List(Of Integer) = Enumerable.Range(0, fila.Length).Where(Function(i) conservarNulos OrElse Not TypeOf fila(i) Is DBNull).ToList()
                    sql = "INSERT INTO " & destino & If(usadas.Count = 0, " DEFAULT VALUES", " (" & String.Join(", ", usadas.Select(Function(i) "[" & columnas(i).Replace("]", "]]") & "]")) &
                        ") VALUES (" & String.Join(", ", usadas.Select(Function(i) "@p" & i)) & ")")
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    For Each i In usadas
                        cmd.Parameters.Add(New SqliteParameter("@p" & i, ParaSqlite(fila(i))))
                    Next
                    cmd.ExecuteNonQuery()
                Next
            End Using
        Catch ex As SqliteException
            Throw ErrorDe(ex, sql)
        End Try
        If escribiendo Then sinCambios = False
        Return filas.Count
    End Function

    ''' <summary>INSERT [INTO] tabla [(columnas)] EXEC ...: the rows of the first result set of the
    ''' EXEC go into the table.</summary>
    Private Function InsertarExec(s As List(Of Token), k As Integer) As Resultado
        Dim salida As New List(Of Resultado)
        Exec(s.GetRange(k, s.Count - k), salida)
        Dim primera As Resultado = salida.FirstOrDefault(Function(r) r.Columnas IsNot Nothing)
        Dim n As Long = 0
        For Each fila In If(primera IsNot Nothing, primera.Filas, New List(Of Object()))
            Dim tk As New List(Of Token)(s.Take(k))
            tk.AddRange(Lexico.Tokenizar("VALUES ("))
            For c As Integer = 0 To fila.Length - 1
                If c > 0 Then tk.Add(New Token(TipoToken.Simbolo, ","))
                variables("@__exec" & c) = New Variable(Nothing, fila(c))
                tk.Add(New Token(TipoToken.Variable, "@__exec" & c))
            Next
            tk.Add(New Token(TipoToken.Simbolo, ")"))
            Dml(tk)
            n += 1
        Next
        FilasAfectadas = n
        Return New Resultado With {.Conteo = If(NoCount, -1, n), .Comando = &HC3}
    End Function

    ' ---------------------------------------------------------------- variables

    Private Sub Declarar(s As List(Of Token))
        For Each d In Lexico.PartirComas(s, 1, s.Count)
            Dim a As Integer = d(0), b As Integer = d(1)
            Dim nombre As String = s(a).Texto
            Dim k As Integer = a + 1
            If k < b AndAlso s(k).Es("AS") Then k += 1
            Dim igual As Integer = -1
            For j As Integer = k To b - 1
                If s(j).EsSimbolo("=") Then igual = j : Exit For
            Next
            Dim finTipo As Integer = If(igual < 0, b, igual)
            If k < finTipo AndAlso s(k).Es("TABLE") Then
                ' a table variable is a temporary table of the session until the batch ends
                Dim crear As New List(Of Token)(Lexico.Tokenizar("CREATE TABLE"))
                crear.Add(New Token(TipoToken.Nombre, "#" & nombre))
                crear.AddRange(s.GetRange(k + 1, b - k - 1))
                Ddl.Crear(Me, crear)
                Versionar()
                tablasVariables.Add(nombre)
                Continue For
            End If
            Dim textoTipo As String = Lexico.Texto(s, k, finTipo)
            Dim tipo As TipoSql = BuscarTipo(textoTipo, s(finTipo - 1).Texto)
            If tipo Is Nothing Then Throw New ErrorSql(2715, "Column, parameter, or variable #1: Cannot find data type " & textoTipo & ".")
            variables(nombre) = New Variable(tipo, DBNull.Value)
            If igual > 0 Then Fijar(nombre, ValorExpresion(s.GetRange(igual + 1, b - igual - 1)))
        Next
    End Sub

    Private Sub Asignar(s As List(Of Token))
        If s.Count > 2 AndAlso s(1).Tipo = TipoToken.Variable Then
            Dim valor As Object = ValorExpresion(s.GetRange(3, s.Count - 3))
            Select Case s(2).Texto
                Case "=" : Fijar(s(1).Texto, valor)
                Case "+=" : Fijar(s(1).Texto, Sumar(variables(s(1).Texto).Valor, valor))
                Case "-=" : Fijar(s(1).Texto, Sumar(variables(s(1).Texto).Valor, -Convert.ToDecimal(valor)))
                Case Else : Throw New ErrorSql(102, "Incorrect syntax near '" & s(2).Texto & "'.", 15)
            End Select
            Return
        End If
        If s.Count > 2 AndAlso s(1).Es("NOCOUNT") Then NoCount = s(2).Es("ON")
        If s.Count > 2 AndAlso s(1).Es("FMTONLY") Then FmtOnly = s(2).Es("ON")
        If s.Count > 2 AndAlso s(1).Es("XACT_ABORT") Then XactAbort = s(2).Es("ON")
        ' other SET options (ANSI_NULLS, QUOTED_IDENTIFIER, DATEFORMAT, ...) change nothing here
    End Sub

    Private Sub Exec(s As List(Of Token), res As List(Of Resultado))
        If s.Count > 1 AndAlso s(1).EsSimbolo("(") Then
            Dim sql As String = Convert.ToString(ValorExpresion(s.GetRange(1, s.Count - 1)))
            Dim guardadas = variables
            Try
                EjecutarLote(sql, Nothing, res)
            Finally
                variables = guardadas
            End Try
            Return
        End If
        Dim k As Integer = 1
        While k + 1 < s.Count AndAlso (s(k).EsSimbolo(".") OrElse s(k + 1).EsSimbolo("."))
            k += 1
        End While
        Dim nombre As String = If(k < s.Count, s(k).Texto, "")
        If s.Count > 3 AndAlso s(2).EsSimbolo("=") Then nombre = s(3).Texto
        If nombre.StartsWith("sp_tablecollations", StringComparison.OrdinalIgnoreCase) AndAlso k + 1 < s.Count Then
            res.Add(Colaciones(Convert.ToString(ValorExpresion(s.GetRange(k + 1, s.Count - k - 1)))))
            Return
        End If
        ' rules and bound defaults are not kept by the stand-in
        If nombre.Equals("sp_bindefault", StringComparison.OrdinalIgnoreCase) OrElse nombre.Equals("sp_bindrule", StringComparison.OrdinalIgnoreCase) OrElse
           nombre.Equals("sp_unbindefault", StringComparison.OrdinalIgnoreCase) OrElse nombre.Equals("sp_unbindrule", StringComparison.OrdinalIgnoreCase) Then Return
        ' Every procedure other than the collation query and the four binding procedures above
        ' gets 2812 here; no stored procedure runs.
        Throw New ErrorSql(2812, "Could not find stored procedure '" & nombre & "'.")
    End Sub
End Class
