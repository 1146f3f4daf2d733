' Stand-in for SQL Server: the SQL Server column types the stand-in reports, read from the
' declared type text kept in the SQLite schema, and the conversion of stored values to them.
Imports System.Numerics

''' <summary>A SQL Server data type: base name, length (-1 = MAX), precision and scale.</summary>
Friend Class TipoSql
    Public Base As String
    Public Longitud As Integer
    Public Precision As Integer
    Public Escala As Integer

    Public Sub New(base As String, Optional longitud As Integer = 0, Optional precision As Integer = 0, Optional escala As Integer = 0)
        Me.Base = base
        Me.Longitud = longitud
        Me.Precision = precision
        Me.Escala = escala
    End Sub

    Public ReadOnly Property EsTexto As Boolean
        Get
            Return Base = "char" OrElse Base = "varchar" OrElse Base = "nchar" OrElse Base = "nvarchar"
        End Get
    End Property

    Public ReadOnly Property EsDecimal As Boolean
        Get
            Return Base = "decimal" OrElse Base = "money"
        End Get
    End Property

    Public ReadOnly Property EsEntero As Boolean
        Get
            Return Base = "int" OrElse Base = "bigint" OrElse Base = "smallint" OrElse Base = "tinyint" OrElse Base = "bit"
        End Get
    End Property

    Public ReadOnly Property EsFecha As Boolean
        Get
            Return Base = "datetime" OrElse Base = "smalldatetime" OrElse Base = "date"
        End Get
    End Property

    ''' <summary>Bytes a value of the type takes (-1 for MAX), as the TDS type info announces them
    ''' and COL_LENGTH reports them.</summary>
    Public Function Bytes() As Integer
        Select Case Base
            Case "char", "varchar", "binary", "varbinary" : Return Longitud
            Case "nchar", "nvarchar" : Return If(Longitud < 0, -1, Longitud * 2)
            Case "decimal" : Return If(Precision <= 9, 5, If(Precision <= 19, 9, If(Precision <= 28, 13, 17)))
            Case "bigint", "money", "float", "datetime" : Return 8
            Case "int", "real", "smalldatetime" : Return 4
            Case "date" : Return 3
            Case "smallint" : Return 2
            Case "uniqueidentifier" : Return 16
            Case Else : Return 1
        End Select
    End Function

    ''' <summary>Declared type text written into the SQLite schema (MAX is kept as -1).</summary>
    Public Function TextoDeclarado() As String
        Select Case Base
            Case "char", "varchar", "nchar", "nvarchar", "binary", "varbinary"
                Return Base.ToUpperInvariant() & "(" & Longitud & ")"
            Case "decimal"
                Return "DECIMAL(" & Precision & "," & Escala & ")"
            Case Else
                Return Base.ToUpperInvariant()
        End Select
    End Function

    ''' <summary>Reads a T-SQL type name such as "varchar(MAX)", "[decimal](12, 2)" or "INTEGER".
    ''' Returns Nothing for names it does not know.</summary>
    Public Shared Function Parsear(texto As String) As TipoSql
        If String.IsNullOrWhiteSpace(texto) Then Return Nothing
        Dim t As String = texto.Replace("[", "").Replace("]", "").Trim().ToLowerInvariant()
        If t.StartsWith("dbo.") Then t = t.Substring(4)
        Dim args As New List(Of String)
        Dim p As Integer = t.IndexOf("("c)
        If p >= 0 Then
            Dim q As Integer = t.IndexOf(")"c, p)
            If q < 0 Then q = t.Length
            For Each a In t.Substring(p + 1, q - p - 1).Split(","c)
                args.Add(a.Trim())
            Next
            t = t.Substring(0, p).Trim()
        End If
        Dim n1 As Integer = ArgNum(args, 0, -2)
        Dim n2 As Integer = ArgNum(args, 1, 0)
        Select Case t
            Case "int", "integer" : Return New TipoSql("int")
            Case "bigint" : Return New TipoSql("bigint")
            Case "smallint" : Return New TipoSql("smallint")
            Case "tinyint" : Return New TipoSql("tinyint")
            Case "bit", "boolean" : Return New TipoSql("bit")
            Case "decimal", "numeric", "dec"
                Return New TipoSql("decimal", 0, If(n1 > 0, n1, 18), If(n1 > 0, n2, 0))
            Case "money" : Return New TipoSql("money", 0, 19, 4)
            ' smallmoney is kept as money with precision 10, so Bytes reports 8 for it, unlike SQL
            ' Server, where smallmoney is a type of its own taking 4 bytes.
            Case "smallmoney" : Return New TipoSql("money", 0, 10, 4)
            Case "float", "double", "double precision" : Return New TipoSql("float")
            Case "real" : Return New TipoSql("real")
            ' datetime2 and datetimeoffset are read as datetime here, so they lose their extra
            ' fractional digits and their offset, unlike SQL Server, which keeps both as types of
            ' their own.
            Case "datetime", "datetime2", "datetimeoffset", "timestamp without time zone" : Return New TipoSql("datetime")
            Case "smalldatetime" : Return New TipoSql("smalldatetime")
            Case "date" : Return New TipoSql("date")
            Case "char", "character" : Return New TipoSql("char", If(n1 = -2, 1, n1))
            Case "varchar", "character varying" : Return New TipoSql("varchar", If(n1 = -2, 1, n1))
            Case "nchar" : Return New TipoSql("nchar", If(n1 = -2, 1, n1))
            Case "nvarchar" : Return New TipoSql("nvarchar", If(n1 = -2, 1, n1))
            Case "sysname" : Return New TipoSql("nvarchar", 128)
            ' xml is read as varchar(MAX) here, unlike SQL Server, which has a separate xml type.
            Case "text", "clob", "xml" : Return New TipoSql("varchar", -1)
            Case "ntext" : Return New TipoSql("nvarchar", -1)
            ' time becomes varchar(16) here, so its values reach the client as text, unlike SQL
            ' Server, which reports a time column.
            Case "time" : Return New TipoSql("varchar", 16)
            Case "binary" : Return New TipoSql("binary", If(n1 = -2, 1, n1))
            Case "varbinary" : Return New TipoSql("varbinary", If(n1 = -2, 1, n1))
            Case "image", "blob" : Return New TipoSql("varbinary", -1)
            Case "rowversion" : Return New TipoSql("binary", 8)
            Case "uniqueidentifier" : Return New TipoSql("uniqueidentifier")
        End Select
        Return Nothing
    End Function

    Private Shared Function ArgNum(args As List(Of String), i As Integer, defecto As Integer) As Integer
        If i >= args.Count Then Return defecto
        If args(i) = "max" Then Return -1
        Dim n As Integer
        If Integer.TryParse(args(i), n) Then Return n
        Return defecto
    End Function

    ''' <summary>Converts a value read from SQLite (or computed) to the .NET type SqlClient gives for
    ''' this SQL Server type. Throws when it cannot, as SQL Server would fail the conversion.</summary>
    Public Function Convertir(valor As Object) As Object
        If valor Is Nothing OrElse TypeOf valor Is DBNull Then Return DBNull.Value
        Dim inv As CultureInfo = CultureInfo.InvariantCulture
        Select Case Base
            Case "int" : Return Convert.ToInt32(ANumero(valor), inv)
            Case "bigint" : Return Convert.ToInt64(ANumero(valor), inv)
            Case "smallint" : Return Convert.ToInt16(ANumero(valor), inv)
            Case "tinyint" : Return Convert.ToByte(ANumero(valor), inv)
            Case "bit"
                If TypeOf valor Is Boolean Then Return valor
                If TypeOf valor Is String Then
                    Dim s As String = CStr(valor).Trim()
                    If String.Equals(s, "true", StringComparison.OrdinalIgnoreCase) Then Return True
                    If String.Equals(s, "false", StringComparison.OrdinalIgnoreCase) Then Return False
                End If
                Return Convert.ToDecimal(ANumero(valor), inv) <> 0D
            Case "decimal", "money"
                Dim d As Decimal = Convert.ToDecimal(ANumero(valor), inv)
                Return Decimal.Round(d, Escala, MidpointRounding.AwayFromZero)
            Case "float" : Return Convert.ToDouble(ANumero(valor), inv)
            Case "real" : Return Convert.ToSingle(ANumero(valor), inv)
            Case "datetime", "smalldatetime" : Return AFecha(valor)
            Case "date" : Return AFecha(valor).Date
            Case "char", "nchar"
                Dim s As String = ATexto(valor)
                If Longitud > 0 AndAlso s.Length < Longitud Then s = s.PadRight(Longitud)
                Return s
            Case "varchar", "nvarchar" : Return ATexto(valor)
            Case "binary", "varbinary"
                If TypeOf valor Is Byte() Then Return valor
                ' Text becomes its UTF-8 bytes here. SQL Server converts varchar by its code page
                ' and nvarchar as UTF-16, so non-ASCII text gives different bytes.
                Return Encoding.UTF8.GetBytes(ATexto(valor))
            Case "uniqueidentifier"
                If TypeOf valor Is Guid Then Return valor
                If TypeOf valor Is Byte() AndAlso CType(valor, Byte()).Length = 16 Then Return New Guid(CType(valor, Byte()))
                Return New Guid(ATexto(valor))
        End Select
        Return valor
    End Function

    Private Shared Function ANumero(valor As Object) As Object
        If TypeOf valor Is Boolean Then Return If(CBool(valor), 1, 0)
        If TypeOf valor Is String Then
            Dim s As String = CStr(valor).Trim()
            If s = "" Then Return 0
            Dim d As Decimal
            If Decimal.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            Dim f As Double
            If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, f) Then Return f
            Throw New ErrorSql(245, "Conversion failed when converting the varchar value '" & s & "' to a numeric data type.")
        End If
        If TypeOf valor Is DateTime Then Return CType(valor, DateTime).ToOADate() - 2
        Return valor
    End Function

    Public Shared Function ATexto(valor As Object) As String
        If TypeOf valor Is String Then Return CStr(valor)
        If TypeOf valor Is DateTime Then Return FormatoFecha(CType(valor, DateTime))
        If TypeOf valor Is Double Then Return CType(valor, Double).ToString("R", CultureInfo.InvariantCulture)
        If TypeOf valor Is Byte() Then Return Encoding.UTF8.GetString(CType(valor, Byte()))
        If TypeOf valor Is Boolean Then Return If(CBool(valor), "1", "0")
        If TypeOf valor Is Guid Then Return valor.ToString().ToUpperInvariant()
        Return Convert.ToString(valor, CultureInfo.InvariantCulture)
    End Function

    Public Shared Function AFecha(valor As Object) As DateTime
        If TypeOf valor Is DateTime Then Return CType(valor, DateTime)
        If TypeOf valor Is String Then
            Dim f As DateTime
            If LeerFecha(CStr(valor), f) Then Return f
            Throw New ErrorSql(241, "Conversion failed when converting date and/or time from character string.")
        End If
        If TypeOf valor Is Double OrElse TypeOf valor Is Long OrElse TypeOf valor Is Integer OrElse TypeOf valor Is Decimal Then
            ' SQL Server counts numbers as days since 1900-01-01.
            Return New DateTime(1900, 1, 1).AddDays(Convert.ToDouble(valor, CultureInfo.InvariantCulture))
        End If
        Return Convert.ToDateTime(valor, CultureInfo.InvariantCulture)
    End Function

    ' Text with the month first, as SQL Server's default language (us_english, DATEFORMAT mdy) reads it.
    Private Shared ReadOnly formatosFecha As String() = {
        "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd", "yyyyMMdd",
        "yyyyMMdd HH:mm:ss.FFFFFFF", "yyyyMMdd HH:mm:ss:FFF", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm", "M/d/yyyy H:mm:ss", "M/d/yyyy h:mm:ss tt", "M/d/yyyy h:mm tt",
        "yyyy-MM-dd HH:mm", "yyyy/MM/dd", "yyyy/MM/dd HH:mm:ss.FFFFFFF", "M/d/yyyy", "M/d/yyyy H:mm:ss.FFFFFFF", "M/d/yyyy H:mm",
        "M-d-yyyy", "M.d.yyyy", "yyyy-MM-ddTHH:mm:ss.FFFFFFFK", "yyyy-MM-dd HH:mm:ss.FFFFFFFK"}

    Public Shared Function LeerFecha(texto As String, ByRef f As DateTime) As Boolean
        Return DateTime.TryParseExact(texto.Trim(), formatosFecha, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, f)
    End Function

    ''' <summary>How dates are stored in SQLite: sortable text.</summary>
    Public Shared Function FormatoFecha(f As DateTime) As String
        Return f.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The SQL Server type SqlClient would see for a plain .NET value.</summary>
    Public Shared Function DeValor(valor As Object) As TipoSql
        If TypeOf valor Is Integer Then Return New TipoSql("int")
        If TypeOf valor Is Long Then
            Dim l As Long = CLng(valor)
            Return If(l >= Integer.MinValue AndAlso l <= Integer.MaxValue, New TipoSql("int"), New TipoSql("bigint"))
        End If
        If TypeOf valor Is Short Then Return New TipoSql("smallint")
        If TypeOf valor Is Byte Then Return New TipoSql("tinyint")
        If TypeOf valor Is Boolean Then Return New TipoSql("bit")
        If TypeOf valor Is Decimal Then Return New TipoSql("decimal", 0, 38, Math.Min(EscalaDe(CDec(valor)), 10))
        If TypeOf valor Is Double Then Return New TipoSql("float")
        If TypeOf valor Is Single Then Return New TipoSql("real")
        If TypeOf valor Is DateTime Then Return New TipoSql("datetime")
        If TypeOf valor Is Guid Then Return New TipoSql("uniqueidentifier")
        If TypeOf valor Is Byte() Then Return New TipoSql("varbinary", -1)
        Return New TipoSql("nvarchar", 4000)
    End Function

    Public Shared Function EscalaDe(d As Decimal) As Integer
        Return (Decimal.GetBits(d)(3) >> 16) And &HFF
    End Function

    ''' <summary>Unscaled integer of a decimal at the given scale (for the TDS decimal format).</summary>
    Public Shared Function SinEscala(d As Decimal, escala As Integer) As BigInteger
        Dim s As String = Decimal.Round(d, escala, MidpointRounding.AwayFromZero).ToString("F" & escala, CultureInfo.InvariantCulture)
        s = s.Replace(".", "").Replace("-", "")
        Return BigInteger.Parse(s, CultureInfo.InvariantCulture)
    End Function
End Class

''' <summary>A failure reported to the client as an ERROR token (SqlException on its side).</summary>
Friend Class ErrorSql
    Inherits Exception
    Public ReadOnly Numero As Integer
    Public ReadOnly Clase As Byte

    Public Sub New(numero As Integer, mensaje As String, Optional clase As Byte = 16)
        MyBase.New(mensaje)
        Me.Numero = numero
        Me.Clase = clase
    End Sub
End Class

''' <summary>Column of a result set.</summary>
Friend Class ColumnaSql
    Public Nombre As String
    Public Tipo As TipoSql

    Public Sub New(nombre As String, tipo As TipoSql)
        Me.Nombre = nombre
        Me.Tipo = tipo
    End Sub
End Class

''' <summary>Outcome of one statement: a result set (Columnas not Nothing) and/or a row count.</summary>
Friend Class Resultado
    Public Columnas As List(Of ColumnaSql)
    Public Filas As New List(Of Object())
    Public Conteo As Long = -1
    Public Comando As UShort
End Class
