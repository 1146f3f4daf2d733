' Stand-in for SQL Server: CREATE/ALTER/DROP of tables, indexes, views and alias types written
' for SQLite. Declared T-SQL types are kept as the SQLite declared type text (MAX as -1), text
' columns get the case-insensitive TSQL collation, IDENTITY columns are filled by a trigger with
' the row id, a default added later (ADD DEFAULT ... FOR) is written into the stored table
' definition, and constraints SQLite cannot add later (foreign keys, checks) are left out (ALTER TABLE
' refuses, as SQL Server does, a foreign key to columns that are no key of the referenced table).
Imports System.Text.RegularExpressions

Friend Module Ddl

    Private Function Q(nombre As String) As String
        Return "[" & nombre.Replace("]", "]]") & "]"
    End Function

    ''' <summary>Reads "[esquema.]nombre" at t(j); returns the index after it.</summary>
    Private Function LeerNombre(t As List(Of Token), j As Integer, ByRef esquema As String, ByRef nombre As String) As Integer
        esquema = Nothing
        If j + 2 < t.Count AndAlso t(j + 1).EsSimbolo(".") Then
            esquema = t(j).Texto
            nombre = t(j + 2).Texto
            Return j + 3
        End If
        nombre = t(j).Texto
        If nombre.StartsWith("#") Then esquema = "temp"
        Return j + 1
    End Function

    Private Function Calificado(esquema As String, nombre As String) As String
        Return If(esquema Is Nothing, Q(nombre), Q(esquema) & "." & Q(nombre))
    End Function

    Private Function Normalizar(s As SesionSql, t As List(Of Token)) As List(Of Token)
        Dim tr As New Traductor(s, t)
        tr.Preparar()
        Return tr.Tokens
    End Function

    Public Sub Crear(s As SesionSql, original As List(Of Token))
        Dim t As List(Of Token) = Normalizar(s, original)
        Dim k As Integer = 1
        Dim unico As Boolean = False
        While k < t.Count AndAlso t(k).EsAlguna("UNIQUE", "CLUSTERED", "NONCLUSTERED", "OR")
            If t(k).Es("UNIQUE") Then unico = True
            If t(k).Es("OR") Then k += 1 ' CREATE OR ALTER
            k += 1
        End While
        Select Case t(k).Mayus
            Case "TABLE" : CrearTabla(s, t, k + 1)
            Case "INDEX" : CrearIndice(s, t, k + 1, unico)
            Case "VIEW" : CrearVista(s, t, k + 1)
            Case "TYPE" : CrearTipo(s, t, k + 1)
            ' Asegurar returns quietly when the database file already exists, so CREATE DATABASE
            ' with an existing name succeeds here, where SQL Server fails with error 1801.
            Case "DATABASE" : Catalogo.Asegurar(t(k + 1).Texto)
            ' CREATE STATISTICS and CREATE SCHEMA are accepted and do nothing, so no schema is
            ' recorded; SQL Server creates the schema and rejects one that already exists.
            Case "STATISTICS", "SCHEMA"
            Case Else
                Throw New ErrorSql(50000, "CREATE " & t(k).Texto & " no soportado por el stand-in de SQL Server.")
        End Select
    End Sub

    Private Sub CrearTabla(s As SesionSql, t As List(Of Token), j As Integer)
        Dim esquema As String = Nothing, nombre As String = Nothing
        j = LeerNombre(t, j, esquema, nombre)
        If j >= t.Count OrElse Not t(j).EsSimbolo("(") Then Throw New ErrorSql(102, "Incorrect syntax near '" & nombre & "'.", 15)
        Dim c As Integer = Lexico.Cierre(t, j)
        Dim defs As New List(Of String)
        Dim identidades As New List(Of String)
        Dim numero As Integer = 0
        For Each el In Lexico.PartirComas(t, j + 1, c)
            Dim a As Integer = el(0), b As Integer = el(1)
            If a >= b Then Continue For
            numero += 1
            If t(a).Es("CONSTRAINT") Then a += 2
            If t(a).EsAlguna("PRIMARY", "UNIQUE") Then
                Dim ap As Integer = a
                While ap < b AndAlso Not t(ap).EsSimbolo("(")
                    ap += 1
                End While
                If ap < b Then defs.Add(If(t(a).Es("PRIMARY"), "PRIMARY KEY ", "UNIQUE ") & ListaColumnas(t, ap))
            ElseIf t(a).EsAlguna("FOREIGN", "CHECK", "INDEX", "PERIOD") Then
                ' not enforced by the stand-in
            Else
                Dim identidad As Boolean
                defs.Add(Columna(s, t, a, b, numero, False, identidad))
                If identidad Then identidades.Add(t(a).Texto)
            End If
        Next
        Dim temporal As Boolean = esquema = "temp"
        s.EjecutarSqlite("CREATE " & If(temporal, "TEMP ", "") & "TABLE " & If(temporal, Q(nombre), Calificado(esquema, nombre)) & " (" & String.Join(", ", defs) & ")")
        For Each col In identidades
            CrearIdentidad(s, esquema, nombre, col)
        Next
    End Sub

    Private Sub CrearIdentidad(s As SesionSql, esquema As String, tabla As String, col As String)
        ' The trigger fires only when the inserted value is NULL, so an explicit value in an
        ' identity column is stored as given, which SQL Server refuses unless IDENTITY_INSERT is
        ' ON.
        s.EjecutarSqlite("CREATE TRIGGER " & Calificado(esquema, "__identidad_" & tabla & "_" & col) & " AFTER INSERT ON " & Q(tabla) &
                         " FOR EACH ROW WHEN NEW." & Q(col) & " IS NULL BEGIN UPDATE " & Q(tabla) & " SET " & Q(col) &
                         " = NEW.rowid WHERE rowid = NEW.rowid; END")
    End Sub

    Private Function ListaColumnas(t As List(Of Token), ap As Integer) As String
        Dim cierre As Integer = Lexico.Cierre(t, ap)
        Dim cols As New List(Of String)
        For Each p In Lexico.PartirComas(t, ap + 1, cierre)
            cols.Add(Q(t(p(0)).Texto))
        Next
        Return "(" & String.Join(", ", cols) & ")"
    End Function

    ''' <summary>A column definition written for SQLite.</summary>
    Private Function Columna(s As SesionSql, t As List(Of Token), a As Integer, b As Integer, numero As Integer, agregando As Boolean,
                             ByRef identidad As Boolean, Optional ByRef porDefecto As Boolean = False, Optional ByRef noNulo As Boolean = False) As String
        Dim nombre As String = t(a).Texto
        Dim k As Integer = a + 1
        identidad = False
        If k < b AndAlso t(k).Es("AS") Then
            Return Q(nombre) ' computed column: kept as a plain column
        End If
        ' type: name chain plus optional (args)
        Dim inicioTipo As Integer = k
        While k < b AndAlso (t(k).Tipo = TipoToken.Nombre OrElse (t(k).Tipo = TipoToken.Palabra AndAlso Not t(k).EsAlguna("NULL", "NOT", "IDENTITY", "PRIMARY", "UNIQUE", "DEFAULT", "CONSTRAINT", "COLLATE", "REFERENCES", "CHECK", "FOREIGN", "ROWGUIDCOL", "SPARSE")) OrElse t(k).EsSimbolo("."))
            k += 1
        End While
        Dim nombreTipo As String = If(k > inicioTipo, t(k - 1).Texto, "")
        If k < b AndAlso t(k).EsSimbolo("(") Then k = Lexico.Cierre(t, k) + 1
        Dim textoTipo As String = Lexico.Texto(t, inicioTipo, k)
        Dim tipo As TipoSql = s.BuscarTipo(textoTipo, nombreTipo)
        If tipo Is Nothing Then Throw New ErrorSql(2715, "Column, parameter, or variable #" & numero & ": Cannot find data type " & textoTipo & ".")
        noNulo = False
        Dim clave As Boolean = False, unica As Boolean = False
        Dim defecto As String = Nothing
        While k < b
            Dim tk As Token = t(k)
            If tk.Es("NOT") AndAlso k + 1 < b AndAlso t(k + 1).Es("NULL") Then
                noNulo = True : k += 2
            ElseIf tk.Es("NULL") OrElse tk.EsAlguna("ROWGUIDCOL", "SPARSE", "CLUSTERED", "NONCLUSTERED", "ASC", "DESC") Then
                k += 1
            ElseIf tk.Es("IDENTITY") Then
                identidad = True
                k += 1
                ' The seed and increment in IDENTITY(seed, increment) are skipped, and the trigger
                ' from CrearIdentidad fills the column with the SQLite row id, so IDENTITY(100, 5)
                ' neither starts at 100 nor steps by 5 as it does in SQL Server.
                If k < b AndAlso t(k).EsSimbolo("(") Then k = Lexico.Cierre(t, k) + 1
            ElseIf tk.Es("PRIMARY") Then
                clave = True : k += 2
            ElseIf tk.Es("UNIQUE") Then
                unica = True : k += 1
            ElseIf tk.Es("CONSTRAINT") OrElse tk.Es("COLLATE") Then
                ' The collation name after COLLATE is skipped, and every text column gets the TSQL
                ' collation below, so a case-sensitive collation declared in the script does not
                ' make the column case-sensitive as it would in SQL Server.
                k += 2
            ElseIf tk.Es("DEFAULT") Then
                Dim fin As Integer = k + 1
                If fin < b AndAlso t(fin).EsSimbolo("(") Then
                    fin = Lexico.Cierre(t, fin) + 1
                Else
                    If fin < b AndAlso (t(fin).EsSimbolo("-") OrElse t(fin).EsSimbolo("+")) Then fin += 1
                    fin += 1
                    If fin < b AndAlso t(fin).EsSimbolo("(") Then fin = Lexico.Cierre(t, fin) + 1
                End If
                Dim expr As List(Of Token) = t.GetRange(k + 1, fin - k - 1)
                If agregando Then
                    ' ALTER TABLE ADD takes only a constant default in SQLite
                    Dim sinParentesis As List(Of Token) = expr.Where(Function(x) Not x.EsSimbolo("(") AndAlso Not x.EsSimbolo(")")).ToList()
                    ' When a column is being added, a default that is not a signed literal, such
                    ' as GETDATE(), is dropped, so the new column gets no default at all, unlike
                    ' in SQL Server.
                    If sinParentesis.All(Function(x) x.Tipo = TipoToken.Cadena OrElse x.Tipo = TipoToken.Numero OrElse x.EsSimbolo("-")) AndAlso sinParentesis.Count > 0 Then
                        defecto = Lexico.Texto(sinParentesis)
                    End If
                Else
                    Dim tr As New Traductor(s, expr)
                    defecto = "(" & tr.Traducir(False) & ")"
                End If
                k = fin
            ElseIf tk.EsAlguna("REFERENCES", "FOREIGN", "CHECK") Then
                ' A column-level REFERENCES or CHECK ends the scan of the column, so the
                ' constraint is not enforced and any clause after it, such as NOT NULL or DEFAULT,
                ' is lost as well.
                k = b
            Else
                k += 1
            End If
        End While
        porDefecto = defecto IsNot Nothing
        Dim sb As New StringBuilder(Q(nombre) & " " & tipo.TextoDeclarado())
        If tipo.EsTexto Then sb.Append(" COLLATE TSQL")
        ' A column added by ALTER TABLE without a default loses NOT NULL and accepts NULL, while
        ' SQL Server keeps it NOT NULL and fails if the table already has rows; PRIMARY KEY and
        ' UNIQUE are also dropped for added columns.
        If noNulo AndAlso Not identidad AndAlso Not (agregando AndAlso defecto Is Nothing) Then sb.Append(" NOT NULL")
        If clave AndAlso Not agregando Then sb.Append(" PRIMARY KEY")
        If unica AndAlso Not agregando Then sb.Append(" UNIQUE")
        If defecto IsNot Nothing Then sb.Append(" DEFAULT " & defecto)
        Return sb.ToString()
    End Function

    Private Sub CrearIndice(s As SesionSql, t As List(Of Token), j As Integer, unico As Boolean)
        Dim nombreIndice As String = t(j).Texto
        j += 1
        If Not t(j).Es("ON") Then Throw New ErrorSql(102, "Incorrect syntax near '" & t(j).Texto & "'.", 15)
        Dim esquema As String = Nothing, tabla As String = Nothing
        j = LeerNombre(t, j + 1, esquema, tabla)
        ' Because of IF NOT EXISTS, a second CREATE INDEX with the same name on the same table
        ' does nothing here, where SQL Server fails. Only the first parenthesized column list is
        ' read, so INCLUDE and a WHERE filter are ignored.
        s.EjecutarSqlite("CREATE " & If(unico, "UNIQUE ", "") & "INDEX IF NOT EXISTS " & Calificado(esquema, tabla & "_" & nombreIndice) & " ON " & Q(tabla) & " " & ListaColumnas(t, j))
    End Sub

    Private Sub CrearVista(s As SesionSql, t As List(Of Token), j As Integer)
        Dim esquema As String = Nothing, nombre As String = Nothing
        j = LeerNombre(t, j, esquema, nombre)
        While j < t.Count AndAlso Not t(j).Es("AS")
            j += 1
        End While
        Dim tr As New Traductor(s, t.GetRange(j + 1, t.Count - j - 1))
        Dim sql As String = tr.Traducir(True)
        s.EjecutarSqlite("CREATE VIEW " & Calificado(esquema, nombre) & " AS " & sql)
    End Sub

    Private Sub CrearTipo(s As SesionSql, t As List(Of Token), j As Integer)
        Dim esquema As String = Nothing, nombre As String = Nothing
        j = LeerNombre(t, j, esquema, nombre)
        If j >= t.Count OrElse Not t(j).Es("FROM") Then Throw New ErrorSql(50000, "Solo tipos alias (CREATE TYPE x FROM tipo) en el stand-in.")
        Dim fin As Integer = j + 1
        ' Nullability written after the base type is not stored, so an alias type declared NOT
        ' NULL does not make its columns NOT NULL as it does in SQL Server.
        While fin < t.Count AndAlso Not t(fin).EsAlguna("NULL", "NOT")
            fin += 1
        End While
        Dim baseTexto As String = Lexico.Texto(t, j + 1, fin)
        If TipoSql.Parsear(baseTexto) Is Nothing Then Throw New ErrorSql(2715, "Cannot find data type " & baseTexto & ".")
        s.EjecutarSqlite("CREATE TABLE IF NOT EXISTS main.__tsql_tipos (nombre TEXT PRIMARY KEY COLLATE NOCASE, base TEXT)")
        s.EjecutarSqlite("INSERT INTO main.__tsql_tipos (nombre, base) VALUES ('" & nombre.Replace("'", "''") & "', '" & baseTexto.Replace("'", "''") & "')")
    End Sub

    Public Sub Alterar(s As SesionSql, original As List(Of Token))
        Dim t As List(Of Token) = Normalizar(s, original)
        If Not t(1).Es("TABLE") Then Throw New ErrorSql(50000, "ALTER " & t(1).Texto & " no soportado por el stand-in de SQL Server.")
        Dim esquema As String = Nothing, tabla As String = Nothing
        Dim j As Integer = LeerNombre(t, 2, esquema, tabla)
        If j >= t.Count Then Return
        If t(j).EsAlguna("WITH") Then j += 2 ' WITH CHECK / WITH NOCHECK
        Dim accion As Token = t(j)
        If accion.Es("ADD") Then
            ' ADD [CONSTRAINT nombre] DEFAULT (expr) FOR columna
            Dim d As Integer = If(j + 3 < t.Count AndAlso t(j + 1).Es("CONSTRAINT"), j + 3, j + 1)
            If d < t.Count AndAlso t(d).Es("DEFAULT") Then
                Dim para As Integer = t.FindLastIndex(Function(x) x.Es("FOR"))
                If para > d AndAlso para + 1 < t.Count Then PonerDefecto(s, esquema, tabla, t(para + 1).Texto, t.GetRange(d + 1, para - d - 1))
                Return
            End If
            If j + 1 < t.Count AndAlso t(j + 1).EsAlguna("CONSTRAINT", "PRIMARY", "FOREIGN", "UNIQUE", "CHECK", "INDEX") Then
                RevisarReferencia(s, t, j + 1)
                Return
            End If
            Dim numero As Integer = 0
            For Each el In Lexico.PartirComas(t, j + 1, t.Count)
                numero += 1
                Dim identidad As Boolean, porDefecto As Boolean, noNulo As Boolean
                Dim def As String = Columna(s, t, el(0), el(1), numero, True, identidad, porDefecto, noNulo)
                s.EjecutarSqlite("ALTER TABLE " & Calificado(esquema, tabla) & " ADD COLUMN " & def)
                Dim conValores As Boolean = t.Skip(el(0)).Take(el(1) - el(0)).Any(Function(x) x.Es("VALUES"))
                ' SQL Server leaves existing rows NULL in a nullable column added with a default
                If porDefecto AndAlso Not noNulo AndAlso Not conValores Then
                    s.EjecutarSqlite("UPDATE " & Calificado(esquema, tabla) & " SET " & Q(t(el(0)).Texto) & " = NULL")
                End If
            Next
        ElseIf accion.Es("DROP") Then
            If j + 1 < t.Count AndAlso t(j + 1).Es("COLUMN") Then
                For Each el In Lexico.PartirComas(t, j + 2, t.Count)
                    s.EjecutarSqlite("ALTER TABLE " & Calificado(esquema, tabla) & " DROP COLUMN " & Q(t(el(0)).Texto))
                Next
            End If
        ElseIf accion.Es("ALTER") AndAlso j + 2 < t.Count AndAlso t(j + 1).Es("COLUMN") Then
            CambiarTipo(s, t, esquema, tabla, j + 2)
        End If
        ' CHECK/NOCHECK CONSTRAINT, DROP CONSTRAINT, ...: constraints other than defaults are not kept by the stand-in
    End Sub

    ''' <summary>ADD ... FOREIGN KEY (...) REFERENCES tabla (columnas): as in SQL Server, the referenced
    ''' columns of an existing table must be its primary key or one of its unique keys, in any order.
    ''' The foreign key itself is still not kept.</summary>
    Private Sub RevisarReferencia(s As SesionSql, t As List(Of Token), j As Integer)
        Dim r As Integer = t.FindIndex(j, Function(x) x.Es("REFERENCES"))
        If r < 0 Then Return
        Dim esquema As String = Nothing, tabla As String = Nothing
        Dim ap As Integer = LeerNombre(t, r + 1, esquema, tabla)
        If ap >= t.Count OrElse Not t(ap).EsSimbolo("(") Then Return
        Dim pedidas As String = String.Join(",", Lexico.PartirComas(t, ap + 1, Lexico.Cierre(t, ap)).Select(Function(p) t(p(0)).Texto.ToLowerInvariant()).OrderBy(Function(c) c))
        Dim esq As String = "'" & If(esquema, "main").Replace("'", "''") & "'"
        Dim n As String = "'" & tabla.Replace("'", "''") & "', " & esq
        Dim claves As Object = s.ConsultarSqlite("SELECT group_concat(k || ':' || lower(c), '|') FROM (SELECT '' AS k, name AS c FROM pragma_table_info(" & n & ") WHERE pk > 0 " &
            "UNION ALL SELECT i.name, c.name FROM pragma_index_list(" & n & ") i, pragma_index_info(i.name, " & esq & ") c WHERE i.""unique"" = 1)")
        If claves Is Nothing OrElse TypeOf claves Is DBNull Then Return ' no such table, or one without keys
        Dim llaves = CStr(claves).Split("|"c).GroupBy(Function(x) x.Substring(0, x.IndexOf(":"c)), Function(x) x.Substring(x.IndexOf(":"c) + 1))
        If llaves.Any(Function(g) String.Join(",", g.OrderBy(Function(c) c)) = pedidas) Then Return
        Throw New ErrorSql(1776, "There are no primary or candidate keys in the referenced table '" & tabla & "' that match the referencing column list in the foreign key.")
    End Sub

    ''' <summary>ALTER COLUMN: the declared type is rewritten in the stored table definition.</summary>
    Private Sub CambiarTipo(s As SesionSql, t As List(Of Token), esquema As String, tabla As String, j As Integer)
        Dim columnaNombre As String = t(j).Texto
        Dim identidad As Boolean
        ' Only the declared type in the stored definition changes, and values already in the
        ' column are neither converted nor checked, whereas SQL Server converts each existing
        ' value and fails the ALTER when one does not fit.
        Dim nuevaDef As String = Columna(s, t, j, t.Count, 1, True, identidad)
        Dim esq As String = Q(If(esquema, "main"))
        Dim sql As String = Definicion(s, esq, tabla)
        Dim patron As String = "\[" & Regex.Escape(columnaNombre.Replace("]", "]]")) & "\] [A-Z]+(\(-?\d+(,\d+)?\))?( COLLATE TSQL)?( NOT NULL)?"
        Dim re As New Regex(patron, RegexOptions.IgnoreCase)
        If Not re.IsMatch(sql) Then Throw New ErrorSql(4924, "ALTER TABLE ALTER COLUMN failed because column '" & columnaNombre & "' does not exist in table '" & tabla & "'.")
        GuardarDefinicion(s, esq, tabla, re.Replace(sql, nuevaDef.Replace("$", "$$"), 1))
    End Sub

    ''' <summary>ALTER TABLE ADD DEFAULT (expr) FOR columna: the default goes into the stored table
    ''' definition (in place of the column's former one), so new rows take it.</summary>
    Private Sub PonerDefecto(s As SesionSql, esquema As String, tabla As String, columnaNombre As String, expr As List(Of Token))
        Dim esq As String = Q(If(esquema, "main"))
        Dim sql As String = Definicion(s, esq, tabla)
        Dim m As Match = Regex.Match(sql, "\[" & Regex.Escape(columnaNombre.Replace("]", "]]")) & "\] [A-Z]+(\(-?\d+(,\d+)?\))?( COLLATE TSQL)?( NOT NULL)?( PRIMARY KEY)?( UNIQUE)?", RegexOptions.IgnoreCase)
        If Not m.Success Then Throw New ErrorSql(1752, "Column '" & columnaNombre & "' in table '" & tabla & "' is invalid for creating a default constraint.")
        Dim fin As Integer = m.Index + m.Length
        ' If the column already has a default, the new one takes its place, where SQL Server
        ' refuses a second default constraint on the same column.
        If String.Compare(sql, fin, " DEFAULT ", 0, 9, StringComparison.OrdinalIgnoreCase) = 0 Then
            ' the former default: a literal or a parenthesized expression
            Dim k As Integer = fin + 9, nivel As Integer = 0, comillas As Boolean = False
            While k < sql.Length
                Dim c As Char = sql(k)
                If c = "'"c Then comillas = Not comillas
                If Not comillas AndAlso c = "("c Then nivel += 1
                If Not comillas AndAlso c = ")"c Then
                    If nivel = 0 Then Exit While
                    nivel -= 1
                End If
                If Not comillas AndAlso nivel = 0 AndAlso (c = ","c OrElse c = " "c) Then Exit While
                k += 1
            End While
            sql = sql.Remove(fin, k - fin)
        End If
        Dim tr As New Traductor(s, expr)
        GuardarDefinicion(s, esq, tabla, sql.Insert(fin, " DEFAULT (" & tr.Traducir(False) & ")"))
    End Sub

    Private Function Definicion(s As SesionSql, esq As String, tabla As String) As String
        Dim sql As Object = s.ConsultarSqlite("SELECT sql FROM " & esq & ".sqlite_master WHERE type = 'table' AND name = '" & tabla.Replace("'", "''") & "' COLLATE NOCASE")
        If sql Is Nothing OrElse TypeOf sql Is DBNull Then Throw New ErrorSql(4902, "Cannot find the object """ & tabla & """ because it does not exist or you do not have permissions.")
        Return CStr(sql)
    End Function

    Private Sub GuardarDefinicion(s As SesionSql, esq As String, tabla As String, nuevoSql As String)
        Dim version As Long = Convert.ToInt64(s.ConsultarSqlite("PRAGMA " & esq & ".schema_version"))
        s.EjecutarSqlite("PRAGMA " & esq & ".writable_schema = ON")
        s.EjecutarSqlite("UPDATE " & esq & ".sqlite_master SET sql = '" & nuevoSql.Replace("'", "''") & "' WHERE type = 'table' AND name = '" & tabla.Replace("'", "''") & "' COLLATE NOCASE")
        s.EjecutarSqlite("PRAGMA " & esq & ".schema_version = " & (version + 1))
        s.EjecutarSqlite("PRAGMA " & esq & ".writable_schema = OFF")
    End Sub

    Public Sub Eliminar(s As SesionSql, original As List(Of Token))
        Dim t As List(Of Token) = Normalizar(s, original)
        Dim clase As String = t(1).Mayus
        Dim j As Integer = 2
        Dim siExiste As Boolean = False
        If j + 1 < t.Count AndAlso t(j).Es("IF") AndAlso t(j + 1).Es("EXISTS") Then
            siExiste = True
            j += 2
        End If
        Select Case clase
            Case "TABLE", "VIEW"
                For Each el In Lexico.PartirComas(t, j, t.Count)
                    Dim esquema As String = Nothing, nombre As String = Nothing
                    LeerNombre(t, el(0), esquema, nombre)
                    Try
                        s.EjecutarSqlite("DROP " & clase & If(siExiste, " IF EXISTS ", " ") & Calificado(esquema, nombre))
                    Catch ex As ErrorSql When ex.Numero = 208
                        Throw New ErrorSql(3701, "Cannot drop the " & clase.ToLowerInvariant() & " '" & nombre & "', because it does not exist or you do not have permission.", 11)
                    End Try
                Next
            Case "INDEX"
                ' DROP INDEX ix ON tabla  /  DROP INDEX tabla.ix
                Dim indice As String, tabla As String
                If j + 2 < t.Count AndAlso t(j + 1).Es("ON") Then
                    indice = t(j).Texto : tabla = t(j + 2).Texto
                Else
                    tabla = t(j).Texto : indice = t(j + 2).Texto
                End If
                ' IF EXISTS is always used, so dropping an index that does not exist succeeds
                ' silently instead of raising SQL Server's error.
                s.EjecutarSqlite("DROP INDEX IF EXISTS " & Q(tabla & "_" & indice))
            Case "TYPE"
                ' Deleting no row is not an error, so DROP TYPE with an unknown name succeeds,
                ' unlike in SQL Server; columns that still use the type are not checked either.
                s.EjecutarSqlite("DELETE FROM main.__tsql_tipos WHERE nombre = '" & t(t.Count - 1).Texto.Replace("'", "''") & "'")
            Case Else
                Throw New ErrorSql(50000, "DROP " & t(1).Texto & " no soportado por el stand-in de SQL Server.")
        End Select
    End Sub

    ''' <summary>INSERT ... VALUES into date columns: the values are read as dates, as SQL Server
    ''' converts them, so they are stored in one sortable form.</summary>
    Public Sub FechasInsertadas(s As SesionSql, t As List(Of Token))
        ' INSERT INTO tabla [(cols)] VALUES (...), (...)
        If t.Count < 4 Then Return
        Dim esquema As String = Nothing, tabla As String = Nothing
        Dim j As Integer = LeerNombre(t, 2, esquema, tabla)
        Dim columnas As New List(Of String)
        If j < t.Count AndAlso t(j).EsSimbolo("(") Then
            Dim c As Integer = Lexico.Cierre(t, j)
            For Each p In Lexico.PartirComas(t, j + 1, c)
                If p(0) < p(1) Then columnas.Add(t(p(0)).Texto)
            Next
            j = c + 1
        Else
            columnas.AddRange(s.NombresColumnas(If(esquema, "main"), tabla))
        End If
        If j >= t.Count OrElse Not t(j).Es("VALUES") Then Return
        Dim tipos As New List(Of TipoSql)
        For Each col In columnas
            tipos.Add(s.TipoColumna(If(esquema, "main"), tabla, col))
        Next
        If Not tipos.Any(Function(x) x IsNot Nothing AndAlso x.EsFecha) Then Return
        Dim k As Integer = j + 1
        While k < t.Count AndAlso t(k).EsSimbolo("(")
            Dim c As Integer = Lexico.Cierre(t, k)
            Dim valores = Lexico.PartirComas(t, k + 1, c)
            For v As Integer = valores.Count - 1 To 0 Step -1
                If v < tipos.Count AndAlso tipos(v) IsNot Nothing AndAlso tipos(v).EsFecha Then
                    Dim a As Integer = valores(v)(0), b As Integer = valores(v)(1)
                    If b - a = 1 AndAlso t(a).Es("NULL") Then Continue For
                    t.Insert(b, New Token(TipoToken.Simbolo, ")"))
                    t.Insert(a, New Token(TipoToken.Simbolo, ","))
                    t.Insert(a, New Token(TipoToken.Cadena, tipos(v).Base))
                    t.Insert(a, New Token(TipoToken.Simbolo, "("))
                    t.Insert(a, New Token(TipoToken.Palabra, "tsql_convert"))
                End If
            Next
            k = Lexico.Cierre(t, k) + 1
            If k < t.Count AndAlso t(k).EsSimbolo(",") Then k += 1
        End While
    End Sub

    ''' <summary>T-SQL "DELETE [FROM] x FROM tabla x JOIN ... WHERE w" becomes SQLite
    ''' "DELETE FROM tabla WHERE rowid IN (SELECT x.rowid FROM tabla x JOIN ... WHERE w)".</summary>
    Public Sub DeleteDesde(t As List(Of Token))
        ' t: DELETE FROM objetivo [FROM ...]
        Dim fin As Integer = 3
        If t.Count > 4 AndAlso t(3).EsSimbolo(".") Then fin = 5
        If fin >= t.Count OrElse Not t(fin).Es("FROM") Then Return
        Dim objetivo As String = t(fin - 1).Texto
        Dim fuente As List(Of Token) = t.GetRange(fin + 1, t.Count - fin - 1)
        ' the table the target names, by table name or alias
        Dim tabla As List(Of Token) = Nothing
        Dim nombreFila As String = objetivo
        For k As Integer = 0 To fuente.Count - 1
            Dim previo As Boolean = k = 0 OrElse fuente(k - 1).EsAlguna("JOIN", "FROM") OrElse fuente(k - 1).EsSimbolo(",")
            If Not previo OrElse fuente(k).Tipo = TipoToken.Simbolo Then Continue For
            Dim largo As Integer = If(k + 2 < fuente.Count AndAlso fuente(k + 1).EsSimbolo("."), 3, 1)
            Dim nombre As String = fuente(k + largo - 1).Texto
            Dim j As Integer = k + largo
            If j < fuente.Count AndAlso fuente(j).Es("AS") Then j += 1
            Dim aliasTabla As String = If(j < fuente.Count AndAlso (fuente(j).Tipo = TipoToken.Nombre OrElse (fuente(j).Tipo = TipoToken.Palabra AndAlso Not Lexico.Reservadas.Contains(fuente(j).Texto))), fuente(j).Texto, Nothing)
            If objetivo.Equals(nombre, StringComparison.OrdinalIgnoreCase) OrElse objetivo.Equals(aliasTabla, StringComparison.OrdinalIgnoreCase) Then
                tabla = fuente.GetRange(k, largo)
                nombreFila = If(aliasTabla, nombre)
                Exit For
            End If
        Next
        If tabla Is Nothing Then Return
        Dim nueva As New List(Of Token)(Lexico.Tokenizar("DELETE FROM"))
        nueva.AddRange(tabla)
        nueva.AddRange(Lexico.Tokenizar("WHERE rowid IN (SELECT"))
        nueva.Add(New Token(TipoToken.Nombre, nombreFila))
        nueva.AddRange(Lexico.Tokenizar(". rowid FROM"))
        nueva.AddRange(fuente)
        nueva.Add(New Token(TipoToken.Simbolo, ")"))
        t.Clear()
        t.AddRange(nueva)
    End Sub

    ''' <summary>T-SQL "UPDATE a SET ... FROM tabla a JOIN b ON c WHERE w" becomes SQLite
    ''' "UPDATE tabla AS a SET ... FROM b WHERE c AND (w)".</summary>
    Public Sub UpdateDesde(t As List(Of Token))
        Dim desde As Integer = Lexico.EnNivelCero(t, "FROM", 1, t.Count)
        If desde < 0 Then Return
        ' target of UPDATE (one name or esquema.nombre)
        Dim finObjetivo As Integer = 2
        If t.Count > 3 AndAlso t(2).EsSimbolo(".") Then finObjetivo = 4
        Dim objetivo As String = t(finObjetivo - 1).Texto
        ' first table of FROM and its alias
        Dim j2 As Integer = desde + 1
        Dim inicioTabla As Integer = j2
        If j2 + 2 < t.Count AndAlso t(j2 + 1).EsSimbolo(".") Then j2 += 3 Else j2 += 1
        Dim finTabla As Integer = j2
        Dim nombreTabla As String = t(finTabla - 1).Texto
        Dim aliasTabla As String = Nothing
        If j2 < t.Count AndAlso t(j2).Es("AS") Then j2 += 1
        If j2 < t.Count AndAlso (t(j2).Tipo = TipoToken.Nombre OrElse (t(j2).Tipo = TipoToken.Palabra AndAlso Not Lexico.Reservadas.Contains(t(j2).Texto))) Then
            aliasTabla = t(j2).Texto
            j2 += 1
        End If
        If Not (objetivo.Equals(nombreTabla, StringComparison.OrdinalIgnoreCase) OrElse objetivo.Equals(aliasTabla, StringComparison.OrdinalIgnoreCase)) Then Return
        Dim tablaTokens As List(Of Token) = t.GetRange(inicioTabla, finTabla - inicioTabla)
        ' rest of FROM: joins (first ON condition moves to WHERE) until WHERE
        Dim finFrom As Integer = Lexico.EnNivelCero(t, "WHERE", j2, t.Count)
        If finFrom < 0 Then finFrom = t.Count
        Dim resto As List(Of Token) = t.GetRange(j2, finFrom - j2)
        Dim condiciones As New List(Of Token)
        Dim nuevoFrom As New List(Of Token)
        If resto.Count > 0 Then
            Dim r As Integer = 0
            If resto(r).EsSimbolo(",") Then
                r += 1
            Else
                ' A LEFT or OUTER join keyword is skipped and the join's ON condition moves into
                ' WHERE, so target rows with no match in the joined table are not updated, while a
                ' SQL Server LEFT JOIN still updates them.
                While r < resto.Count AndAlso resto(r).EsAlguna("INNER", "LEFT", "OUTER", "JOIN", "CROSS")
                    r += 1
                End While
            End If
            ' first joined table up to its ON
            Dim fOn As Integer = r
            Dim nivel As Integer = 0
            While fOn < resto.Count AndAlso Not (nivel = 0 AndAlso resto(fOn).Es("ON"))
                If resto(fOn).EsSimbolo("(") Then nivel += 1
                If resto(fOn).EsSimbolo(")") Then nivel -= 1
                fOn += 1
            End While
            nuevoFrom.AddRange(resto.GetRange(r, fOn - r))
            If fOn < resto.Count Then
                ' ON condition up to the next JOIN keyword
                Dim fc As Integer = fOn + 1
                nivel = 0
                While fc < resto.Count AndAlso Not (nivel = 0 AndAlso resto(fc).EsAlguna("INNER", "LEFT", "RIGHT", "JOIN", "CROSS", "FULL"))
                    If resto(fc).EsSimbolo("(") Then nivel += 1
                    If resto(fc).EsSimbolo(")") Then nivel -= 1
                    fc += 1
                End While
                condiciones.AddRange(resto.GetRange(fOn + 1, fc - fOn - 1))
                nuevoFrom.AddRange(resto.GetRange(fc, resto.Count - fc))
            End If
        End If
        Dim donde As List(Of Token) = If(finFrom < t.Count, t.GetRange(finFrom + 1, t.Count - finFrom - 1), New List(Of Token))
        Dim asignaciones As List(Of Token) = t.GetRange(finObjetivo, desde - finObjetivo) ' "SET ..."
        Dim nueva As New List(Of Token) From {t(0)}
        nueva.AddRange(tablaTokens)
        If aliasTabla IsNot Nothing Then
            nueva.Add(New Token(TipoToken.Palabra, "AS"))
            nueva.Add(New Token(TipoToken.Nombre, aliasTabla))
        End If
        ' SQLite does not take the alias on the assigned columns: "SET a.x = 1" -> "SET x = 1"
        Dim k2 As Integer = 0
        While k2 < asignaciones.Count
            If k2 + 2 < asignaciones.Count AndAlso asignaciones(k2 + 1).EsSimbolo(".") AndAlso asignaciones(k2 + 2).Tipo <> TipoToken.Simbolo AndAlso
                    (k2 = 0 OrElse asignaciones(k2 - 1).Es("SET") OrElse asignaciones(k2 - 1).EsSimbolo(",")) AndAlso k2 + 3 < asignaciones.Count AndAlso asignaciones(k2 + 3).EsSimbolo("=") Then
                asignaciones.RemoveRange(k2, 2)
            End If
            k2 += 1
        End While
        nueva.AddRange(asignaciones)
        If nuevoFrom.Count > 0 Then
            nueva.Add(New Token(TipoToken.Palabra, "FROM"))
            nueva.AddRange(nuevoFrom)
        End If
        If condiciones.Count > 0 OrElse donde.Count > 0 Then
            nueva.Add(New Token(TipoToken.Palabra, "WHERE"))
            If condiciones.Count > 0 Then
                nueva.Add(New Token(TipoToken.Simbolo, "("))
                nueva.AddRange(condiciones)
                nueva.Add(New Token(TipoToken.Simbolo, ")"))
                If donde.Count > 0 Then nueva.Add(New Token(TipoToken.Palabra, "AND"))
            End If
            If donde.Count > 0 Then
                nueva.Add(New Token(TipoToken.Simbolo, "("))
                nueva.AddRange(donde)
                nueva.Add(New Token(TipoToken.Simbolo, ")"))
            End If
        End If
        t.Clear()
        t.AddRange(nueva)
    End Sub
End Module
