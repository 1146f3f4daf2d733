' Stand-in for SQL Server: reads an RPC request (procedure name or id, then the parameters with
' their TDS type info and values) as SqlClient sends it for parameterised commands, and the
' rows of a bulk-load message (SqlBulkCopy).

Friend Class ParametroRpc
    Public Nombre As String
    Public Salida As Boolean
    Public Tipo As TipoSql
    Public Valor As Object
End Class

Friend Class LlamadaRpc
    Public Procedimiento As String
    Public Parametros As New List(Of ParametroRpc)
End Class

Friend Class LectorRpc
    Private ReadOnly d As Byte()
    Private p As Integer

    Public Sub New(datos As Byte(), inicio As Integer)
        d = datos
        p = inicio
    End Sub

    Private Function U8() As Integer
        p += 1
        Return d(p - 1)
    End Function
    Private Function U16() As Integer
        p += 2
        Return BitConverter.ToUInt16(d, p - 2)
    End Function
    Private Function I32() As Integer
        p += 4
        Return BitConverter.ToInt32(d, p - 4)
    End Function
    Private Function Bytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Buffer.BlockCopy(d, p, b, 0, n)
        p += n
        Return b
    End Function
    Private Function Ucs2(caracteres As Integer) As String
        Dim s As String = Encoding.Unicode.GetString(d, p, caracteres * 2)
        p += caracteres * 2
        Return s
    End Function

    Public Function Leer() As LlamadaRpc
        Dim ll As New LlamadaRpc()
        Dim largo As Integer = U16()
        If largo = &HFFFF Then
            Dim id As Integer = U16()
            Select Case id
                Case 10 : ll.Procedimiento = "sp_executesql"
                Case 11 : ll.Procedimiento = "sp_prepare"
                Case 12 : ll.Procedimiento = "sp_execute"
                Case 13 : ll.Procedimiento = "sp_prepexec"
                Case 15 : ll.Procedimiento = "sp_unprepare"
                Case Else : ll.Procedimiento = "#" & id
            End Select
        Else
            ll.Procedimiento = Ucs2(largo)
        End If
        ' The option flags are read and dropped, so a request with recompile or no-metadata
        ' options is handled like a plain one, while SQL Server honours those bits.
        U16() ' option flags
        While p < d.Length
            If d(p) = &H80 OrElse d(p) = &HFF Then Exit While ' next RPC of a batch: not used by these clients
            Dim par As New ParametroRpc()
            par.Nombre = Ucs2(U8())
            Dim estado As Integer = U8()
            ' Only the by-reference bit of the status byte is kept; the default-value bit is
            ' ignored, while SQL Server then uses the parameter's default in the procedure.
            par.Salida = (estado And 1) <> 0
            LeerTipoYValor(par)
            ll.Parametros.Add(par)
        End While
        Return ll
    End Function

    Private Sub LeerTipoYValor(par As ParametroRpc)
        Dim t As TipoTds = LeerTipo(par.Nombre)
        par.Tipo = t.Tipo
        par.Valor = LeerValor(t)
    End Sub

    ''' <summary>A bulk-load message (SqlBulkCopy, after INSERT BULK): COLMETADATA, then ROW
    ''' tokens up to DONE. Returns the column names and fills filas.</summary>
    Public Function LeerCarga(filas As List(Of Object())) As List(Of String)
        Dim nombres As New List(Of String)
        Dim tipos As New List(Of TipoTds)
        If U8() <> &H81 Then Throw New ErrorSql(4804, "The bulk load data has no column metadata.")
        Dim n As Integer = U16()
        For i As Integer = 1 To n
            I32() ' user type
            U16() ' flags
            Dim t As TipoTds = LeerTipo("")
            If t.Codigo = &H23 OrElse t.Codigo = &H63 OrElse t.Codigo = &H22 Then Ucs2(U16()) ' table name
            tipos.Add(t)
            nombres.Add(Ucs2(U8()))
        Next
        While p < d.Length AndAlso d(p) = &HD1
            p += 1
            filas.Add(tipos.Select(Function(t) LeerValor(t)).ToArray())
        End While
        Return nombres
    End Function

    Private Class TipoTds
        Public Codigo As Integer
        Public Largo As Integer
        Public Escala As Integer
        Public Tipo As TipoSql
    End Class

    ''' <summary>TYPE_INFO of a parameter or column.</summary>
    Private Function LeerTipo(nombre As String) As TipoTds
        Dim t As New TipoTds With {.Codigo = U8()}
        Select Case t.Codigo
            ' fixed-length types
            Case &H1F : t.Tipo = New TipoSql("int")
            Case &H30 : t.Tipo = New TipoSql("tinyint")
            Case &H32 : t.Tipo = New TipoSql("bit")
            Case &H34 : t.Tipo = New TipoSql("smallint")
            Case &H38 : t.Tipo = New TipoSql("int")
            Case &H7F : t.Tipo = New TipoSql("bigint")
            Case &H3B : t.Tipo = New TipoSql("real")
            Case &H3E : t.Tipo = New TipoSql("float")
            Case &H3C : t.Tipo = New TipoSql("money", 0, 19, 4)
            ' Smallmoney is reported as money with precision 10 and scale 4, while SQL Server
            ' keeps it as its own smallmoney type.
            Case &H7A : t.Tipo = New TipoSql("money", 0, 10, 4)
            Case &H3D : t.Tipo = New TipoSql("datetime")
            Case &H3A : t.Tipo = New TipoSql("smalldatetime")
            ' byte-length types
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                t.Largo = U8()
                Select Case t.Codigo
                    Case &H26 : t.Tipo = New TipoSql(If(t.Largo = 1, "tinyint", If(t.Largo = 2, "smallint", If(t.Largo = 8, "bigint", "int"))))
                    Case &H68 : t.Tipo = New TipoSql("bit")
                    Case &H6D : t.Tipo = New TipoSql(If(t.Largo = 4, "real", "float"))
                    Case &H6E : t.Tipo = New TipoSql("money", 0, 19, 4)
                    Case &H6F : t.Tipo = New TipoSql(If(t.Largo = 4, "smalldatetime", "datetime"))
                    Case Else : t.Tipo = New TipoSql("uniqueidentifier")
                End Select
            Case &H6A, &H6C ' decimal / numeric
                t.Largo = U8()
                Dim precision As Integer = U8()
                t.Escala = U8()
                t.Tipo = New TipoSql("decimal", 0, precision, t.Escala)
            Case &H28 ' date
                t.Tipo = New TipoSql("date")
            Case &H29, &H2A, &H2B ' time, datetime2, datetimeoffset
                t.Escala = U8()
                ' Here time becomes varchar(16), and both datetime2 and datetimeoffset become
                ' datetime, while SQL Server keeps each as its own type with its fractional scale.
                t.Tipo = If(t.Codigo = &H29, New TipoSql("varchar", 16), New TipoSql("datetime"))
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD ' varchar, char, nvarchar, nchar, varbinary, binary
                t.Largo = U16()
                Dim unicode As Boolean = (t.Codigo = &HE7 OrElse t.Codigo = &HEF)
                Dim binario As Boolean = (t.Codigo = &HA5 OrElse t.Codigo = &HAD)
                If Not binario Then p += 5 ' collation
                Dim nombreTipo As String = If(binario, "varbinary", If(unicode, "nvarchar", "varchar"))
                t.Tipo = New TipoSql(nombreTipo, If(t.Largo = &HFFFF, -1, If(unicode, t.Largo \ 2, t.Largo)))
            Case &H23, &H63, &H22 ' text, ntext, image
                t.Largo = I32()
                If t.Codigo <> &H22 Then p += 5
                t.Tipo = New TipoSql(If(t.Codigo = &H22, "varbinary", If(t.Codigo = &H63, "nvarchar", "varchar")), -1)
            Case Else
                ' Types outside this list, such as xml, sql_variant or table-valued parameters,
                ' are refused here, while SQL Server accepts them.
                Throw New ErrorSql(8016, "The incoming RPC parameter " & nombre & " has a type (" & t.Codigo & ") this server does not support.")
        End Select
        Return t
    End Function

    ''' <summary>One value in the format of its TYPE_INFO.</summary>
    Private Function LeerValor(t As TipoTds) As Object
        Dim enc As Encoding = EscritorTds.Cp1252
        Select Case t.Codigo
            Case &H1F : Return DBNull.Value
            Case &H30 : Return CByte(U8())
            Case &H32 : Return U8() <> 0
            Case &H34 : Return BitConverter.ToInt16(Bytes(2), 0)
            Case &H38 : Return I32()
            Case &H7F : Return BitConverter.ToInt64(Bytes(8), 0)
            Case &H3B : Return BitConverter.ToSingle(Bytes(4), 0)
            Case &H3E : Return BitConverter.ToDouble(Bytes(8), 0)
            Case &H3C : Return Dinero(8)
            Case &H7A : Return Dinero(4)
            Case &H3D : Return FechaHora(8)
            Case &H3A : Return FechaHora(4)
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                Dim n As Integer = U8()
                If n = 0 Then Return DBNull.Value
                Select Case t.Codigo
                    Case &H26
                        Select Case n
                            Case 1 : Return CByte(U8())
                            Case 2 : Return BitConverter.ToInt16(Bytes(2), 0)
                            Case 4 : Return I32()
                            Case Else : Return BitConverter.ToInt64(Bytes(8), 0)
                        End Select
                    Case &H68 : Return U8() <> 0
                    Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(Bytes(4), 0)), BitConverter.ToDouble(Bytes(8), 0))
                    Case &H6E : Return Dinero(n)
                    Case &H6F : Return FechaHora(n)
                    Case Else : Return New Guid(Bytes(16))
                End Select
            Case &H6A, &H6C
                Dim n As Integer = U8()
                If n = 0 Then Return DBNull.Value
                ' SqlClient always sends the sign and four 32-bit words, even where the length it
                ' gives first (that of the column in a bulk load) is shorter.
                Dim signo As Integer = U8()
                Dim mag As Byte() = Bytes(16)
                Dim entero As New Numerics.BigInteger(mag.Concat(New Byte() {0}).ToArray())
                Dim v As Decimal = CDec(entero.ToString()) / CDec(Math.Pow(10, t.Escala))
                Return If(signo = 0, -v, v)
            Case &H28
                If U8() = 0 Then Return DBNull.Value
                Return DateTime.MinValue.AddDays(Dias3())
            Case &H29, &H2A, &H2B
                If U8() = 0 Then Return DBNull.Value
                Dim largoHora As Integer = If(t.Escala <= 2, 3, If(t.Escala <= 4, 4, 5))
                Dim hb As Byte() = Bytes(largoHora).Concat(New Byte(7 - largoHora) {}).ToArray()
                Dim unidades As Long = BitConverter.ToInt64(hb, 0)
                Dim hora As TimeSpan = TimeSpan.FromTicks(CLng(unidades * Math.Pow(10, 7 - t.Escala)))
                If t.Codigo = &H29 Then Return hora.ToString()
                Dim f As DateTime = DateTime.MinValue.AddDays(Dias3()).Add(hora)
                If t.Codigo = &H2B Then
                    Dim minutos As Integer = BitConverter.ToInt16(Bytes(2), 0)
                    ' The offset is added to the time and then dropped, so the value returned
                    ' carries no offset, unlike SQL Server, which keeps the offset with a
                    ' datetimeoffset.
                    f = f.AddMinutes(minutos)
                End If
                Return f
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD
                Dim datos As Byte()
                If t.Largo = &HFFFF Then
                    datos = Plp()
                Else
                    Dim n As Integer = U16()
                    datos = If(n = &HFFFF, Nothing, Bytes(n))
                End If
                If datos Is Nothing Then Return DBNull.Value
                If t.Codigo = &HA5 OrElse t.Codigo = &HAD Then Return datos
                ' Non-Unicode text is decoded with one fixed code page whatever collation came
                ' with the type, while SQL Server uses the code page of that collation.
                Return If(t.Codigo = &HE7 OrElse t.Codigo = &HEF, Encoding.Unicode.GetString(datos), enc.GetString(datos))
            Case Else ' text, ntext, image
                Dim n As Integer = I32()
                If n = -1 Then Return DBNull.Value
                Dim datos As Byte() = Bytes(n)
                Return If(t.Codigo = &H22, CObj(datos), If(t.Codigo = &H63, Encoding.Unicode.GetString(datos), enc.GetString(datos)))
        End Select
    End Function

    Private Function Plp() As Byte()
        Dim total As Long = BitConverter.ToInt64(Bytes(8), 0)
        If total = -1 Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim trozo As Integer = I32()
            If trozo = 0 Then Exit Do
            ms.Write(d, p, trozo)
            p += trozo
        Loop
        Return ms.ToArray()
    End Function

    Private Function Dias3() As Integer
        Dim b As Byte() = Bytes(3)
        Return b(0) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 16)
    End Function

    Private Function Dinero(n As Integer) As Decimal
        If n = 4 Then Return I32() / 10000D
        Dim alto As Long = I32()
        Dim bajo As Long = CLng(CUInt(BitConverter.ToUInt32(Bytes(4), 0)))
        Return ((alto << 32) Or bajo) / 10000D
    End Function

    Private Function FechaHora(n As Integer) As DateTime
        Dim baseF As New DateTime(1900, 1, 1)
        If n = 4 Then
            Dim dias As Integer = U16()
            Dim minutos As Integer = U16()
            Return baseF.AddDays(dias).AddMinutes(minutos)
        End If
        Dim dd As Integer = I32()
        Dim tics As UInteger = BitConverter.ToUInt32(Bytes(4), 0)
        Return baseF.AddDays(dd).AddTicks(CLng(Math.Round(tics * TimeSpan.TicksPerSecond / 300.0R)))
    End Function
End Class
