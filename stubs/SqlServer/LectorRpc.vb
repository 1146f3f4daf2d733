' Stand-in for SQL Server: reads an RPC request (procedure name or id, then the parameters with
' their TDS type info and values) as SqlClient sends it for parameterised commands.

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
        U16() ' option flags
        While p < d.Length
            If d(p) = &H80 OrElse d(p) = &HFF Then Exit While ' next RPC of a batch: not used by these clients
            Dim par As New ParametroRpc()
            par.Nombre = Ucs2(U8())
            Dim estado As Integer = U8()
            par.Salida = (estado And 1) <> 0
            LeerTipoYValor(par)
            ll.Parametros.Add(par)
        End While
        Return ll
    End Function

    Private Sub LeerTipoYValor(par As ParametroRpc)
        Dim tipo As Integer = U8()
        Dim maxLargo As Integer
        Dim enc As Encoding = EscritorTds.Cp1252
        Select Case tipo
            ' fixed-length types
            Case &H1F : par.Tipo = New TipoSql("int") : par.Valor = DBNull.Value
            Case &H30 : par.Tipo = New TipoSql("tinyint") : par.Valor = CByte(U8())
            Case &H32 : par.Tipo = New TipoSql("bit") : par.Valor = U8() <> 0
            Case &H34 : par.Tipo = New TipoSql("smallint") : par.Valor = BitConverter.ToInt16(Bytes(2), 0)
            Case &H38 : par.Tipo = New TipoSql("int") : par.Valor = I32()
            Case &H7F : par.Tipo = New TipoSql("bigint") : par.Valor = BitConverter.ToInt64(Bytes(8), 0)
            Case &H3B : par.Tipo = New TipoSql("real") : par.Valor = BitConverter.ToSingle(Bytes(4), 0)
            Case &H3E : par.Tipo = New TipoSql("float") : par.Valor = BitConverter.ToDouble(Bytes(8), 0)
            Case &H3C : par.Tipo = New TipoSql("money", 0, 19, 4) : par.Valor = Dinero(8)
            Case &H7A : par.Tipo = New TipoSql("money", 0, 10, 4) : par.Valor = Dinero(4)
            Case &H3D : par.Tipo = New TipoSql("datetime") : par.Valor = FechaHora(8)
            Case &H3A : par.Tipo = New TipoSql("smalldatetime") : par.Valor = FechaHora(4)
            ' byte-length types
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                maxLargo = U8()
                Dim n As Integer = U8()
                Select Case tipo
                    Case &H26 : par.Tipo = New TipoSql(If(maxLargo = 1, "tinyint", If(maxLargo = 2, "smallint", If(maxLargo = 8, "bigint", "int"))))
                    Case &H68 : par.Tipo = New TipoSql("bit")
                    Case &H6D : par.Tipo = New TipoSql(If(maxLargo = 4, "real", "float"))
                    Case &H6E : par.Tipo = New TipoSql("money", 0, 19, 4)
                    Case &H6F : par.Tipo = New TipoSql(If(maxLargo = 4, "smalldatetime", "datetime"))
                    Case Else : par.Tipo = New TipoSql("uniqueidentifier")
                End Select
                If n = 0 Then par.Valor = DBNull.Value : Return
                Select Case tipo
                    Case &H26
                        Select Case n
                            Case 1 : par.Valor = CByte(U8())
                            Case 2 : par.Valor = BitConverter.ToInt16(Bytes(2), 0)
                            Case 4 : par.Valor = I32()
                            Case Else : par.Valor = BitConverter.ToInt64(Bytes(8), 0)
                        End Select
                    Case &H68 : par.Valor = U8() <> 0
                    Case &H6D : par.Valor = If(n = 4, CDbl(BitConverter.ToSingle(Bytes(4), 0)), BitConverter.ToDouble(Bytes(8), 0))
                    Case &H6E : par.Valor = Dinero(n)
                    Case &H6F : par.Valor = FechaHora(n)
                    Case Else : par.Valor = New Guid(Bytes(16))
                End Select
            Case &H6A, &H6C ' decimal / numeric
                maxLargo = U8()
                Dim precision As Integer = U8()
                Dim escala As Integer = U8()
                par.Tipo = New TipoSql("decimal", 0, precision, escala)
                Dim n As Integer = U8()
                If n = 0 Then par.Valor = DBNull.Value : Return
                Dim signo As Integer = U8()
                Dim mag As Byte() = Bytes(n - 1)
                Dim entero As New Numerics.BigInteger(mag.Concat(New Byte() {0}).ToArray())
                Dim v As Decimal = CDec(entero.ToString()) / CDec(Math.Pow(10, escala))
                par.Valor = If(signo = 0, -v, v)
            Case &H28 ' date
                par.Tipo = New TipoSql("date")
                Dim n As Integer = U8()
                If n = 0 Then par.Valor = DBNull.Value : Return
                par.Valor = DateTime.MinValue.AddDays(Dias3())
            Case &H29, &H2A, &H2B ' time, datetime2, datetimeoffset
                Dim escala As Integer = U8()
                par.Tipo = If(tipo = &H29, New TipoSql("varchar", 16), New TipoSql("datetime"))
                Dim n As Integer = U8()
                If n = 0 Then par.Valor = DBNull.Value : Return
                Dim largoHora As Integer = If(escala <= 2, 3, If(escala <= 4, 4, 5))
                Dim hb As Byte() = Bytes(largoHora).Concat(New Byte(7 - largoHora) {}).ToArray()
                Dim unidades As Long = BitConverter.ToInt64(hb, 0)
                Dim hora As TimeSpan = TimeSpan.FromTicks(CLng(unidades * Math.Pow(10, 7 - escala)))
                If tipo = &H29 Then
                    par.Valor = hora.ToString()
                Else
                    Dim f As DateTime = DateTime.MinValue.AddDays(Dias3()).Add(hora)
                    If tipo = &H2B Then
                        Dim minutos As Integer = BitConverter.ToInt16(Bytes(2), 0)
                        f = f.AddMinutes(minutos)
                    End If
                    par.Valor = f
                End If
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD ' varchar, char, nvarchar, nchar, varbinary, binary
                maxLargo = U16()
                Dim unicode As Boolean = (tipo = &HE7 OrElse tipo = &HEF)
                Dim binario As Boolean = (tipo = &HA5 OrElse tipo = &HAD)
                If Not binario Then p += 5 ' collation
                Dim nombreTipo As String = If(binario, "varbinary", If(unicode, "nvarchar", "varchar"))
                par.Tipo = New TipoSql(nombreTipo, If(maxLargo = &HFFFF, -1, If(unicode, maxLargo \ 2, maxLargo)))
                Dim datos As Byte()
                If maxLargo = &HFFFF Then
                    datos = Plp()
                Else
                    Dim n As Integer = U16()
                    datos = If(n = &HFFFF, Nothing, Bytes(n))
                End If
                If datos Is Nothing Then
                    par.Valor = DBNull.Value
                ElseIf binario Then
                    par.Valor = datos
                Else
                    par.Valor = If(unicode, Encoding.Unicode.GetString(datos), enc.GetString(datos))
                End If
            Case &H23, &H63, &H22 ' text, ntext, image
                maxLargo = I32()
                If tipo <> &H22 Then p += 5
                par.Tipo = New TipoSql(If(tipo = &H22, "varbinary", If(tipo = &H63, "nvarchar", "varchar")), -1)
                Dim n As Integer = I32()
                If n = -1 Then
                    par.Valor = DBNull.Value
                Else
                    Dim datos As Byte() = Bytes(n)
                    par.Valor = If(tipo = &H22, CObj(datos), If(tipo = &H63, Encoding.Unicode.GetString(datos), enc.GetString(datos)))
                End If
            Case Else
                Throw New ErrorSql(8016, "The incoming RPC parameter " & par.Nombre & " has a type (" & tipo & ") this server does not support.")
        End Select
    End Sub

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
