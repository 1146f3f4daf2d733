' Stand-in for SQL Server: T-SQL functions and the case-insensitive collation of SQL Server,
' registered in SQLite (through Mono.Data.Sqlite) for the statements the translator writes.
Imports Mono.Data.Sqlite

Friend Module FuncionesTSql

    Public Sub Registrar()
        For Each tipo In GetType(FuncionesTSql).Assembly.GetTypes()
            If tipo.IsSubclassOf(GetType(SqliteFunction)) AndAlso tipo.GetCustomAttributes(GetType(SqliteFunctionAttribute), False).Length > 0 Then
                SqliteFunction.RegisterFunction(tipo)
            End If
        Next
    End Sub

    Public Function Nulo(v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function

    Public Function Txt(v As Object) As String
        Return TipoSql.ATexto(v)
    End Function

    Public Function Num(v As Object) As Double
        If TypeOf v Is String Then Return Double.Parse(CStr(v).Trim(), CultureInfo.InvariantCulture)
        Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
    End Function

    Public Function Fecha(v As Object) As DateTime
        Return TipoSql.AFecha(v)
    End Function

    Public Function Parte(p As Object) As String
        Dim s As String = Txt(p).ToLowerInvariant()
        Select Case s
            Case "year", "yy", "yyyy" : Return "year"
            Case "quarter", "qq", "q" : Return "quarter"
            Case "month", "mm", "m" : Return "month"
            Case "dayofyear", "dy", "y" : Return "dayofyear"
            Case "day", "dd", "d" : Return "day"
            Case "week", "wk", "ww" : Return "week"
            Case "weekday", "dw", "w" : Return "weekday"
            Case "hour", "hh" : Return "hour"
            Case "minute", "mi", "n" : Return "minute"
            Case "second", "ss", "s" : Return "second"
            Case "millisecond", "ms" : Return "millisecond"
        End Select
        Throw New ErrorSql(155, "'" & s & "' is not a recognized datepart option.")
    End Function

    Private ReadOnly estilos As New Dictionary(Of Integer, String) From {
        {1, "MM/dd/yy"}, {101, "MM/dd/yyyy"}, {2, "yy.MM.dd"}, {102, "yyyy.MM.dd"}, {3, "dd/MM/yy"}, {103, "dd/MM/yyyy"},
        {4, "dd.MM.yy"}, {104, "dd.MM.yyyy"}, {5, "dd-MM-yy"}, {105, "dd-MM-yyyy"}, {6, "dd MMM yy"}, {106, "dd MMM yyyy"},
        {7, "MMM dd, yy"}, {107, "MMM dd, yyyy"}, {8, "HH:mm:ss"}, {108, "HH:mm:ss"}, {10, "MM-dd-yy"}, {110, "MM-dd-yyyy"},
        {11, "yy/MM/dd"}, {111, "yyyy/MM/dd"}, {12, "yyMMdd"}, {112, "yyyyMMdd"}, {14, "HH:mm:ss:fff"}, {114, "HH:mm:ss:fff"},
        {20, "yyyy-MM-dd HH:mm:ss"}, {120, "yyyy-MM-dd HH:mm:ss"}, {21, "yyyy-MM-dd HH:mm:ss.fff"}, {121, "yyyy-MM-dd HH:mm:ss.fff"},
        {23, "yyyy-MM-dd"}, {126, "yyyy-MM-ddTHH:mm:ss.fff"}, {127, "yyyy-MM-ddTHH:mm:ss.fff"}, {0, "MMM d yyyy h:mmtt"},
        {100, "MMM d yyyy h:mmtt"}, {9, "MMM d yyyy h:mm:ss:ffftt"}, {109, "MMM d yyyy h:mm:ss:ffftt"}, {13, "dd MMM yyyy HH:mm:ss:fff"},
        {113, "dd MMM yyyy HH:mm:ss:fff"}}

    Private ReadOnly formatoGuardado As New Text.RegularExpressions.Regex("^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}\.\d{3}$")

    ''' <summary>CONVERT(tipo, valor[, estilo]) and CAST(valor AS tipo).</summary>
    Public Function Convertir(tipoTexto As String, valor As Object, estilo As Object, Optional escalaOrigen As Object = Nothing) As Object
        If Nulo(valor) Then Return DBNull.Value
        Dim tp As TipoSql = TipoSql.Parsear(tipoTexto)
        If tp Is Nothing Then Return valor
        ' CAST and CONVERT take 30 characters when the length is left out
        If tp.EsTexto AndAlso Not tipoTexto.Contains("(") Then tp.Longitud = 30
        Dim inv As CultureInfo = CultureInfo.InvariantCulture
        Dim conEstilo As Boolean = Not Nulo(estilo)
        Select Case tp.Base
            Case "char", "varchar", "nchar", "nvarchar"
                Dim s As String
                If TypeOf valor Is String AndAlso conEstilo AndAlso formatoGuardado.IsMatch(CStr(valor)) Then
                    Dim e As Integer = CInt(Num(estilo))
                    Dim f As DateTime = Fecha(valor)
                    s = If(estilos.ContainsKey(e), f.ToString(estilos(e), inv), TipoSql.FormatoFecha(f))
                ElseIf Not Nulo(escalaOrigen) AndAlso (TypeOf valor Is Double OrElse TypeOf valor Is Long) Then
                    s = Num(valor).ToString("F" & CInt(Num(escalaOrigen)), inv)
                ElseIf TypeOf valor Is Double Then
                    s = CDbl(valor).ToString("0.##############", inv)
                Else
                    s = Txt(valor)
                End If
                ' Text is cut to the target length for any source, whereas SQL Server gives '*'
                ' when an int value does not fit, e.g. CAST(12345 AS varchar(3)).
                If tp.Longitud > 0 AndAlso s.Length > tp.Longitud Then s = s.Substring(0, tp.Longitud)
                If (tp.Base = "char" OrElse tp.Base = "nchar") AndAlso tp.Longitud > 0 Then s = s.PadRight(tp.Longitud)
                Return s
            Case "int", "bigint", "smallint", "tinyint"
                If TypeOf valor Is String Then
                    Dim l As Long
                    If Long.TryParse(CStr(valor).Trim(), NumberStyles.Integer, inv, l) Then Return l
                    Throw New ErrorSql(245, "Conversion failed when converting the varchar value '" & CStr(valor) & "' to data type " & tp.Base & ".")
                End If
                ' No range check is made for the target type, so a value too large for tinyint,
                ' smallint or int comes back as a Long, where SQL Server raises an arithmetic
                ' overflow.
                Return CLng(Math.Truncate(Num(valor)))
            Case "decimal", "money"
                Dim d As Double
                If TypeOf valor Is String Then
                    If Not Double.TryParse(CStr(valor).Trim(), NumberStyles.Float, inv, d) Then Throw New ErrorSql(8114, "Error converting data type varchar to numeric.")
                Else
                    d = Num(valor)
                End If
                ' The value goes through Double and is rounded to at most 15 decimals with no
                ' precision check, so digits SQL Server's decimal keeps can be lost and a value
                ' too large for the declared precision raises no overflow.
                Return Math.Round(d, Math.Min(tp.Escala, 15), MidpointRounding.AwayFromZero)
            Case "float", "real"
                If TypeOf valor Is String Then
                    Dim d As Double
                    If Not Double.TryParse(CStr(valor).Trim(), NumberStyles.Float, inv, d) Then Throw New ErrorSql(8114, "Error converting data type varchar to float.")
                    Return d
                End If
                Return Num(valor)
            Case "bit"
                If TypeOf valor Is String Then
                    Dim s As String = CStr(valor).Trim()
                    If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return 1L
                    If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return 0L
                End If
                Return If(Num(valor) <> 0, 1L, 0L)
            Case "datetime", "smalldatetime", "date"
                Dim f As DateTime
                If TypeOf valor Is String Then
                    Dim s As String = CStr(valor).Trim()
                    Dim e As Integer = If(conEstilo, CInt(Num(estilo)), -1)
                    If e >= 0 AndAlso estilos.ContainsKey(e) AndAlso DateTime.TryParseExact(s, estilos(e), inv, DateTimeStyles.AllowWhiteSpaces, f) Then
                    ElseIf Not TipoSql.LeerFecha(s, f) Then
                        Throw New ErrorSql(241, "Conversion failed when converting date and/or time from character string.")
                    End If
                Else
                    f = Fecha(valor)
                End If
                If tp.Base = "date" Then f = f.Date
                ' Seconds are dropped here, whereas SQL Server rounds smalldatetime to the nearest
                ' minute, so 10:05:45 gives 10:05 here and 10:06 there.
                If tp.Base = "smalldatetime" Then f = New DateTime(f.Year, f.Month, f.Day, f.Hour, f.Minute, 0)
                Return TipoSql.FormatoFecha(f)
            Case "uniqueidentifier"
                ' A malformed string throws .NET's FormatException rather than a SQL Server
                ' conversion error.
                Return New Guid(Txt(valor)).ToString().ToUpperInvariant()
            Case "varbinary", "binary"
                If TypeOf valor Is Byte() Then Return valor
                ' Text becomes UTF-8 bytes, whereas SQL Server gives a varchar's code-page bytes
                ' and an nvarchar's UTF-16 bytes.
                Return Encoding.UTF8.GetBytes(Txt(valor))
        End Select
        Return valor
    End Function

    Public Function SumarFecha(parte As String, n As Long, f As DateTime) As DateTime
        Select Case parte
            Case "year" : Return f.AddYears(CInt(n))
            Case "quarter" : Return f.AddMonths(CInt(n * 3))
            Case "month" : Return f.AddMonths(CInt(n))
            Case "dayofyear", "day", "weekday" : Return f.AddDays(n)
            Case "week" : Return f.AddDays(n * 7)
            Case "hour" : Return f.AddHours(n)
            Case "minute" : Return f.AddMinutes(n)
            Case "second" : Return f.AddSeconds(n)
            Case Else : Return f.AddMilliseconds(n)
        End Select
    End Function

    Public Function DiferenciaFechas(parte As String, a As DateTime, b As DateTime) As Long
        Select Case parte
            Case "year" : Return b.Year - a.Year
            Case "quarter" : Return (b.Year - a.Year) * 4 + ((b.Month - 1) \ 3 - (a.Month - 1) \ 3)
            Case "month" : Return (b.Year - a.Year) * 12 + b.Month - a.Month
            Case "dayofyear", "day", "weekday" : Return CLng((b.Date - a.Date).TotalDays)
            Case "week" : Return CLng((b.Date.AddDays(-CInt(b.DayOfWeek)) - a.Date.AddDays(-CInt(a.DayOfWeek))).TotalDays) \ 7
            Case "hour" : Return CLng((Trunc(b, TimeSpan.TicksPerHour) - Trunc(a, TimeSpan.TicksPerHour)).TotalHours)
            Case "minute" : Return CLng((Trunc(b, TimeSpan.TicksPerMinute) - Trunc(a, TimeSpan.TicksPerMinute)).TotalMinutes)
            Case "second" : Return CLng((Trunc(b, TimeSpan.TicksPerSecond) - Trunc(a, TimeSpan.TicksPerSecond)).TotalSeconds)
            Case Else : Return CLng((b - a).TotalMilliseconds)
        End Select
    End Function

    Private Function Trunc(f As DateTime, tics As Long) As DateTime
        Return New DateTime(f.Ticks - f.Ticks Mod tics)
    End Function

    Public Function ParteFecha(parte As String, f As DateTime) As Long
        Select Case parte
            Case "year" : Return f.Year
            Case "quarter" : Return (f.Month - 1) \ 3 + 1
            Case "month" : Return f.Month
            Case "dayofyear" : Return f.DayOfYear
            Case "day" : Return f.Day
            ' Week and weekday follow a fixed Sunday start, matching SQL Server only under its
            ' default DATEFIRST of 7; SET DATEFIRST changes them there but not here.
            Case "week" : Return CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(f, CalendarWeekRule.FirstDay, DayOfWeek.Sunday)
            Case "weekday" : Return CInt(f.DayOfWeek) + 1
            Case "hour" : Return f.Hour
            Case "minute" : Return f.Minute
            Case "second" : Return f.Second
            Case Else : Return f.Millisecond
        End Select
    End Function
End Module

<SqliteFunction(Name:="TSQL", FuncType:=FunctionType.Collation)>
Friend Class ColacionTSql
    Inherits SqliteFunction
    ' SQL_Latin1_General_CP1_CI_AS: case-insensitive, trailing spaces ignored.
    Public Overrides Function Compare(param1 As String, param2 As String) As Integer
        ' Strings compare by character code after case folding, so the order of punctuation and
        ' accented letters is not SQL Server's dictionary order.
        Return String.Compare(If(param1, "").TrimEnd(" "c), If(param2, "").TrimEnd(" "c), StringComparison.OrdinalIgnoreCase)
    End Function
End Class

<SqliteFunction(Name:="tsql_convert", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class FnConvert
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        Return FuncionesTSql.Convertir(Txt(args(0)), args(1), If(args.Length > 2, args(2), Nothing), If(args.Length > 3, args(3), Nothing))
    End Function
End Class

<SqliteFunction(Name:="tsql_len", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnLen
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) Then Return DBNull.Value
        Return CLng(Txt(args(0)).TrimEnd(" "c).Length)
    End Function
End Class

<SqliteFunction(Name:="tsql_datalength", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnDataLength
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) Then Return DBNull.Value
        If TypeOf args(0) Is Byte() Then Return CLng(CType(args(0), Byte()).Length)
        ' Text gives its character count, while SQL Server's DATALENGTH gives bytes, two per
        ' character for nvarchar.
        Return CLng(Txt(args(0)).Length)
    End Function
End Class

<SqliteFunction(Name:="tsql_charindex", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class FnCharIndex
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) OrElse Nulo(args(1)) Then Return DBNull.Value
        Dim inicio As Integer = If(args.Length > 2 AndAlso Not Nulo(args(2)), Math.Max(1, CInt(Num(args(2)))), 1)
        Dim s As String = Txt(args(1))
        If inicio > s.Length Then Return 0L
        ' An empty search string gives the start position here, whereas SQL Server's CHARINDEX
        ' gives 0.
        Return CLng(s.IndexOf(Txt(args(0)), inicio - 1, StringComparison.OrdinalIgnoreCase) + 1)
    End Function
End Class

<SqliteFunction(Name:="tsql_patindex", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnPatIndex
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) OrElse Nulo(args(1)) Then Return DBNull.Value
        ' Stripping every leading and trailing % turns any pattern into a search anywhere in the
        ' text, so 'abc%' and '%abc' also match away from the start or end, unlike SQL Server.
        Dim patron As String = Txt(args(0)).Trim("%"c)
        Dim re As String = Text.RegularExpressions.Regex.Escape(patron).Replace("_", ".").Replace("\[", "[")
        Dim m = Text.RegularExpressions.Regex.Match(Txt(args(1)), re, Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return If(m.Success, CLng(m.Index + 1), 0L)
    End Function
End Class

<SqliteFunction(Name:="tsql_left", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnLeft
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) OrElse Nulo(args(1)) Then Return DBNull.Value
        Dim s As String = Txt(args(0))
        ' A negative length counts as 0 here and in RIGHT, while SQL Server's LEFT and RIGHT raise
        ' an invalid-length error.
        Dim n As Integer = Math.Max(0, CInt(Num(args(1))))
        Return If(n >= s.Length, s, s.Substring(0, n))
    End Function
End Class

<SqliteFunction(Name:="tsql_right", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnRight
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) OrElse Nulo(args(1)) Then Return DBNull.Value
        Dim s As String = Txt(args(0))
        Dim n As Integer = Math.Max(0, CInt(Num(args(1))))
        Return If(n >= s.Length, s, s.Substring(s.Length - n))
    End Function
End Class

<SqliteFunction(Name:="tsql_upper", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnUpper
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) Then Return DBNull.Value
        Return Txt(args(0)).ToUpperInvariant()
    End Function
End Class

<SqliteFunction(Name:="tsql_lower", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnLower
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) Then Return DBNull.Value
        Return Txt(args(0)).ToLowerInvariant()
    End Function
End Class

<SqliteFunction(Name:="tsql_reverse", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnReverse
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) Then Return DBNull.Value
        Dim c As Char() = Txt(args(0)).ToCharArray()
        Array.Reverse(c)
        Return New String(c)
    End Function
End Class

<SqliteFunction(Name:="tsql_replicate", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnReplicate
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) OrElse Nulo(args(1)) Then Return DBNull.Value
        Dim n As Integer = CInt(Num(args(1)))
        If n < 0 Then Return DBNull.Value
        Return String.Concat(Enumerable.Repeat(Txt(args(0)), n))
    End Function
End Class

<SqliteFunction(Name:="tsql_space", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnSpace
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) Then Return DBNull.Value
        ' A negative count gives an empty string here, whereas SQL Server's SPACE returns NULL.
        Return New String(" "c, Math.Max(0, CInt(Num(args(0)))))
    End Function
End Class

<SqliteFunction(Name:="tsql_stuff", Arguments:=4, FuncType:=FunctionType.Scalar)>
Friend Class FnStuff
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) OrElse Nulo(args(1)) OrElse Nulo(args(2)) Then Return DBNull.Value
        Dim s As String = Txt(args(0))
        Dim inicio As Integer = CInt(Num(args(1))) - 1
        Dim largo As Integer = CInt(Num(args(2)))
        If inicio < 0 OrElse inicio >= s.Length Then Return DBNull.Value
        Return s.Substring(0, inicio) & If(Nulo(args(3)), "", Txt(args(3))) & s.Substring(Math.Min(s.Length, inicio + largo))
    End Function
End Class

<SqliteFunction(Name:="tsql_str", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class FnStr
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) Then Return DBNull.Value
        Dim largo As Integer = If(args.Length > 1, CInt(Num(args(1))), 10)
        Dim decimales As Integer = If(args.Length > 2, CInt(Num(args(2))), 0)
        Dim s As String = Math.Round(Num(args(0)), decimales, MidpointRounding.AwayFromZero).ToString("F" & decimales, CultureInfo.InvariantCulture)
        If s.Length > largo Then Return New String("*"c, largo)
        Return s.PadLeft(largo)
    End Function
End Class

<SqliteFunction(Name:="tsql_isnumeric", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnIsNumeric
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) Then Return 0L
        If Not TypeOf args(0) Is String Then Return 1L
        Dim d As Double
        ' Only strings .NET parses as Double count; SQL Server's ISNUMERIC also gives 1 for
        ' strings such as '$' or '-', and the invariant currency symbol is not '$'.
        Return If(Double.TryParse(CStr(args(0)).Trim(), NumberStyles.Float Or NumberStyles.AllowThousands Or NumberStyles.AllowCurrencySymbol, CultureInfo.InvariantCulture, d), 1L, 0L)
    End Function
End Class

<SqliteFunction(Name:="tsql_newid", Arguments:=0, FuncType:=FunctionType.Scalar)>
Friend Class FnNewId
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        Return Guid.NewGuid().ToString().ToUpperInvariant()
    End Function
End Class

<SqliteFunction(Name:="tsql_concat", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class FnConcat
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        Dim sb As New StringBuilder()
        For Each a In args
            If Not Nulo(a) Then sb.Append(Txt(a))
        Next
        Return sb.ToString()
    End Function
End Class

<SqliteFunction(Name:="tsql_year", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnYear
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) Then Return DBNull.Value
        Return CLng(Fecha(args(0)).Year)
    End Function
End Class

<SqliteFunction(Name:="tsql_month", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnMonth
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) Then Return DBNull.Value
        Return CLng(Fecha(args(0)).Month)
    End Function
End Class

<SqliteFunction(Name:="tsql_day", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnDay
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) Then Return DBNull.Value
        Return CLng(Fecha(args(0)).Day)
    End Function
End Class

<SqliteFunction(Name:="tsql_eomonth", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnEoMonth
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) Then Return DBNull.Value
        Dim f As DateTime = Fecha(args(0)).Date
        Return TipoSql.FormatoFecha(New DateTime(f.Year, f.Month, 1).AddMonths(1).AddDays(-1))
    End Function
End Class

<SqliteFunction(Name:="tsql_dateadd", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class FnDateAdd
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(1)) OrElse Nulo(args(2)) Then Return DBNull.Value
        Return TipoSql.FormatoFecha(SumarFecha(Parte(args(0)), CLng(Math.Truncate(Num(args(1)))), Fecha(args(2))))
    End Function
End Class

<SqliteFunction(Name:="tsql_datediff", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class FnDateDiff
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(1)) OrElse Nulo(args(2)) Then Return DBNull.Value
        Return DiferenciaFechas(Parte(args(0)), Fecha(args(1)), Fecha(args(2)))
    End Function
End Class

<SqliteFunction(Name:="tsql_datepart", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnDatePart
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(1)) Then Return DBNull.Value
        Return ParteFecha(Parte(args(0)), Fecha(args(1)))
    End Function
End Class

<SqliteFunction(Name:="tsql_datename", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnDateName
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(1)) Then Return DBNull.Value
        Dim p As String = Parte(args(0))
        Dim f As DateTime = Fecha(args(1))
        If p = "month" Then Return f.ToString("MMMM", CultureInfo.InvariantCulture)
        If p = "weekday" Then Return f.DayOfWeek.ToString()
        Return ParteFecha(p, f).ToString()
    End Function
End Class

<SqliteFunction(Name:="tsql_format", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class FnFormat
    Inherits SqliteFunction
    ''' <summary>
    ''' Any culture argument is ignored and the invariant culture used, and a string is read as a
    ''' date, whereas SQL Server's FORMAT rejects a varchar argument.
    ''' </summary>
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) Then Return DBNull.Value
        Dim formato As String = Txt(args(1))
        If TypeOf args(0) Is String Then
            Dim f As DateTime
            If TipoSql.LeerFecha(CStr(args(0)), f) Then Return f.ToString(formato, CultureInfo.InvariantCulture)
            Return args(0)
        End If
        Return Num(args(0)).ToString(formato, CultureInfo.InvariantCulture)
    End Function
End Class

<SqliteFunction(Name:="tsql_round", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class FnRound
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) Then Return DBNull.Value
        Dim n As Integer = If(args.Length > 1 AndAlso Not Nulo(args(1)), CInt(Num(args(1))), 0)
        Dim truncar As Boolean = args.Length > 2 AndAlso Not Nulo(args(2)) AndAlso Num(args(2)) <> 0
        Dim v As Double = Num(args(0))
        Dim factor As Double = Math.Pow(10, n)
        Dim r As Double = If(truncar, Math.Truncate(v * factor) / factor, If(n >= 0, Math.Round(v, Math.Min(n, 15), MidpointRounding.AwayFromZero), Math.Round(v * factor, MidpointRounding.AwayFromZero) / factor))
        If TypeOf args(0) Is Long Then Return CLng(r)
        Return r
    End Function
End Class

<SqliteFunction(Name:="tsql_ceiling", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnCeiling
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) Then Return DBNull.Value
        ' The result is always a Double; SQL Server's CEILING, FLOOR and POWER keep the type of
        ' the first argument, so POWER(2, 0.5) gives 1 there.
        Return Math.Ceiling(Num(args(0)))
    End Function
End Class

<SqliteFunction(Name:="tsql_floor", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnFloor
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) Then Return DBNull.Value
        Return Math.Floor(Num(args(0)))
    End Function
End Class

<SqliteFunction(Name:="tsql_power", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnPower
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) OrElse Nulo(args(1)) Then Return DBNull.Value
        Return Math.Pow(Num(args(0)), Num(args(1)))
    End Function
End Class

<SqliteFunction(Name:="tsql_square", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnSquare
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) Then Return DBNull.Value
        Return Num(args(0)) * Num(args(0))
    End Function
End Class

<SqliteFunction(Name:="tsql_sqrt", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnSqrt
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) Then Return DBNull.Value
        Return Math.Sqrt(Num(args(0)))
    End Function
End Class

<SqliteFunction(Name:="tsql_objname", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnObjName
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) Then Return DBNull.Value
        Dim partes As String() = Txt(args(0)).Split("."c)
        Return partes(partes.Length - 1).Trim().Trim("["c, "]"c)
    End Function
End Class

<SqliteFunction(Name:="tsql_col_length", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnColLength
    Inherits SqliteFunction
    ' The bytes COL_LENGTH gives for a declared type.
    Public Overrides Function Invoke(args As Object()) As Object
        ' Takes one declared type text, whereas SQL Server's COL_LENGTH takes a table name and a
        ' column name.
        Dim t As TipoSql = TipoSql.Parsear(Txt(args(0)))
        If t Is Nothing Then Return DBNull.Value
        Return CLng(t.Bytes())
    End Function
End Class

<SqliteFunction(Name:="tsql_db_id", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnDbId
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) Then Return DBNull.Value
        ' The id is computed from the name's hash rather than assigned, so two names can share an
        ' id.
        Return If(Catalogo.Existe(Txt(args(0))), CObj(CLng(Math.Abs(Txt(args(0)).ToLowerInvariant().GetHashCode() Mod 30000) + 5)), DBNull.Value)
    End Function
End Class

' dbo.FormatNum(number, mask) of the product's databases, which the library's queries call to
' print document numbers, as the library's upgrade defines it: RIGHT(mask + number, LEN(mask)),
' e.g. (42, '000000') gives '000042' and (12345, '000') gives '345'.
<SqliteFunction(Name:="formatnum", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnFormatNum
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If Nulo(args(0)) OrElse Nulo(args(1)) Then Return DBNull.Value
        Dim mascara As String = Txt(args(1))
        Dim s As String = mascara & CLng(Math.Truncate(Num(args(0)))).ToString(CultureInfo.InvariantCulture)
        Return s.Substring(Math.Max(0, s.Length - mascara.TrimEnd(" "c).Length))
    End Function
End Class
