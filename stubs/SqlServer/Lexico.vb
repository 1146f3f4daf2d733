' Stand-in for SQL Server: splits T-SQL text into tokens and a batch into statements (T-SQL needs
' no semicolons), and writes tokens back as SQLite text.

Friend Enum TipoToken
    Palabra
    Nombre
    Cadena
    Numero
    Variable
    Simbolo
End Enum

Friend Class Token
    Public Tipo As TipoToken
    Public Texto As String
    Public Unicode As Boolean

    Public Sub New(tipo As TipoToken, texto As String, Optional unicode As Boolean = False)
        Me.Tipo = tipo
        Me.Texto = texto
        Me.Unicode = unicode
    End Sub

    Public Function Es(palabra As String) As Boolean
        Return Tipo = TipoToken.Palabra AndAlso String.Equals(Texto, palabra, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function EsAlguna(ParamArray palabras As String()) As Boolean
        If Tipo <> TipoToken.Palabra Then Return False
        For Each p In palabras
            If String.Equals(Texto, p, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Public Function EsSimbolo(s As String) As Boolean
        Return Tipo = TipoToken.Simbolo AndAlso Texto = s
    End Function

    Public ReadOnly Property EsIdentificador As Boolean
        Get
            ' Whether a word counts as an identifier rests on the short Reservadas list, which
            ' includes LIMIT, not a T-SQL keyword, and leaves out many words SQL Server reserves.
            Return Tipo = TipoToken.Nombre OrElse (Tipo = TipoToken.Palabra AndAlso Not Lexico.Reservadas.Contains(Texto))
        End Get
    End Property

    Public ReadOnly Property Mayus As String
        Get
            Return Texto.ToUpperInvariant()
        End Get
    End Property

    Public Function Sql() As String
        Select Case Tipo
            Case TipoToken.Nombre : Return "[" & Texto.Replace("]", "]]") & "]"
            Case TipoToken.Cadena : Return "'" & Texto.Replace("'", "''") & "'"
            Case TipoToken.Variable : Return Texto.ToLowerInvariant()
            Case TipoToken.Numero
                ' An odd count of hex digits gets a zero added at the end, while SQL Server pads
                ' such a constant with a leading zero, so 0xABC is 0x0ABC there but X'ABC0' here.
                If Texto.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then Return "X'" & Texto.Substring(2) & If(Texto.Length Mod 2 = 1, "0", "") & "'"
                Return Texto
            Case Else : Return Texto
        End Select
    End Function

    Public Overrides Function ToString() As String
        Return Sql()
    End Function
End Class

Friend Module Lexico

    ''' <summary>Words that never stand for a table, column or alias.</summary>
    Public ReadOnly Reservadas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "ON", "JOIN", "INNER", "LEFT", "RIGHT", "FULL", "OUTER", "CROSS",
        "GROUP", "ORDER", "BY", "HAVING", "UNION", "ALL", "DISTINCT", "TOP", "AS", "INSERT", "INTO", "VALUES", "UPDATE",
        "SET", "DELETE", "CREATE", "ALTER", "DROP", "TABLE", "IS", "NULL", "IN", "EXISTS", "BETWEEN", "LIKE", "CASE", "WHEN",
        "THEN", "ELSE", "END", "WITH", "BEGIN", "IF", "DECLARE", "EXEC", "EXECUTE", "PRINT", "RETURN", "WHILE", "ASC", "DESC",
        "EXCEPT", "INTERSECT", "APPLY", "PIVOT", "OVER", "USE", "TRUNCATE", "GO", "OPTION", "COLLATE", "ESCAPE", "DEFAULT",
        "PRIMARY", "KEY", "CONSTRAINT", "REFERENCES", "FOREIGN", "UNIQUE", "CHECK", "INDEX", "OUTPUT", "LIMIT"}

    Public Function Tokenizar(texto As String) As List(Of Token)
        Dim t As New List(Of Token)
        Dim i As Integer = 0
        Dim n As Integer = texto.Length
        While i < n
            Dim c As Char = texto(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso texto(i + 1) = "-"c Then
                While i < n AndAlso texto(i) <> vbLf
                    i += 1
                End While
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso texto(i + 1) = "*"c Then
                Dim nivel As Integer = 0
                Do
                    If i + 1 < n AndAlso texto(i) = "/"c AndAlso texto(i + 1) = "*"c Then
                        nivel += 1 : i += 2
                    ElseIf i + 1 < n AndAlso texto(i) = "*"c AndAlso texto(i + 1) = "/"c Then
                        nivel -= 1 : i += 2
                    Else
                        i += 1
                    End If
                Loop While nivel > 0 AndAlso i < n
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso texto(i + 1) = "'"c) Then
                Dim unicode As Boolean = c <> "'"c
                If unicode Then i += 1
                i += 1
                Dim sb As New StringBuilder()
                While i < n
                    If texto(i) = "'"c Then
                        If i + 1 < n AndAlso texto(i + 1) = "'"c Then
                            sb.Append("'"c) : i += 2
                        Else
                            i += 1 : Exit While
                        End If
                    Else
                        sb.Append(texto(i)) : i += 1
                    End If
                End While
                t.Add(New Token(TipoToken.Cadena, sb.ToString(), unicode))
            ElseIf c = "["c Then
                Dim sb As New StringBuilder()
                i += 1
                While i < n
                    If texto(i) = "]"c Then
                        If i + 1 < n AndAlso texto(i + 1) = "]"c Then
                            sb.Append("]"c) : i += 2
                        Else
                            i += 1 : Exit While
                        End If
                    Else
                        sb.Append(texto(i)) : i += 1
                    End If
                End While
                t.Add(New Token(TipoToken.Nombre, sb.ToString()))
            ElseIf c = """"c Then
                ' Double quotes always enclose a name here and close at the next quote, while SQL
                ' Server reads them as a string when QUOTED_IDENTIFIER is off and takes a doubled
                ' quote inside a name as one quote.
                Dim fin As Integer = texto.IndexOf(""""c, i + 1)
                If fin < 0 Then fin = n
                t.Add(New Token(TipoToken.Nombre, texto.Substring(i + 1, fin - i - 1)))
                i = fin + 1
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(texto(i + 1))) Then
                Dim j As Integer = i
                If c = "0"c AndAlso i + 1 < n AndAlso (texto(i + 1) = "x"c OrElse texto(i + 1) = "X"c) Then
                    j = i + 2
                    While j < n AndAlso Uri.IsHexDigit(texto(j))
                        j += 1
                    End While
                Else
                    While j < n AndAlso (Char.IsDigit(texto(j)) OrElse texto(j) = "."c)
                        j += 1
                    End While
                    If j < n AndAlso (texto(j) = "e"c OrElse texto(j) = "E"c) AndAlso j + 1 < n AndAlso (Char.IsDigit(texto(j + 1)) OrElse texto(j + 1) = "-"c OrElse texto(j + 1) = "+"c) Then
                        j += 2
                        While j < n AndAlso Char.IsDigit(texto(j))
                            j += 1
                        End While
                    End If
                End If
                t.Add(New Token(TipoToken.Numero, texto.Substring(i, j - i)))
                i = j
            ElseIf c = "@"c OrElse Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                Dim j As Integer = i + 1
                While j < n AndAlso (Char.IsLetterOrDigit(texto(j)) OrElse texto(j) = "_"c OrElse texto(j) = "@"c OrElse texto(j) = "#"c OrElse texto(j) = "$"c)
                    j += 1
                End While
                Dim palabra As String = texto.Substring(i, j - i)
                If c = "@"c Then
                    t.Add(New Token(TipoToken.Variable, palabra))
                ElseIf c = "#"c Then
                    t.Add(New Token(TipoToken.Nombre, palabra))
                Else
                    t.Add(New Token(TipoToken.Palabra, palabra))
                End If
                i = j
            Else
                Dim dos As String = If(i + 1 < n, texto.Substring(i, 2), "")
                ' Only these pairs become one symbol; SQL Server also has the compound operators
                ' %=, &=, |= and ^=, which come out here as two separate symbols.
                If dos = "<=" OrElse dos = ">=" OrElse dos = "<>" OrElse dos = "!=" OrElse dos = "!<" OrElse dos = "!>" OrElse dos = "||" OrElse
                   dos = "+=" OrElse dos = "-=" OrElse dos = "*=" OrElse dos = "/=" Then
                    If dos = "!<" Then dos = ">="
                    If dos = "!>" Then dos = "<="
                    t.Add(New Token(TipoToken.Simbolo, dos))
                    i += 2
                Else
                    t.Add(New Token(TipoToken.Simbolo, c.ToString()))
                    i += 1
                End If
            End If
        End While
        Return t
    End Function

    Public Function Texto(tokens As IList(Of Token), Optional desde As Integer = 0, Optional hasta As Integer = -1) As String
        If hasta < 0 Then hasta = tokens.Count
        Dim sb As New StringBuilder()
        For i As Integer = desde To hasta - 1
            Dim tk As Token = tokens(i)
            If i > desde AndAlso Not tk.EsSimbolo(".") AndAlso Not tokens(i - 1).EsSimbolo(".") AndAlso Not tk.EsSimbolo(",") AndAlso Not tk.EsSimbolo(")") AndAlso Not tokens(i - 1).EsSimbolo("(") Then
                sb.Append(" "c)
            End If
            sb.Append(tk.Sql())
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Index of the parenthesis that closes the one at i (or tokens.Count).</summary>
    Public Function Cierre(tokens As IList(Of Token), i As Integer) As Integer
        Dim nivel As Integer = 0
        For j As Integer = i To tokens.Count - 1
            If tokens(j).EsSimbolo("(") Then nivel += 1
            If tokens(j).EsSimbolo(")") Then
                nivel -= 1
                If nivel = 0 Then Return j
            End If
        Next
        Return tokens.Count
    End Function

    ''' <summary>Index of the first keyword palabra outside parentheses in tokens(desde..hasta-1), or -1.</summary>
    Public Function EnNivelCero(tokens As IList(Of Token), palabra As String, desde As Integer, hasta As Integer) As Integer
        Dim nivel As Integer = 0
        For j As Integer = desde To hasta - 1
            If tokens(j).EsSimbolo("(") Then nivel += 1
            If tokens(j).EsSimbolo(")") Then nivel -= 1
            If nivel = 0 AndAlso tokens(j).Es(palabra) Then Return j
        Next
        Return -1
    End Function

    ''' <summary>Index of the parenthesis that opens the one closing at i.</summary>
    Public Function Apertura(tokens As IList(Of Token), i As Integer) As Integer
        Dim nivel As Integer = 0
        For j As Integer = i To 0 Step -1
            If tokens(j).EsSimbolo(")") Then nivel += 1
            If tokens(j).EsSimbolo("(") Then
                nivel -= 1
                If nivel = 0 Then Return j
            End If
        Next
        Return 0
    End Function

    ''' <summary>Splits the top level of tokens(desde..hasta) at commas.</summary>
    Public Function PartirComas(tokens As IList(Of Token), desde As Integer, hasta As Integer) As List(Of Integer())
        Dim partes As New List(Of Integer())
        Dim nivel As Integer = 0
        Dim inicio As Integer = desde
        Dim casos As Integer = 0
        For j As Integer = desde To hasta - 1
            Dim tk As Token = tokens(j)
            If tk.EsSimbolo("(") Then nivel += 1
            If tk.EsSimbolo(")") Then nivel -= 1
            If tk.EsSimbolo(",") AndAlso nivel = 0 Then
                partes.Add(New Integer() {inicio, j})
                inicio = j + 1
            End If
        Next
        If hasta > inicio OrElse partes.Count > 0 Then partes.Add(New Integer() {inicio, hasta})
        Return partes
    End Function

    ''' <summary>
    ''' GO is listed as a statement start, though SQL Server itself does not accept it inside a
    ''' batch; it is a batch separator of client tools.
    ''' </summary>
    Private ReadOnly inicioSentencia As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP", "DECLARE", "SET", "IF", "ELSE", "WHILE", "BEGIN", "END",
        "EXEC", "EXECUTE", "PRINT", "RETURN", "TRUNCATE", "USE", "RAISERROR", "THROW", "COMMIT", "ROLLBACK", "MERGE", "WITH", "GO", "SAVE"}

    ''' <summary>Splits a batch into statements. IF/ELSE/WHILE/BEGIN/END come out as statements of
    ''' their own (IF and WHILE carrying their condition).</summary>
    Public Function Dividir(tokens As List(Of Token)) As List(Of List(Of Token))
        Dim sentencias As New List(Of List(Of Token))
        Dim actual As New List(Of Token)
        Dim nivel As Integer = 0
        Dim casos As Integer = 0
        Dim i As Integer = 0
        While i < tokens.Count
            Dim tk As Token = tokens(i)
            If tk.EsSimbolo(";") AndAlso nivel = 0 Then
                If actual.Count > 0 Then sentencias.Add(actual)
                actual = New List(Of Token)
                i += 1
                Continue While
            End If
            ' Without a semicolon, a new statement begins only where the keyword rules of
            ' EmpiezaSentencia allow it, not after a full parse as in SQL Server, so a construct
            ' those rules do not foresee can be split or joined differently.
            If nivel = 0 AndAlso tk.Tipo = TipoToken.Palabra AndAlso actual.Count > 0 AndAlso EmpiezaSentencia(tokens, i, actual, casos) Then
                sentencias.Add(actual)
                actual = New List(Of Token)
            End If
            If tk.EsSimbolo("(") Then nivel += 1
            If tk.EsSimbolo(")") Then nivel -= 1
            If tk.Es("CASE") Then casos += 1
            If tk.Es("END") AndAlso casos > 0 Then casos -= 1
            actual.Add(tk)
            ' BEGIN, ELSE and END (of a block) stand alone.
            If nivel = 0 AndAlso casos = 0 AndAlso actual.Count = 1 AndAlso (tk.Es("ELSE") OrElse tk.Es("END") OrElse
                    (tk.Es("BEGIN") AndAlso Not (i + 1 < tokens.Count AndAlso tokens(i + 1).EsAlguna("TRAN", "TRANSACTION", "TRY", "CATCH", "DISTRIBUTED")))) Then
                If Not (tk.Es("END") AndAlso i + 1 < tokens.Count AndAlso tokens(i + 1).EsAlguna("TRY", "CATCH")) Then
                    sentencias.Add(actual)
                    actual = New List(Of Token)
                End If
            End If
            i += 1
        End While
        If actual.Count > 0 Then sentencias.Add(actual)
        Return sentencias
    End Function

    Private Function EmpiezaSentencia(tokens As List(Of Token), i As Integer, actual As List(Of Token), casos As Integer) As Boolean
        Dim tk As Token = tokens(i)
        If Not inicioSentencia.Contains(tk.Texto) Then Return False
        Dim previo As Token = actual(actual.Count - 1)
        Dim primero As Token = actual(0)
        Dim siguiente As Token = If(i + 1 < tokens.Count, tokens(i + 1), Nothing)
        Select Case tk.Mayus
            Case "END", "ELSE", "WHEN"
                Return casos = 0
            Case "SELECT"
                If previo.EsAlguna("UNION", "ALL", "EXCEPT", "INTERSECT") OrElse previo.EsSimbolo("(") Then Return False
                ' INSERT ... SELECT, and the SELECT of a CTE
                If primero.Es("INSERT") AndAlso Not actual.Any(Function(x) x.EsAlguna("VALUES", "SELECT", "EXEC", "EXECUTE")) Then Return False
                If primero.Es("WITH") AndAlso Not actual.Skip(1).Any(Function(x) x.Es("SELECT")) Then Return False
                If primero.Es("WITH") AndAlso previo.EsSimbolo(")") Then Return False
                If primero.Es("IF") OrElse primero.Es("WHILE") Then
                    ' "IF EXISTS (SELECT" is inside parentheses; a bare SELECT ends the condition
                    Return True
                End If
                Return True
            Case "SET"
                If primero.Es("UPDATE") AndAlso Not actual.Any(Function(x) x.Es("SET")) Then Return False
                If previo.EsAlguna("DELETE", "UPDATE") Then Return False ' ON DELETE SET NULL
                Return True
            Case "UPDATE", "DELETE"
                If previo.Es("ON") Then Return False
                Return True
            Case "ALTER"
                Return siguiente IsNot Nothing AndAlso siguiente.EsAlguna("TABLE", "VIEW", "PROCEDURE", "PROC", "FUNCTION", "DATABASE", "INDEX", "TRIGGER")
            Case "DROP"
                Return siguiente IsNot Nothing AndAlso siguiente.EsAlguna("TABLE", "VIEW", "PROCEDURE", "PROC", "FUNCTION", "DATABASE", "INDEX", "TRIGGER", "TYPE")
            Case "CREATE"
                Return True
            Case "WITH"
                ' WITH (NOLOCK) and WITH CHECK belong to the statement; a CTE starts "WITH name AS ("
                Return siguiente IsNot Nothing AndAlso siguiente.EsIdentificador AndAlso i + 2 < tokens.Count AndAlso (tokens(i + 2).Es("AS") OrElse tokens(i + 2).EsSimbolo("(")) AndAlso Not previo.EsSimbolo(")") AndAlso Not siguiente.EsAlguna("CHECK", "NOCHECK")
            Case "EXEC", "EXECUTE"
                ' INSERT tabla EXEC procedimiento
                Return Not (primero.Es("INSERT") AndAlso Not actual.Any(Function(x) x.Es("VALUES") OrElse x.Es("SELECT")))
            Case "BEGIN", "COMMIT", "ROLLBACK", "SAVE"
                Return True
            Case "IF", "WHILE"
                Return True
            Case Else
                Return True
        End Select
    End Function
End Module
