' Stand-in for SQL Server: turns the T-SQL of one statement into SQLite SQL. It adapts only what
' the program sends: table and query hints, dbo. and three-part names, TOP, N'' literals, + on
' strings, "name = expr" select items, parenthesized UNION parts, collation names, T-SQL
' functions (ISNULL, GETDATE, CONVERT, CAST, LEN, DATEADD, ...), dates compared with text,
' sysobjects/syscolumns/INFORMATION_SCHEMA, and it works out the SQL Server type of each
' result column that is not a plain table column.

Friend Class Traductor
    Private ReadOnly s As SesionSql
    Private t As List(Of Token)
    Private ReadOnly tablasAlias As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Types of the items of the outermost select list (Nothing when unknown or *).</summary>
    Public Pistas As New List(Of TipoSql)
    Public Estrellas As New List(Of Boolean)

    Private Shared ReadOnly sugerencias As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "NOLOCK", "READUNCOMMITTED", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "READPAST", "TABLOCK", "TABLOCKX", "PAGLOCK",
        "XLOCK", "READCOMMITTED", "REPEATABLEREAD", "SERIALIZABLE", "NOWAIT", "FORCESEEK", "INDEX"}

    Private Shared ReadOnly noFunciones As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "IN", "EXISTS", "VALUES", "AS", "ON", "AND", "OR", "NOT", "WHERE", "SELECT", "FROM", "JOIN", "INTO", "WHEN", "THEN",
        "ELSE", "BY", "HAVING", "UNION", "ALL", "ANY", "SOME", "SET", "WITH", "OVER", "TABLE", "KEY", "REFERENCES", "IS",
        "LIKE", "BETWEEN", "USING", "DISTINCT", "TOP", "CASE", "END", "RETURN", "IF", "WHILE", "EXEC", "EXECUTE", "INSERT",
        "UPDATE", "DELETE", "PRIMARY", "UNIQUE", "CHECK", "FOREIGN", "DEFAULT", "INDEX", "OUTPUT", "APPLY", "LIMIT"}

    Public Sub New(sesion As SesionSql, tokens As List(Of Token))
        s = sesion
        t = New List(Of Token)(tokens)
    End Sub

    Public ReadOnly Property Tokens As List(Of Token)
        Get
            Return t
        End Get
    End Property

    ''' <summary>Whole translation of a query or DML statement.</summary>
    Public Function Traducir(Optional conAlias As Boolean = True) As String
        Preparar()
        If conAlias Then AliasSeleccion()
        Finalizar()
        Return Lexico.Texto(t)
    End Function

    ''' <summary>First passes: hints, names and the alias map.</summary>
    Public Sub Preparar()
        PartesCompuestas()
        QuitarSugerencias()
        NormalizarNombres()
        AliasConIgual()
        ConstruirAlias()
    End Sub

    ''' <summary>Last passes: operators, TOP, functions and @@ values.</summary>
    Public Sub Finalizar()
        CorregirOperadores()
        TopALimite()
        TraducirFunciones()
    End Sub

    ' ---------------------------------------------------------------- hints and names

    Private Sub QuitarSugerencias()
        Dim i As Integer = 0
        While i < t.Count
            ' a SQL Server collation (Modern_Spanish_CI_AS, ...) becomes the stand-in's case-insensitive one
            If t(i).Es("COLLATE") AndAlso i + 1 < t.Count Then
                ' Only _CS and _BIN in a collation name count here: those become BINARY, and every
                ' other collation becomes the case-insensitive TSQL one. Accent, kana and width
                ' sensitivity are lost, unlike SQL Server, which honours each part of the
                ' collation name.
                t(i + 1) = New Token(TipoToken.Palabra, If(t(i + 1).Texto.ToUpperInvariant().Contains("_CS") OrElse t(i + 1).Texto.ToUpperInvariant().Contains("_BIN"), "BINARY", "TSQL"))
            End If
            ' query hints: OPTION (FORCE ORDER), ...
            If t(i).Es("OPTION") AndAlso i + 1 < t.Count AndAlso t(i + 1).EsSimbolo("(") Then
                ' OPTION query hints are dropped, and the table hints below are dropped too, so
                ' locking hints such as UPDLOCK or HOLDLOCK take no locks here, unlike SQL Server.
                t.RemoveRange(i, Math.Min(Lexico.Cierre(t, i + 1), t.Count - 1) - i + 1)
                Continue While
            End If
            If t(i).EsSimbolo("(") AndAlso i + 1 < t.Count AndAlso t(i + 1).Tipo = TipoToken.Palabra AndAlso sugerencias.Contains(t(i + 1).Texto) AndAlso i > 0 Then
                Dim fin As Integer = Lexico.Cierre(t, i)
                Dim desde As Integer = i
                If t(i - 1).Es("WITH") Then desde = i - 1
                ' "(NOLOCK)" right after a table name or alias
                If desde = i AndAlso Not (t(i - 1).EsIdentificador OrElse t(i - 1).Tipo = TipoToken.Nombre) Then
                    i += 1
                    Continue While
                End If
                t.RemoveRange(desde, Math.Min(fin, t.Count - 1) - desde + 1)
                i = desde
            Else
                i += 1
            End If
        End While
    End Sub

    Private Function EsParteNombre(tk As Token) As Boolean
        Return tk.Tipo = TipoToken.Nombre OrElse (tk.Tipo = TipoToken.Palabra AndAlso Not Lexico.Reservadas.Contains(tk.Texto))
    End Function

    Private Sub NormalizarNombres()
        Dim i As Integer = 0
        While i < t.Count
            If Not EsParteNombre(t(i)) OrElse (i > 0 AndAlso t(i - 1).EsSimbolo(".")) Then
                i += 1
                Continue While
            End If
            ' collect a.b.c, a..c
            Dim partes As New List(Of String) From {t(i).Texto}
            Dim j As Integer = i + 1
            While j < t.Count AndAlso t(j).EsSimbolo(".")
                If j + 1 < t.Count AndAlso t(j + 1).EsSimbolo(".") Then
                    partes.Add("")
                    j += 1
                ElseIf j + 1 < t.Count AndAlso EsParteNombre(t(j + 1)) Then
                    partes.Add(t(j + 1).Texto)
                    j += 2
                Else
                    Exit While
                End If
            End While
            Dim nuevas As List(Of String) = Nothing
            ' A four-part name loses its server part here, so server.db.schema.table is resolved
            ' as a name on this server, while SQL Server sends it to that linked server.
            If partes.Count >= 4 Then partes.RemoveAt(0)
            If partes.Count = 3 Then
                If partes(1) = "" OrElse partes(1).Equals("dbo", StringComparison.OrdinalIgnoreCase) Then
                    If partes(0).Equals(s.BaseDatos, StringComparison.OrdinalIgnoreCase) OrElse
                       (partes(0).Equals("master", StringComparison.OrdinalIgnoreCase) AndAlso partes(2).Equals("sysservers", StringComparison.OrdinalIgnoreCase)) Then
                        nuevas = New List(Of String) From {NombreSistema(partes(2))}
                    Else
                        nuevas = New List(Of String) From {s.Adjuntar(partes(0)), partes(2)}
                    End If
                ElseIf partes(0).Equals("dbo", StringComparison.OrdinalIgnoreCase) Then
                    nuevas = New List(Of String) From {partes(1), partes(2)}
                End If
            ElseIf partes.Count = 2 Then
                Dim p0 As String = partes(0).ToLowerInvariant()
                If p0 = "dbo" Then
                    nuevas = New List(Of String) From {NombreSistema(partes(1))}
                ElseIf p0 = "information_schema" Then
                    nuevas = New List(Of String) From {"information_schema_" & partes(1).ToLowerInvariant()}
                ElseIf p0 = "sys" Then
                    nuevas = New List(Of String) From {"sys" & partes(1).ToLowerInvariant()}
                ElseIf i > 0 AndAlso t(i - 1).EsAlguna("FROM", "JOIN", "INTO", "UPDATE", "TABLE") Then
                    ' schema.table in T-SQL: the schema's tables stand beside dbo's
                    nuevas = New List(Of String) From {NombreSistema(partes(1))}
                End If
            End If
            If nuevas IsNot Nothing Then
                Dim reemplazo As New List(Of Token)
                For k As Integer = 0 To nuevas.Count - 1
                    If k > 0 Then reemplazo.Add(New Token(TipoToken.Simbolo, "."))
                    reemplazo.Add(New Token(TipoToken.Nombre, nuevas(k)))
                Next
                t.RemoveRange(i, j - i)
                t.InsertRange(i, reemplazo)
                i += reemplazo.Count
            Else
                i = j
            End If
        End While
    End Sub

    Private Shared Function NombreSistema(n As String) As String
        Return n
    End Function

    ''' <summary>Maps aliases and table names of FROM, JOIN, UPDATE and INTO to their tables.</summary>
    Private Sub ConstruirAlias()
        For i As Integer = 0 To t.Count - 2
            If t(i).EsAlguna("FROM", "JOIN", "INTO", "UPDATE", "APPLY") OrElse (i = 0 AndAlso t(i).Es("UPDATE")) Then
                Dim j As Integer = i + 1
                Do
                    j = LeerTabla(j)
                    If j < t.Count AndAlso t(j).EsSimbolo(",") AndAlso t(i).Es("FROM") Then
                        j += 1
                    Else
                        Exit Do
                    End If
                Loop While j < t.Count
            End If
        Next
    End Sub

    Private Function LeerTabla(j As Integer) As Integer
        If j >= t.Count Then Return j
        Dim esquema As String = "main"
        Dim tabla As String = Nothing
        If t(j).EsSimbolo("(") Then
            j = Lexico.Cierre(t, j) + 1
        ElseIf EsParteNombre(t(j)) Then
            If j + 2 < t.Count AndAlso t(j + 1).EsSimbolo(".") Then
                esquema = t(j).Texto
                tabla = t(j + 2).Texto
                j += 3
            Else
                tabla = t(j).Texto
                j += 1
            End If
        Else
            Return j
        End If
        Dim nombreAlias As String = Nothing
        If j < t.Count AndAlso t(j).Es("AS") Then j += 1
        If j < t.Count AndAlso EsParteNombre(t(j)) AndAlso Not (j + 1 < t.Count AndAlso t(j + 1).EsSimbolo("(")) Then
            nombreAlias = t(j).Texto
            j += 1
        End If
        If tabla IsNot Nothing Then
            tablasAlias(tabla) = New String() {esquema, tabla}
            If nombreAlias IsNot Nothing Then tablasAlias(nombreAlias) = New String() {esquema, tabla}
        End If
        Return j
    End Function

    ' ---------------------------------------------------------------- types

    Private Function TipoColumna(calificador As String, columna As String) As TipoSql
        If calificador IsNot Nothing AndAlso tablasAlias.ContainsKey(calificador) Then
            Dim r As TipoSql = s.TipoColumna(tablasAlias(calificador)(0), tablasAlias(calificador)(1), columna)
            If r IsNot Nothing Then Return r
        End If
        If calificador IsNot Nothing AndAlso Not tablasAlias.ContainsKey(calificador) Then
            Dim encontrado As Boolean
            Dim r As TipoSql = TipoDerivada(calificador, columna, encontrado)
            If encontrado Then Return r
        End If
        If calificador Is Nothing Then
            For Each par In tablasAlias.Values
                Dim r As TipoSql = s.TipoColumna(par(0), par(1), columna)
                If r IsNot Nothing Then Return r
            Next
        End If
        Return s.BuscarColumna(columna)
    End Function

    Private profundidad As Integer

    ''' <summary>Type of a column of the derived table "(SELECT ...) [AS] nombreAlias", read from the
    ''' item of its select list that gives the column its name.</summary>
    Private Function TipoDerivada(nombreAlias As String, columna As String, ByRef encontrado As Boolean) As TipoSql
        encontrado = False
        If profundidad > 8 Then Return Nothing
        For j As Integer = 1 To t.Count - 2
            Dim k As Integer = If(t(j + 1).Es("AS") AndAlso j + 2 < t.Count, j + 2, j + 1)
            If Not t(j).EsSimbolo(")") OrElse Not EsParteNombre(t(k)) OrElse Not t(k).Texto.Equals(nombreAlias, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim ap As Integer = Lexico.Apertura(t, j)
            If ap < 0 OrElse Not t(ap + 1).Es("SELECT") Then Continue For
            Dim inicio As Integer = InicioLista(ap + 1)
            For Each it In Lexico.PartirComas(t, inicio, FinLista(inicio))
                Dim sep = SepararAlias(it(0), it(1))
                Dim nombre As String = If(sep.Item3, t(sep.Item2 - 1).Texto)
                If nombre.Equals(columna, StringComparison.OrdinalIgnoreCase) Then
                    encontrado = True
                    profundidad += 1
                    Try
                        Return InferirTipo(sep.Item1, sep.Item2)
                    Finally
                        profundidad -= 1
                    End Try
                End If
            Next
        Next
        Return Nothing
    End Function

    Private Function EsFinOperando(tk As Token) As Boolean
        Select Case tk.Tipo
            Case TipoToken.Nombre, TipoToken.Cadena, TipoToken.Numero, TipoToken.Variable : Return True
            Case TipoToken.Simbolo : Return tk.Texto = ")"
            Case Else : Return tk.EsAlguna("END", "NULL") OrElse Not Lexico.Reservadas.Contains(tk.Texto)
        End Select
    End Function

    Private Function EsNombreFuncion(i As Integer) As Boolean
        If i < 0 OrElse i + 1 >= t.Count OrElse Not t(i + 1).EsSimbolo("(") Then Return False
        Return t(i).Tipo = TipoToken.Nombre OrElse (t(i).Tipo = TipoToken.Palabra AndAlso Not noFunciones.Contains(t(i).Texto))
    End Function

    ''' <summary>SQL Server type of the expression tokens a..b-1, or Nothing when unknown.</summary>
    Public Function InferirTipo(a As Integer, b As Integer) As TipoSql
        a = Math.Max(0, a)
        b = Math.Min(b, t.Count)
        If a >= b Then Return Nothing
        While t(a).EsSimbolo("(") AndAlso Lexico.Cierre(t, a) = b - 1
            a += 1 : b -= 1
            If a >= b Then Return Nothing
        End While
        If t(a).Es("SELECT") Then
            Dim inicio As Integer = InicioLista(a)
            Dim fin As Integer = FinLista(inicio)
            Dim items = Lexico.PartirComas(t, inicio, fin)
            If items.Count = 0 Then Return Nothing
            Dim it = SepararAlias(items(0)(0), items(0)(1))
            Return InferirTipo(it.Item1, it.Item2)
        End If
        ' top-level binary operators
        Dim partes As New List(Of Integer())
        Dim ops As New List(Of String)
        Dim nivel As Integer = 0, casos As Integer = 0
        Dim inicioParte As Integer = a
        For j As Integer = a To b - 1
            Dim tk As Token = t(j)
            If tk.EsSimbolo("(") Then nivel += 1
            If tk.EsSimbolo(")") Then nivel -= 1
            If tk.Es("CASE") Then casos += 1
            If tk.Es("END") Then casos -= 1
            If nivel = 0 AndAlso casos = 0 AndAlso j > inicioParte AndAlso tk.Tipo = TipoToken.Simbolo AndAlso
                    (tk.Texto = "+" OrElse tk.Texto = "-" OrElse tk.Texto = "*" OrElse tk.Texto = "/" OrElse tk.Texto = "%" OrElse tk.Texto = "||") AndAlso
                    EsFinOperando(t(j - 1)) Then
                partes.Add(New Integer() {inicioParte, j})
                ops.Add(tk.Texto)
                inicioParte = j + 1
            End If
        Next
        If partes.Count = 0 Then Return TipoPrimario(a, b)
        partes.Add(New Integer() {inicioParte, b})
        Dim tipos As New List(Of TipoSql)
        For Each p In partes
            tipos.Add(InferirTipo(p(0), p(1)))
        Next
        Return Combinar(tipos, ops)
    End Function

    Private Shared Function Rango(tp As TipoSql) As Integer
        If tp Is Nothing Then Return 0
        Select Case tp.Base
            Case "bit" : Return 1
            Case "tinyint" : Return 2
            Case "smallint" : Return 3
            Case "int" : Return 4
            Case "bigint" : Return 5
            Case "money" : Return 6
            Case "decimal" : Return 7
            Case "real" : Return 8
            Case "float" : Return 9
            Case "date", "smalldatetime", "datetime" : Return 10
        End Select
        Return 0
    End Function

    Private Shared Function Combinar(tipos As List(Of TipoSql), ops As List(Of String)) As TipoSql
        If ops.Contains("||") OrElse (tipos.Any(Function(x) x IsNot Nothing AndAlso x.EsTexto) AndAlso ops.All(Function(o) o = "+" OrElse o = "||")) Then
            ' The concatenation is typed nvarchar(4000) or varchar(8000) whatever its operands'
            ' lengths, while SQL Server sums the operands' lengths for the result type.
            Return If(tipos.Any(Function(x) x IsNot Nothing AndAlso x.Base.StartsWith("n")), New TipoSql("nvarchar", 4000), New TipoSql("varchar", 8000))
        End If
        Dim mejor As TipoSql = Nothing
        Dim escala As Integer = 0
        For k As Integer = 0 To tipos.Count - 1
            Dim tp As TipoSql = tipos(k)
            If tp Is Nothing OrElse tp.EsTexto Then Continue For
            If tp.EsDecimal Then
                If k > 0 AndAlso ops(k - 1) = "*" Then
                    escala += tp.Escala
                ElseIf k > 0 AndAlso ops(k - 1) = "/" Then
                    escala = Math.Max(6, escala)
                Else
                    escala = Math.Max(escala, tp.Escala)
                End If
            ElseIf k > 0 AndAlso ops(k - 1) = "/" AndAlso mejor IsNot Nothing AndAlso mejor.EsDecimal Then
                escala = Math.Max(6, escala)
            End If
            If mejor Is Nothing OrElse Rango(tp) > Rango(mejor) Then mejor = tp
        Next
        If mejor Is Nothing Then Return Nothing
        If mejor.EsFecha Then Return New TipoSql("datetime")
        ' Decimal arithmetic is typed with precision 38 and a scale capped at 20, where division
        ' only lifts the scale to at least 6. SQL Server derives both precision and scale from the
        ' operands' precisions and scales by a formula for each operator.
        If mejor.EsDecimal Then Return New TipoSql("decimal", 0, 38, Math.Min(escala, 20))
        If mejor.Base = "bit" OrElse mejor.Base = "tinyint" OrElse mejor.Base = "smallint" Then Return New TipoSql("int")
        Return mejor
    End Function

    Private Function TipoPrimario(a As Integer, b As Integer) As TipoSql
        Dim tk As Token = t(a)
        If (tk.EsSimbolo("-") OrElse tk.EsSimbolo("+")) AndAlso b - a > 1 Then Return InferirTipo(a + 1, b)
        If b - a = 1 Then
            Select Case tk.Tipo
                Case TipoToken.Cadena
                    Return New TipoSql(If(tk.Unicode, "nvarchar", "varchar"), Math.Max(1, tk.Texto.Length))
                Case TipoToken.Numero
                    If tk.Texto.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then Return New TipoSql("varbinary", Math.Max(1, (tk.Texto.Length - 2) \ 2))
                    If tk.Texto.Contains("e") OrElse tk.Texto.Contains("E") Then Return New TipoSql("float")
                    If tk.Texto.Contains(".") Then
                        Dim p As Integer = tk.Texto.IndexOf("."c)
                        Dim escala As Integer = tk.Texto.Length - p - 1
                        Return New TipoSql("decimal", 0, Math.Max(tk.Texto.Length - 1, escala + 1), escala)
                    End If
                    Dim l As Long
                    ' An integer literal beyond the int range is typed bigint here, while SQL
                    ' Server types such a constant as decimal (numeric).
                    If Long.TryParse(tk.Texto, l) Then Return If(l <= Integer.MaxValue, New TipoSql("int"), New TipoSql("bigint"))
                    Return New TipoSql("decimal", 0, 38, 0)
                Case TipoToken.Variable
                    Select Case tk.Texto.ToUpperInvariant()
                        Case "@@IDENTITY" : Return New TipoSql("decimal", 0, 38, 0)
                        Case "@@ROWCOUNT", "@@ERROR", "@@TRANCOUNT", "@@SPID", "@@FETCH_STATUS" : Return New TipoSql("int")
                        Case "@@VERSION", "@@SERVERNAME" : Return New TipoSql("nvarchar", 128)
                    End Select
                    Return s.TipoVariable(tk.Texto)
                Case TipoToken.Nombre
                    Return TipoColumna(Nothing, tk.Texto)
                Case TipoToken.Palabra
                    If tk.EsAlguna("NULL") Then Return Nothing
                    If tk.EsAlguna("CURRENT_TIMESTAMP") Then Return New TipoSql("datetime")
                    Return TipoColumna(Nothing, tk.Texto)
            End Select
            Return Nothing
        End If
        ' a.b / s.a.b
        If b - a = 3 AndAlso t(a + 1).EsSimbolo(".") AndAlso EsParteNombre(t(a + 2)) Then Return TipoColumna(t(a).Texto, t(a + 2).Texto)
        If b - a = 5 AndAlso t(a + 1).EsSimbolo(".") AndAlso t(a + 3).EsSimbolo(".") Then Return TipoColumna(t(a + 2).Texto, t(a + 4).Texto)
        If tk.Es("CASE") Then
            Dim casos As Integer = 0
            For j As Integer = a To b - 1
                If t(j).Es("CASE") Then casos += 1
                If t(j).Es("END") Then casos -= 1
                If casos = 1 AndAlso (t(j).Es("THEN") OrElse t(j).Es("ELSE")) Then
                    Dim k As Integer = j + 1
                    Dim c2 As Integer = 0
                    Dim nivel As Integer = 0
                    While k < b
                        If t(k).EsSimbolo("(") Then nivel += 1
                        If t(k).EsSimbolo(")") Then nivel -= 1
                        If t(k).Es("CASE") Then c2 += 1
                        If t(k).Es("END") Then
                            If c2 = 0 Then Exit While
                            c2 -= 1
                        End If
                        If c2 = 0 AndAlso nivel = 0 AndAlso (t(k).Es("WHEN") OrElse t(k).Es("ELSE")) Then Exit While
                        k += 1
                    End While
                    Dim r As TipoSql = InferirTipo(j + 1, k)
                    If r IsNot Nothing Then Return r
                End If
            Next
            Return Nothing
        End If
        If EsNombreFuncion(a) Then
            Dim cierreArgs As Integer = Lexico.Cierre(t, a + 1)
            If cierreArgs = b - 1 OrElse (cierreArgs + 1 < b AndAlso t(cierreArgs + 1).Es("OVER")) Then
                Return TipoFuncion(t(a).Texto.ToUpperInvariant(), Lexico.PartirComas(t, a + 2, cierreArgs), a + 2, cierreArgs)
            End If
        End If
        Return Nothing
    End Function

    Private Function TipoFuncion(nombre As String, args As List(Of Integer()), a As Integer, b As Integer) As TipoSql
        Dim arg0 As TipoSql = If(args.Count > 0, InferirTipo(args(0)(0), args(0)(1)), Nothing)
        Select Case nombre
            Case "COUNT" : Return New TipoSql("int")
            Case "COUNT_BIG", "ROW_NUMBER", "RANK", "DENSE_RANK", "NTILE" : Return New TipoSql("bigint")
            Case "SUM", "AVG"
                If arg0 Is Nothing Then Return Nothing
                Select Case arg0.Base
                    Case "bit", "tinyint", "smallint", "int" : Return New TipoSql("int")
                    Case "bigint" : Return arg0
                    Case "decimal" : Return New TipoSql("decimal", 0, 38, If(nombre = "AVG", Math.Max(6, arg0.Escala), arg0.Escala))
                    Case "money" : Return arg0
                    Case "real", "float" : Return New TipoSql("float")
                End Select
                Return Nothing
            Case "MAX", "MIN", "ABS", "ROUND", "FLOOR", "CEILING", "NULLIF", "UPPER", "LOWER", "LTRIM", "RTRIM", "TRIM", "REVERSE"
                Return arg0
            Case "ISNULL", "IFNULL", "COALESCE"
                If arg0 IsNot Nothing Then Return arg0
                For k As Integer = 1 To args.Count - 1
                    Dim r As TipoSql = InferirTipo(args(k)(0), args(k)(1))
                    If r IsNot Nothing Then Return r
                Next
                Return Nothing
            Case "IIF"
                Return If(args.Count > 1, InferirTipo(args(1)(0), args(1)(1)), Nothing)
            Case "CAST", "TRY_CAST"
                For j As Integer = b - 1 To a Step -1
                    If t(j).Es("AS") Then Return TipoConvertido(Lexico.Texto(t, j + 1, b))
                Next
                Return Nothing
            Case "CONVERT", "TRY_CONVERT"
                Return If(args.Count > 0, TipoConvertido(Lexico.Texto(t, args(0)(0), args(0)(1))), Nothing)
            ' These are all typed datetime here, while SQL Server gives date for EOMONTH and
            ' datetime2 for SYSDATETIME and SYSUTCDATETIME.
            Case "GETDATE", "SYSDATETIME", "GETUTCDATE", "SYSUTCDATETIME", "EOMONTH" : Return New TipoSql("datetime")
            Case "DATEADD"
                Dim r As TipoSql = If(args.Count > 2, InferirTipo(args(2)(0), args(2)(1)), Nothing)
                Return If(r IsNot Nothing AndAlso r.EsFecha, r, New TipoSql("datetime"))
            Case "DATEDIFF", "DATEPART", "YEAR", "MONTH", "DAY", "LEN", "CHARINDEX", "DATALENGTH", "ISNUMERIC", "PATINDEX",
                 "ASCII", "OBJECT_ID", "DB_ID", "UNICODE", "SIGN", "COL_LENGTH"
                Return New TipoSql("int")
            Case "SUBSTRING", "LEFT", "RIGHT", "REPLACE", "STUFF"
                Return If(arg0 IsNot Nothing AndAlso arg0.EsTexto, New TipoSql(If(arg0.Base.StartsWith("n"), "nvarchar", "varchar"), arg0.Longitud), New TipoSql("varchar", 8000))
            Case "REPLICATE", "SPACE", "STR", "CHAR", "CONCAT", "FORMAT", "DATENAME", "STRING_AGG", "QUOTENAME"
                ' All of these are typed varchar(8000) here, while SQL Server types some of them
                ' differently: CHAR as char(1), and QUOTENAME and FORMAT as nvarchar.
                Return New TipoSql("varchar", 8000)
            Case "NCHAR" : Return New TipoSql("nvarchar", 1)
            Case "NEWID" : Return New TipoSql("uniqueidentifier")
            Case "SCOPE_IDENTITY", "IDENT_CURRENT" : Return New TipoSql("decimal", 0, 38, 0)
            Case "DB_NAME", "USER_NAME", "SUSER_SNAME", "HOST_NAME", "APP_NAME", "SUSER_NAME", "OBJECT_NAME"
                Return New TipoSql("nvarchar", 128)
        End Select
        Return Nothing
    End Function

    Private Shared Function TipoConvertido(texto As String) As TipoSql
        Dim r As TipoSql = TipoSql.Parsear(texto)
        ' CAST and CONVERT take 30 characters when the length is left out
        If r IsNot Nothing AndAlso r.EsTexto AndAlso Not texto.Contains("(") Then r.Longitud = 30
        Return r
    End Function

    ' ---------------------------------------------------------------- select list

    ''' <summary>First token of the select list of the SELECT at index sel.</summary>
    Private Function InicioLista(sel As Integer) As Integer
        Dim j As Integer = sel + 1
        If j < t.Count AndAlso t(j).EsAlguna("DISTINCT", "ALL") Then j += 1
        If j < t.Count AndAlso t(j).Es("TOP") Then
            j += 1
            If j < t.Count AndAlso t(j).EsSimbolo("(") Then j = Lexico.Cierre(t, j) + 1 Else j += 1
            If j < t.Count AndAlso t(j).Es("PERCENT") Then j += 1
            If j + 1 < t.Count AndAlso t(j).Es("WITH") AndAlso t(j + 1).Es("TIES") Then j += 2
        End If
        Return j
    End Function

    Private Function FinLista(inicio As Integer) As Integer
        Dim nivel As Integer = 0
        For j As Integer = inicio To t.Count - 1
            If t(j).EsSimbolo("(") Then nivel += 1
            If t(j).EsSimbolo(")") Then
                nivel -= 1
                If nivel < 0 Then Return j
            End If
            If nivel = 0 AndAlso t(j).EsAlguna("FROM", "INTO", "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "EXCEPT", "INTERSECT", "OPTION", "FOR") Then Return j
        Next
        Return t.Count
    End Function

    ''' <summary>Expression range of a select item without its tablasAlias; Item3 = tablasAlias or Nothing.</summary>
    Private Function SepararAlias(a As Integer, b As Integer) As Tuple(Of Integer, Integer, String)
        If b - a >= 3 AndAlso t(b - 2).Es("AS") Then Return Tuple.Create(a, b - 2, t(b - 1).Texto)
        If b - a >= 3 AndAlso (EsParteNombre(t(a)) OrElse t(a).Tipo = TipoToken.Cadena) AndAlso t(a + 1).EsSimbolo("=") Then Return Tuple.Create(a + 2, b, t(a).Texto)
        If b - a >= 2 AndAlso (EsParteNombre(t(b - 1)) OrElse t(b - 1).Tipo = TipoToken.Cadena) AndAlso Not t(b - 2).EsSimbolo(".") AndAlso EsFinOperando(t(b - 2)) Then
            Return Tuple.Create(a, b - 1, t(b - 1).Texto)
        End If
        Return Tuple.Create(a, b, CStr(Nothing))
    End Function

    ''' <summary>Index of the main SELECT of the statement (after a CTE), or -1.</summary>
    Private Function SelectPrincipal() As Integer
        Return Lexico.EnNivelCero(t, "SELECT", 0, t.Count)
    End Function

    ''' <summary>Gives every item of the outermost select list an explicit tablasAlias (the name SQL
    ''' Server would report) and records the item types.</summary>
    Public Sub AliasSeleccion()
        Dim sel As Integer = SelectPrincipal()
        If sel < 0 Then Return
        Dim inicio As Integer = InicioLista(sel)
        Dim fin As Integer = FinLista(inicio)
        Dim items = Lexico.PartirComas(t, inicio, fin)
        Dim nueva As New List(Of Token)
        Dim n As Integer = 0
        For Each it In items
            If nueva.Count > 0 Then nueva.Add(New Token(TipoToken.Simbolo, ","))
            Dim a As Integer = it(0), b As Integer = it(1)
            If b - a >= 1 AndAlso t(b - 1).EsSimbolo("*") Then
                nueva.AddRange(t.GetRange(a, b - a))
                Pistas.Add(Nothing)
                Estrellas.Add(True)
                Continue For
            End If
            Dim sep = SepararAlias(a, b)
            Dim nombre As String = sep.Item3
            If nombre Is Nothing Then
                Dim e As Integer = sep.Item2
                If e - sep.Item1 = 1 AndAlso EsParteNombre(t(sep.Item1)) Then
                    nombre = t(sep.Item1).Texto
                ElseIf e - sep.Item1 >= 3 AndAlso t(e - 2).EsSimbolo(".") AndAlso EsParteNombre(t(e - 1)) AndAlso (e - sep.Item1) Mod 2 = 1 Then
                    nombre = t(e - 1).Texto
                Else
                    n += 1
                    nombre = SesionSql.SinNombre & n
                End If
            End If
            Pistas.Add(InferirTipo(sep.Item1, sep.Item2))
            Estrellas.Add(False)
            nueva.AddRange(t.GetRange(sep.Item1, sep.Item2 - sep.Item1))
            nueva.Add(New Token(TipoToken.Palabra, "AS"))
            nueva.Add(New Token(TipoToken.Nombre, nombre))
        Next
        t.RemoveRange(inicio, fin - inicio)
        t.InsertRange(inicio, nueva)
    End Sub

    ''' <summary>"nombre = expr" items of every select list of the statement (subqueries, derived
    ''' tables, the parts of a UNION) become "expr AS nombre".</summary>
    Private Sub AliasConIgual()
        For j As Integer = t.Count - 1 To 0 Step -1
            If Not t(j).Es("SELECT") Then Continue For
            Dim desde As Integer = InicioLista(j)
            Dim items = Lexico.PartirComas(t, desde, FinLista(desde))
            For q As Integer = items.Count - 1 To 0 Step -1
                Dim a As Integer = items(q)(0), b As Integer = items(q)(1)
                If b - a >= 3 AndAlso (EsParteNombre(t(a)) OrElse t(a).Tipo = TipoToken.Cadena) AndAlso t(a + 1).EsSimbolo("=") Then
                    Dim nombre As New Token(TipoToken.Nombre, t(a).Texto)
                    t.RemoveRange(a, 2)
                    t.InsertRange(b - 2, {New Token(TipoToken.Palabra, "AS"), nombre})
                End If
            Next
        Next
    End Sub

    ''' <summary>"(SELECT ...) UNION (SELECT ...)": SQLite takes no parentheses around the parts of a
    ''' compound query, so they go; a part with its own TOP or ORDER BY becomes "SELECT * FROM (part)".</summary>
    Private Sub PartesCompuestas()
        Dim i As Integer = 0
        While i < t.Count - 1
            If t(i).EsSimbolo("(") AndAlso t(i + 1).Es("SELECT") AndAlso (i = 0 OrElse t(i - 1).EsAlguna("UNION", "ALL", "EXCEPT", "INTERSECT")) Then
                Dim c As Integer = Lexico.Cierre(t, i)
                Dim propia As Boolean = t(i + 2).Es("TOP") OrElse (t(i + 2).EsAlguna("DISTINCT", "ALL") AndAlso t(i + 3).Es("TOP")) OrElse Lexico.EnNivelCero(t, "ORDER", i + 1, c) >= 0
                If propia Then
                    t.InsertRange(i, Lexico.Tokenizar("SELECT * FROM"))
                    t.Insert(c + 4, New Token(TipoToken.Nombre, "__parte" & i))
                    i = c + 5
                Else
                    t.RemoveAt(c)
                    t.RemoveAt(i)
                    i = c - 1
                End If
            Else
                i += 1
            End If
        End While
    End Sub

    ' ---------------------------------------------------------------- operators

    Private Function InicioOperando(fin As Integer) As Integer
        Dim tk As Token = t(fin)
        If tk.EsSimbolo(")") Then
            Dim ap As Integer = Lexico.Apertura(t, fin)
            If ap > 0 AndAlso (EsNombreFuncion(ap - 1) OrElse (t(ap - 1).EsAlguna("LEFT", "RIGHT"))) Then
                ap -= 1
                While ap >= 2 AndAlso t(ap - 1).EsSimbolo(".") AndAlso EsParteNombre(t(ap - 2))
                    ap -= 2
                End While
            ElseIf ap > 0 AndAlso t(ap - 1).Es("OVER") AndAlso ap >= 2 AndAlso t(ap - 2).EsSimbolo(")") Then
                Return InicioOperando(ap - 2)
            End If
            Return ap
        End If
        If tk.Es("END") Then
            Dim nivel As Integer = 0
            For j As Integer = fin To 0 Step -1
                If t(j).Es("END") Then nivel += 1
                If t(j).Es("CASE") Then
                    nivel -= 1
                    If nivel = 0 Then Return j
                End If
            Next
            Return 0
        End If
        Dim k As Integer = fin
        While k >= 2 AndAlso t(k - 1).EsSimbolo(".") AndAlso EsParteNombre(t(k - 2))
            k -= 2
        End While
        Return k
    End Function

    Private Function FinOperando(inicio As Integer) As Integer
        Return Math.Min(t.Count, FinOperandoSinLimite(inicio))
    End Function

    Private Function FinOperandoSinLimite(inicio As Integer) As Integer
        If inicio >= t.Count Then Return inicio
        Dim tk As Token = t(inicio)
        If tk.EsSimbolo("-") OrElse tk.EsSimbolo("+") OrElse tk.Es("NOT") Then Return FinOperando(inicio + 1)
        If tk.EsSimbolo("(") Then Return Lexico.Cierre(t, inicio) + 1
        If tk.Es("CASE") Then
            Dim nivel As Integer = 0
            For j As Integer = inicio To t.Count - 1
                If t(j).Es("CASE") Then nivel += 1
                If t(j).Es("END") Then
                    nivel -= 1
                    If nivel = 0 Then Return j + 1
                End If
            Next
            Return t.Count
        End If
        If EsParteNombre(tk) OrElse (tk.EsAlguna("LEFT", "RIGHT") AndAlso inicio + 1 < t.Count AndAlso t(inicio + 1).EsSimbolo("(")) Then
            Dim k As Integer = inicio
            While k + 2 < t.Count AndAlso t(k + 1).EsSimbolo(".") AndAlso EsParteNombre(t(k + 2))
                k += 2
            End While
            If k + 1 < t.Count AndAlso t(k + 1).EsSimbolo("(") Then
                Dim c As Integer = Lexico.Cierre(t, k + 1)
                If c + 1 < t.Count AndAlso t(c + 1).Es("OVER") AndAlso c + 2 < t.Count AndAlso t(c + 2).EsSimbolo("(") Then c = Lexico.Cierre(t, c + 2)
                Return c + 1
            End If
            Return k + 1
        End If
        Return inicio + 1
    End Function

    Private Sub Envolver(a As Integer, b As Integer, funcion As String, primerArg As String)
        t.Insert(b, New Token(TipoToken.Simbolo, ")"))
        t.Insert(a, New Token(TipoToken.Simbolo, ","))
        t.Insert(a, New Token(TipoToken.Cadena, primerArg))
        t.Insert(a, New Token(TipoToken.Simbolo, "("))
        t.Insert(a, New Token(TipoToken.Palabra, funcion))
    End Sub

    ''' <summary>+ between strings becomes ||, date + number becomes DATEADD, and text compared with
    ''' (or assigned to) a date is read as a date, as SQL Server converts it.</summary>
    Private Sub CorregirOperadores()
        Dim i As Integer = 1
        While i < t.Count - 1
            Dim tk As Token = t(i)
            If tk.Tipo = TipoToken.Simbolo AndAlso EsFinOperando(t(i - 1)) Then
                Select Case tk.Texto
                    Case "+"
                        Dim ai As Integer = InicioOperando(i - 1)
                        Dim bd As Integer = FinOperando(i + 1)
                        Dim ti As TipoSql = InferirTipo(ai, i)
                        Dim td As TipoSql = InferirTipo(i + 1, bd)
                        If (ai > 0 AndAlso t(ai - 1).EsSimbolo("||")) OrElse (ti IsNot Nothing AndAlso ti.EsTexto) OrElse (td IsNot Nothing AndAlso td.EsTexto) Then
                            t(i) = New Token(TipoToken.Simbolo, "||")
                        ElseIf ti IsNot Nothing AndAlso ti.EsFecha AndAlso td IsNot Nothing AndAlso Not td.EsFecha Then
                            ' fecha + n  ->  tsql_dateadd('day', n, fecha)
                            Dim izq As List(Of Token) = t.GetRange(ai, i - ai)
                            Dim der As List(Of Token) = t.GetRange(i + 1, bd - i - 1)
                            Dim nuevo As New List(Of Token) From {New Token(TipoToken.Palabra, "tsql_dateadd"), New Token(TipoToken.Simbolo, "("), New Token(TipoToken.Cadena, "day"), New Token(TipoToken.Simbolo, ",")}
                            nuevo.AddRange(der)
                            nuevo.Add(New Token(TipoToken.Simbolo, ","))
                            nuevo.AddRange(izq)
                            nuevo.Add(New Token(TipoToken.Simbolo, ")"))
                            t.RemoveRange(ai, bd - ai)
                            t.InsertRange(ai, nuevo)
                            i = ai + 1
                            Continue While
                        End If
                    Case "=", "<", ">", "<=", ">=", "<>", "!="
                        Dim ai As Integer = InicioOperando(i - 1)
                        Dim bd As Integer = FinOperando(i + 1)
                        Dim ti As TipoSql = InferirTipo(ai, i)
                        Dim td As TipoSql = InferirTipo(i + 1, bd)
                        If ti IsNot Nothing AndAlso ti.EsFecha AndAlso td IsNot Nothing AndAlso td.EsTexto Then
                            Envolver(i + 1, bd, "tsql_convert", "datetime")
                        ElseIf td IsNot Nothing AndAlso td.EsFecha AndAlso ti IsNot Nothing AndAlso ti.EsTexto Then
                            Envolver(ai, i, "tsql_convert", "datetime")
                            i += 5
                        End If
                End Select
            ElseIf tk.Es("BETWEEN") Then
                Dim ai As Integer = InicioOperando(i - 1)
                Dim ti As TipoSql = InferirTipo(ai, i)
                If ti IsNot Nothing AndAlso ti.EsFecha Then
                    Dim b1 As Integer = FinOperando(i + 1)
                    Dim t1 As TipoSql = InferirTipo(i + 1, b1)
                    If t1 IsNot Nothing AndAlso t1.EsTexto Then
                        Envolver(i + 1, b1, "tsql_convert", "datetime")
                        b1 += 5
                    End If
                    If b1 < t.Count AndAlso t(b1).Es("AND") Then
                        Dim b2 As Integer = FinOperando(b1 + 1)
                        Dim t2 As TipoSql = InferirTipo(b1 + 1, b2)
                        If t2 IsNot Nothing AndAlso t2.EsTexto Then Envolver(b1 + 1, b2, "tsql_convert", "datetime")
                    End If
                End If
            End If
            i += 1
        End While
    End Sub

    ' ---------------------------------------------------------------- TOP

    Private Sub TopALimite()
        Do
            Dim sel As Integer = -1
            For j As Integer = 0 To t.Count - 2
                If t(j).Es("SELECT") Then
                    Dim k As Integer = j + 1
                    If t(k).EsAlguna("DISTINCT", "ALL") Then k += 1
                    If k < t.Count AndAlso t(k).Es("TOP") Then
                        sel = k
                        Exit For
                    End If
                End If
            Next
            If sel < 0 Then Return
            Dim desde As Integer = sel
            Dim j2 As Integer = sel + 1
            Dim cantidad As List(Of Token)
            If t(j2).EsSimbolo("(") Then
                Dim c As Integer = Lexico.Cierre(t, j2)
                cantidad = t.GetRange(j2, c - j2 + 1)
                j2 = c + 1
            Else
                cantidad = New List(Of Token) From {t(j2)}
                j2 += 1
            End If
            If j2 < t.Count AndAlso t(j2).Es("PERCENT") Then j2 += 1
            If j2 + 1 < t.Count AndAlso t(j2).Es("WITH") AndAlso t(j2 + 1).Es("TIES") Then j2 += 2
            t.RemoveRange(desde, j2 - desde)
            ' end of this SELECT
            Dim nivel As Integer = 0
            Dim fin As Integer = t.Count
            For k As Integer = desde To t.Count - 1
                If t(k).EsSimbolo("(") Then nivel += 1
                If t(k).EsSimbolo(")") Then
                    nivel -= 1
                    If nivel < 0 Then fin = k : Exit For
                End If
                If nivel = 0 AndAlso t(k).EsAlguna("UNION", "EXCEPT", "INTERSECT") Then fin = k : Exit For
            Next
            t.InsertRange(fin, cantidad)
            ' TOP becomes LIMIT with the same count, so TOP n PERCENT returns n rows and WITH TIES
            ' adds no tied rows, unlike SQL Server.
            t.Insert(fin, New Token(TipoToken.Palabra, "LIMIT"))
        Loop
    End Sub

    ' ---------------------------------------------------------------- functions

    Private Shared ReadOnly ahora As String = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"

    Private Shared ReadOnly renombres As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"ISNULL", "IFNULL"}, {"LEN", "tsql_len"}, {"CHARINDEX", "tsql_charindex"}, {"LEFT", "tsql_left"}, {"RIGHT", "tsql_right"},
        {"REPLICATE", "tsql_replicate"}, {"SPACE", "tsql_space"}, {"STR", "tsql_str"}, {"ISNUMERIC", "tsql_isnumeric"},
        {"NEWID", "tsql_newid"}, {"CONCAT", "tsql_concat"}, {"YEAR", "tsql_year"}, {"MONTH", "tsql_month"}, {"DAY", "tsql_day"},
        {"DATALENGTH", "tsql_datalength"}, {"CEILING", "tsql_ceiling"}, {"FLOOR", "tsql_floor"}, {"POWER", "tsql_power"},
        {"STUFF", "tsql_stuff"}, {"EOMONTH", "tsql_eomonth"}, {"FORMAT", "tsql_format"}, {"COUNT_BIG", "count"},
        {"STRING_AGG", "group_concat"}, {"CHAR", "char"}, {"NCHAR", "char"}, {"ASCII", "unicode"}, {"SQUARE", "tsql_square"},
        {"SQRT", "tsql_sqrt"}, {"ROUND", "tsql_round"}, {"UPPER", "tsql_upper"}, {"LOWER", "tsql_lower"}, {"PATINDEX", "tsql_patindex"}, {"REVERSE", "tsql_reverse"}, {"SIGN", "sign"}}

    ''' <summary>A decimal written as text keeps its scale (money two decimals), as in SQL Server:
    ''' the scale of the source a..b-1 goes to tsql_convert as a fourth argument (these tokens).</summary>
    Private Function EscalaOrigen(tipo As String, a As Integer, b As Integer, sinEstilo As Boolean) As List(Of Token)
        Dim destino As TipoSql = TipoSql.Parsear(tipo)
        Dim origen As TipoSql = InferirTipo(a, b)
        If destino Is Nothing OrElse Not destino.EsTexto OrElse origen Is Nothing OrElse Not origen.EsDecimal Then Return New List(Of Token)
        Return Lexico.Tokenizar(If(sinEstilo, ", NULL", "") & ", " & If(origen.Base = "money", 2, origen.Escala))
    End Function

    Private Sub TraducirFunciones()
        Dim i As Integer = 0
        While i < t.Count
            Dim tk As Token = t(i)
            If tk.Tipo = TipoToken.Variable AndAlso tk.Texto.StartsWith("@@") Then
                Dim v As String = tk.Texto.ToUpperInvariant()
                Select Case v
                    ' @@IDENTITY and SCOPE_IDENTITY both become last_insert_rowid(), so they never
                    ' differ here, while in SQL Server @@IDENTITY also reflects identity values
                    ' made by triggers.
                    Case "@@IDENTITY" : t(i) = New Token(TipoToken.Palabra, "last_insert_rowid()")
                    Case "@@ROWCOUNT" : t(i) = New Token(TipoToken.Numero, s.FilasAfectadas.ToString())
                    ' Only 0 or 1 is given here, while SQL Server's @@TRANCOUNT counts each nested
                    ' BEGIN TRANSACTION.
                    Case "@@TRANCOUNT" : t(i) = New Token(TipoToken.Numero, If(s.EnTransaccion, "1", "0"))
                    ' Both are always 0 here, while SQL Server's @@ERROR holds the error number of
                    ' the last statement and @@FETCH_STATUS the outcome of the last FETCH.
                    Case "@@ERROR", "@@FETCH_STATUS" : t(i) = New Token(TipoToken.Numero, "0")
                    ' Every connection gets the same fixed session id here, unlike SQL Server,
                    ' where each session has its own.
                    Case "@@SPID" : t(i) = New Token(TipoToken.Numero, "51")
                    Case "@@VERSION" : t(i) = New Token(TipoToken.Cadena, "Microsoft SQL Server (stand-in sobre SQLite)")
                    Case "@@SERVERNAME" : t(i) = New Token(TipoToken.Cadena, "TELVIZO")
                End Select
                i += 1
                Continue While
            End If
            If tk.EsAlguna("CURRENT_TIMESTAMP") AndAlso Not (i + 1 < t.Count AndAlso t(i + 1).EsSimbolo("(")) Then
                t(i) = New Token(TipoToken.Palabra, ahora)
                i += 1
                Continue While
            End If
            If Not ((EsNombreFuncion(i) OrElse (tk.EsAlguna("LEFT", "RIGHT") AndAlso i + 1 < t.Count AndAlso t(i + 1).EsSimbolo("("))) AndAlso tk.Tipo = TipoToken.Palabra) OrElse (i > 0 AndAlso t(i - 1).EsSimbolo(".")) Then
                i += 1
                Continue While
            End If
            Dim cierre As Integer = Lexico.Cierre(t, i + 1)
            Dim nombre As String = tk.Texto.ToUpperInvariant()
            Select Case nombre
                Case "GETDATE", "SYSDATETIME", "CURRENT_TIMESTAMP"
                    t.RemoveRange(i, cierre - i + 1)
                    t.Insert(i, New Token(TipoToken.Palabra, ahora))
                Case "GETUTCDATE", "SYSUTCDATETIME"
                    t.RemoveRange(i, cierre - i + 1)
                    t.Insert(i, New Token(TipoToken.Palabra, "strftime('%Y-%m-%d %H:%M:%f','now')"))
                Case "SCOPE_IDENTITY"
                    t.RemoveRange(i, cierre - i + 1)
                    t.Insert(i, New Token(TipoToken.Palabra, "last_insert_rowid()"))
                Case "IDENT_CURRENT"
                    ' last identity of the table in any session: identities are the row ids
                    If cierre = i + 3 AndAlso t(i + 2).Tipo = TipoToken.Cadena Then
                        Dim tabla As String = t(i + 2).Texto.Replace("[", "").Replace("]", "")
                        If tabla.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase) Then tabla = tabla.Substring(4)
                        t.RemoveRange(i, cierre - i + 1)
                        ' The greatest rowid is used here. SQL Server gives the last identity
                        ' value generated for the table, which does not fall back when the rows
                        ' holding the highest values are deleted.
                        t.InsertRange(i, Lexico.Tokenizar("(SELECT MAX(rowid) FROM [" & tabla.Replace("]", "]]") & "])"))
                    End If
                Case "DB_NAME"
                    t.RemoveRange(i, cierre - i + 1)
                    ' The arguments are dropped, so DB_NAME(id) always gives the current database
                    ' here, while SQL Server gives the database with that id.
                    t.Insert(i, New Token(TipoToken.Cadena, s.BaseDatos))
                Case "USER_NAME", "SUSER_SNAME", "SUSER_NAME", "CURRENT_USER"
                    t.RemoveRange(i, cierre - i + 1)
                    ' These always give dbo here, while SQL Server reports the login or user of
                    ' the current session.
                    t.Insert(i, New Token(TipoToken.Cadena, "dbo"))
                Case "HOST_NAME"
                    t.RemoveRange(i, cierre - i + 1)
                    ' This is the name of the machine running this process, while SQL Server's
                    ' HOST_NAME gives the workstation name the client sent at login.
                    t.Insert(i, New Token(TipoToken.Cadena, Environment.MachineName))
                Case "APP_NAME"
                    t.RemoveRange(i, cierre - i + 1)
                    ' A fixed name is given here, while SQL Server returns the application name
                    ' the connection sent.
                    t.Insert(i, New Token(TipoToken.Cadena, ".Net SqlClient Data Provider"))
                Case "OBJECT_ID"
                    ' rowid of the table in sqlite_master, the same id syscolumns reports
                    ' OBJECT_ID(name [, type]): the name alone finds the table or view
                    Dim primero As Integer() = Lexico.PartirComas(t, i + 2, cierre)(0)
                    Dim arg As List(Of Token) = t.GetRange(primero(0), primero(1) - primero(0))
                    Dim nuevo As List(Of Token) = Lexico.Tokenizar("(SELECT rowid FROM main.sqlite_master WHERE type IN ('table','view') AND name = tsql_objname(")
                    nuevo.AddRange(arg)
                    nuevo.AddRange(Lexico.Tokenizar(") COLLATE NOCASE)"))
                    t.RemoveRange(i, cierre - i + 1)
                    t.InsertRange(i, nuevo)
                Case "COL_LENGTH"
                    ' COL_LENGTH(table, column): the bytes of the column's type, NULL when the table has no
                    ' such column
                    Dim partes As List(Of Integer()) = Lexico.PartirComas(t, i + 2, cierre)
                    Dim nuevo As List(Of Token) = Lexico.Tokenizar("(SELECT tsql_col_length(p.type) FROM pragma_table_info(tsql_objname(")
                    nuevo.AddRange(t.GetRange(partes(0)(0), partes(0)(1) - partes(0)(0)))
                    nuevo.AddRange(Lexico.Tokenizar(")) p WHERE p.name = ("))
                    nuevo.AddRange(t.GetRange(partes(1)(0), partes(1)(1) - partes(1)(0)))
                    nuevo.AddRange(Lexico.Tokenizar(") COLLATE NOCASE)"))
                    t.RemoveRange(i, cierre - i + 1)
                    t.InsertRange(i, nuevo)
                Case "DB_ID"
                    t(i) = New Token(TipoToken.Palabra, "tsql_db_id")
                Case "CONVERT", "TRY_CONVERT"
                    Dim partes = Lexico.PartirComas(t, i + 2, cierre)
                    If partes.Count >= 2 Then
                        Dim tipo As String = Lexico.Texto(t, partes(0)(0), partes(0)(1))
                        t.InsertRange(cierre, EscalaOrigen(tipo, partes(1)(0), partes(1)(1), partes.Count = 2))
                        t.RemoveRange(partes(0)(0), partes(0)(1) - partes(0)(0))
                        t.Insert(partes(0)(0), New Token(TipoToken.Cadena, tipo))
                        t(i) = New Token(TipoToken.Palabra, "tsql_convert")
                    End If
                Case "CAST", "TRY_CAST"
                    Dim asPos As Integer = Lexico.EnNivelCero(t, "AS", i + 2, cierre)
                    If asPos > 0 Then
                        Dim tipo As String = Lexico.Texto(t, asPos + 1, cierre)
                        Dim expr As List(Of Token) = t.GetRange(i + 2, asPos - i - 2)
                        Dim nuevo As New List(Of Token) From {New Token(TipoToken.Palabra, "tsql_convert"), New Token(TipoToken.Simbolo, "("), New Token(TipoToken.Cadena, tipo), New Token(TipoToken.Simbolo, ",")}
                        nuevo.AddRange(expr)
                        nuevo.AddRange(EscalaOrigen(tipo, i + 2, asPos, True))
                        nuevo.Add(New Token(TipoToken.Simbolo, ")"))
                        t.RemoveRange(i, cierre - i + 1)
                        t.InsertRange(i, nuevo)
                    End If
                Case "DATEADD", "DATEDIFF", "DATEPART", "DATENAME"
                    ' the date part is a bare word: pass it as text
                    If t(i + 2).Tipo = TipoToken.Palabra OrElse t(i + 2).Tipo = TipoToken.Nombre Then t(i + 2) = New Token(TipoToken.Cadena, t(i + 2).Texto)
                    t(i) = New Token(TipoToken.Palabra, "tsql_" & nombre.ToLowerInvariant())
                Case Else
                    If renombres.ContainsKey(nombre) Then t(i) = New Token(TipoToken.Palabra, renombres(nombre))
            End Select
            i += 1
        End While
    End Sub
End Class
