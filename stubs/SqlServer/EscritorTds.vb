' Stand-in for SQL Server: writes the TDS 7.4 tokens of a server response (ENVCHANGE, LOGINACK,
' COLMETADATA, ROW, DONE, ERROR, RETURNSTATUS, RETURNVALUE).

Friend Class EscritorTds
    Private ReadOnly ms As New MemoryStream()
    Private ReadOnly bw As New BinaryWriter(ms)
    Public Shared ReadOnly Cp1252 As Encoding = ObtenerCp1252()

    ''' <summary>
    ''' Where code page 1252 is not available this falls back to code page 28591, which gives other
    ''' bytes than 1252 for some characters; SQL Server encodes text of this collation in 1252.
    ''' </summary>
    Private Shared Function ObtenerCp1252() As Encoding
        Try
            Return Encoding.GetEncoding(1252)
        Catch ex As Exception
            Return Encoding.GetEncoding(28591)
        End Try
    End Function

    Public Function Bytes() As Byte()
        bw.Flush()
        Return ms.ToArray()
    End Function

    Public Sub B(v As Byte)
        bw.Write(v)
    End Sub
    Public Sub U16(v As Integer)
        bw.Write(CUShort(v And &HFFFF))
    End Sub
    Public Sub I32(v As Integer)
        bw.Write(v)
    End Sub
    Public Sub U32(v As UInteger)
        bw.Write(v)
    End Sub
    Public Sub I64(v As Long)
        bw.Write(v)
    End Sub
    Public Sub Raw(b As Byte())
        bw.Write(b)
    End Sub
    Public Sub BVarchar(s As String)
        s = If(s, "")
        B(CByte(s.Length))
        Raw(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub UsVarchar(s As String)
        s = If(s, "")
        U16(s.Length)
        Raw(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub EnvCambio(tipo As Byte, nuevo As String, viejo As String)
        B(&HE3)
        U16(1 + 1 + 2 * nuevo.Length + 1 + 2 * viejo.Length)
        B(tipo)
        BVarchar(nuevo)
        BVarchar(viejo)
    End Sub

    Public Sub EnvCambioBinario(tipo As Byte, nuevo As Byte(), viejo As Byte())
        B(&HE3)
        U16(1 + 1 + nuevo.Length + 1 + viejo.Length)
        B(tipo)
        B(CByte(nuevo.Length))
        Raw(nuevo)
        B(CByte(viejo.Length))
        Raw(viejo)
    End Sub

    ''' <summary>
    ''' The version bytes are fixed for every login, while SQL Server acknowledges with its own TDS
    ''' and product version.
    ''' </summary>
    Public Sub LoginAck()
        Dim nombre As String = "Microsoft SQL Server"
        B(&HAD)
        U16(1 + 4 + 1 + 2 * nombre.Length + 4)
        B(1)
        Raw(New Byte() {&H74, 0, 0, 4})
        BVarchar(nombre)
        Raw(New Byte() {11, 0, 8, &H34})
    End Sub

    Public Sub Done(token As Byte, estado As Integer, comando As Integer, conteo As Long)
        B(token)
        U16(estado)
        U16(comando)
        I64(conteo)
    End Sub

    Public Sub ErrorToken(numero As Integer, clase As Byte, mensaje As String, Optional token As Byte = &HAA)
        Dim servidor As String = "TELVIZO"
        If mensaje.Length > 4000 Then mensaje = mensaje.Substring(0, 4000)
        B(token)
        U16(4 + 1 + 1 + 2 + 2 * mensaje.Length + 1 + 2 * servidor.Length + 1 + 4)
        I32(numero)
        B(1)
        B(clase)
        UsVarchar(mensaje)
        BVarchar(servidor)
        BVarchar("")
        I32(1)
    End Sub

    Public Sub ReturnStatus(valor As Integer)
        B(&H79)
        I32(valor)
    End Sub

    Public Sub ReturnValue(ordinal As Integer, nombre As String, tipo As TipoSql, dato As Object)
        B(&HAC)
        U16(ordinal)
        BVarchar(nombre)
        B(1)
        U32(0)
        U16(0)
        TipoInfo(tipo)
        Valor(tipo, dato)
    End Sub

    Public Sub ColMetadata(columnas As List(Of ColumnaSql))
        B(&H81)
        U16(columnas.Count)
        For Each c In columnas
            ' Every column gets the same user type and flags whether or not it accepts NULL,
            ' whereas SQL Server reports each column's own.
            U32(0)
            U16(&H9) ' nullable, read/write
            TipoInfo(c.Tipo)
            BVarchar(c.Nombre)
        Next
    End Sub

    ''' <summary>
    ''' Every character column is described with this one collation, whereas SQL Server sends the
    ''' collation each column was declared with.
    ''' </summary>
    Private Sub Collation()
        ' SQL_Latin1_General_CP1_CI_AS (code page 1252).
        Raw(New Byte() {&H9, &H4, &HD0, &H0, &H34})
    End Sub

    Public Sub TipoInfo(t As TipoSql)
        Select Case t.Base
            Case "int", "bigint", "smallint", "tinyint" : B(&H26) : B(CByte(t.Bytes()))
            Case "bit" : B(&H68) : B(1)
            Case "decimal"
                B(&H6A) : B(CByte(t.Bytes())) : B(CByte(t.Precision)) : B(CByte(t.Escala))
            Case "money" : B(&H6E) : B(8)
            Case "float", "real" : B(&H6D) : B(CByte(t.Bytes()))
            Case "datetime", "smalldatetime" : B(&H6F) : B(CByte(t.Bytes()))
            Case "date" : B(&H28)
            Case "uniqueidentifier" : B(&H24) : B(16)
            Case "char", "varchar"
                B(If(t.Base = "char", CByte(&HAF), CByte(&HA7)))
                U16(If(t.Longitud < 0, &HFFFF, t.Bytes()))
                Collation()
            Case "nchar", "nvarchar"
                B(If(t.Base = "nchar", CByte(&HEF), CByte(&HE7)))
                U16(If(t.Longitud < 0, &HFFFF, t.Bytes()))
                Collation()
            Case "binary", "varbinary"
                B(If(t.Base = "binary", CByte(&HAD), CByte(&HA5)))
                U16(If(t.Longitud < 0, &HFFFF, t.Bytes()))
            Case Else
                ' Types outside these cases raise error 50000 here, while SQL Server sends
                ' metadata for them.
                Throw New ErrorSql(50000, "Tipo no soportado por el stand-in: " & t.Base)
        End Select
    End Sub

    ''' <summary>Writes one value in the format of TipoInfo(t). valor is already converted
    ''' (TipoSql.Convertir) or DBNull.</summary>
    Public Sub Valor(t As TipoSql, valor As Object)
        Dim nulo As Boolean = valor Is Nothing OrElse TypeOf valor Is DBNull
        Select Case t.Base
            Case "int", "bigint", "smallint", "tinyint"
                If nulo Then B(0) : Return
                Select Case t.Base
                    Case "int" : B(4) : I32(CInt(valor))
                    Case "bigint" : B(8) : I64(CLng(valor))
                    Case "smallint" : B(2) : bw.Write(CShort(valor))
                    Case Else : B(1) : B(CByte(valor))
                End Select
            Case "bit"
                If nulo Then B(0) : Return
                B(1) : B(If(CBool(valor), CByte(1), CByte(0)))
            Case "decimal"
                If nulo Then B(0) : Return
                Dim largo As Integer = t.Bytes()
                Dim d As Decimal = CDec(valor)
                Dim n As Numerics.BigInteger = TipoSql.SinEscala(d, t.Escala)
                Dim bytes As Byte() = n.ToByteArray()
                B(CByte(largo))
                B(If(d < 0D, CByte(0), CByte(1)))
                For i As Integer = 0 To largo - 2
                    B(If(i < bytes.Length, bytes(i), CByte(0)))
                Next
            Case "money"
                If nulo Then B(0) : Return
                Dim m As Long = CLng(Decimal.Round(CDec(valor) * 10000D))
                B(8)
                I32(CInt(m >> 32))
                U32(CUInt(m And &HFFFFFFFFL))
            Case "float"
                If nulo Then B(0) : Return
                B(8) : bw.Write(CDbl(valor))
            Case "real"
                If nulo Then B(0) : Return
                B(4) : bw.Write(CSng(valor))
            Case "datetime", "smalldatetime"
                If nulo Then B(0) : Return
                Dim f As DateTime = CDate(valor)
                Dim dias As Integer = CInt((f.Date - New DateTime(1900, 1, 1)).TotalDays)
                If t.Base = "smalldatetime" Then
                    B(4) : U16(dias) : U16(CInt(f.TimeOfDay.TotalMinutes))
                Else
                    B(8) : I32(dias) : U32(CUInt(Math.Round(f.TimeOfDay.Ticks * 300.0R / TimeSpan.TicksPerSecond)))
                End If
            Case "date"
                If nulo Then B(0) : Return
                Dim dias As Integer = CInt((CDate(valor).Date - DateTime.MinValue).TotalDays)
                B(3) : B(CByte(dias And &HFF)) : B(CByte((dias >> 8) And &HFF)) : B(CByte((dias >> 16) And &HFF))
            Case "uniqueidentifier"
                If nulo Then B(0) : Return
                B(16) : Raw(CType(valor, Guid).ToByteArray())
            Case "char", "varchar", "nchar", "nvarchar", "binary", "varbinary"
                Dim datos As Byte() = Nothing
                If Not nulo Then
                    Select Case t.Base
                        Case "char", "varchar" : datos = Cp1252.GetBytes(CStr(valor))
                        Case "nchar", "nvarchar" : datos = Encoding.Unicode.GetBytes(CStr(valor))
                        Case Else : datos = CType(valor, Byte())
                    End Select
                End If
                If t.Longitud < 0 Then
                    ' PLP: total length, chunks, terminator.
                    If nulo Then I64(-1) : Return
                    I64(datos.Length)
                    If datos.Length > 0 Then
                        I32(datos.Length)
                        Raw(datos)
                    End If
                    I32(0)
                Else
                    If nulo Then U16(&HFFFF) : Return
                    U16(datos.Length)
                    Raw(datos)
                End If
        End Select
    End Sub
End Class
