' Reads and writes person-related records through Enterprise Library's SqlDatabase, built from
' General.Conexion. Each method builds its own SQL text, database object and command, and rethrows
' any failure as a new Exception that carries only the original message. Lookups read with NOLOCK
' hints and return a DataTable, a filled entity, or a scalar with a fallback value when no row
' comes back. NuevoRegAsistencia is the only writer and inserts one attendance row inside an
' explicit transaction. Obtener_Variable passes a caller-supplied column name through the private
' NombreColumna helper, which bracket-quotes it before it is spliced into the select list.
Imports TelviZo.BusinessEntities
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class Persona_DAO

#Region " Locales "
    ''' <summary>
    ''' Returns one row per M_PERSONAS_LOCALES entry of the person, joined with the identity number,
    ''' agency, zone and three geographic names. Every join is inner, so a local with no matching
    ''' agency, zone or ubigeo row is left out of the result.
    ''' </summary>
    Public Shared Function Obtener_Locales(ByVal IdPersona As Integer) As DataTable

        Dim ListaDT As New DataTable

        ' The geographic joins match by prefix of a.UBIGEO: TIPO_UBIGEO=1 on the first 2
        ' characters, TIPO_UBIGEO=2 on the first 4, and TIPO_UBIGEO=3 on the whole code. For
        ' UBIGEO "150101", the department row is the one whose code starts with "15", the province
        ' starts with "1501", and the district equals "150101". Each ubigeo row that shares a
        ' prefix adds its own result row.
        Dim strQuery As String = "select a.SECUENCIA,b.NUMERO_IDENTIDAD,c.AGENCIA,a.DIRECCION,d.ZONA ,e.UBICACION_GEOGRAFICA	as DEPARTAMENTO,f.UBICACION_GEOGRAFICA	as PROVINCIA ,g.UBICACION_GEOGRAFICA as DISTRITO ,c.IDAGENCIA,d.IDZONA,a.UBIGEO,a.IDPERSONA,a.OBSERVACION " & _
                                " from M_PERSONAS_LOCALES a " & _
                                " WITH (NOLOCK) inner join M_PERSONAS b  WITH (NOLOCK)" & _
                                " on a.IDPERSONA=b.IDPERSONA" & _
                                " inner join pedido_agencia_transporte c  WITH (NOLOCK)" & _
                                " on a.IDAGENCIA=c.IDAGENCIA" & _
                                " inner join PLANIFICACION_ZONA d  WITH (NOLOCK) on a.IDZONa=d.idZONA" & _
                                " inner join (select * from M_UBICACION_GEOGRAFICA WITH (NOLOCK) " & _
                                " where TIPO_UBIGEO=1) e on SUBSTRING(e.CODIGO_UBIGEO_REAL,1,2)= SUBSTRING(a.UBIGEO,1,2) inner join (select * from M_UBICACION_GEOGRAFICA WITH (NOLOCK) " & _
                                " where TIPO_UBIGEO=2) f on SUBSTRING(f.CODIGO_UBIGEO_REAL,1,4)= SUBSTRING(a.UBIGEO,1,4)" & _
                                " inner join (select * from M_UBICACION_GEOGRAFICA WITH (NOLOCK) " & _
                                " where TIPO_UBIGEO=3) g on g.CODIGO_UBIGEO_REAL= a.UBIGEO" & _
                                " WHERE a.idpersona=" & IdPersona

        Dim _Database As New SqlDatabase(General.Conexion)
        Dim objCmd As DbCommand = _Database.GetSqlStringCommand(strQuery)

        Try
            objCmd.CommandTimeout = 100000000
            ' Tables(0) is the single result set of the query. It comes back as an empty table
            ' when the person has no locals.
            ListaDT = _Database.ExecuteDataSet(objCmd).Tables(0)
        Catch ex As Exception
            ' Only the message is kept. Callers receive a plain Exception without the original
            ' type or inner exception.
            Throw New Exception(ex.Message)
        Finally
            objCmd.Dispose()
        End Try

        Return ListaDT

    End Function
    ''' <summary>
    ''' Always returns an AfiliadoBE, even when no row exists. In that case only Contacto is set
    ''' explicitly, and the other fields keep their constructor values. If several rows match, the
    ''' values of the last row read are kept.
    ''' </summary>
    Public Shared Function Obtener_Afiliado(ByVal IdPersona As Integer) As Persona_BE.AfiliadoBE
        Dim entidad As Persona_BE.AfiliadoBE
        Dim sqlqry As String = ("SELECT contacto,fecha_inscripcion,obs FROM m_personas_afiliados " & _
                                " WITH (NOLOCK) WHERE idpersona=" & IdPersona)
        Dim _Database As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = _Database.GetSqlStringCommand(sqlqry)
        entidad = New Persona_BE.AfiliadoBE
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = _Database.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read()
                        ' IIf evaluates both branches, and NULL columns are mapped to "" or
                        ' Nothing before assignment.
                        entidad.Contacto = IIf(IsDBNull(dr.Item("contacto")), "", dr.Item("contacto"))
                        entidad.Fecha_Inscripcion = IIf(IsDBNull(dr.Item("fecha_inscripcion")), Nothing, dr.Item("fecha_inscripcion"))
                        entidad.Obs = IIf(IsDBNull(dr.Item("obs")), "", dr.Item("obs"))
                    End While
                    Return entidad
                End If
            End Using
            ' This is reached only when the query returned no rows.
            entidad.Contacto = ""
            Return entidad
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Same pattern as Obtener_Afiliado. It always returns an entity, the last matching row wins,
    ''' and when no row exists only Representante_Legal is set.
    ''' </summary>
    Public Shared Function Obtener_Legal(ByVal IdPersona As Integer) As Persona_BE.LegalBE
        Dim entidad As Persona_BE.LegalBE
        Dim sqlqry As String = ("SELECT representante_legal,tipo_identidad,numero_identidad,telefono,movil,nextel,codigo_ubigeo,direccion FROM m_personas_legal " & _
                                " WITH (NOLOCK) WHERE idpersona=" & IdPersona)
        Dim _Database As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = _Database.GetSqlStringCommand(sqlqry)
        entidad = New Persona_BE.LegalBE
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = _Database.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read()
                        entidad.Representante_Legal = IIf(IsDBNull(dr.Item("representante_legal")), "", dr.Item("representante_legal"))
                        ' A NULL identity type falls back to "01", while NULL text columns become
                        ' "" and a NULL codigo_ubigeo becomes 0.
                        entidad.Tipo_Identidad = IIf(IsDBNull(dr.Item("tipo_identidad")), "01", dr.Item("tipo_identidad"))
                        entidad.Numero_Identidad = IIf(IsDBNull(dr.Item("numero_identidad")), "", dr.Item("numero_identidad"))
                        entidad.Telefono = IIf(IsDBNull(dr.Item("telefono")), "", dr.Item("telefono"))
                        entidad.Movil = IIf(IsDBNull(dr.Item("movil")), "", dr.Item("movil"))
                        entidad.Nextel = IIf(IsDBNull(dr.Item("nextel")), "", dr.Item("nextel"))
                        entidad.Codigo_Ubigeo = IIf(IsDBNull(dr.Item("codigo_ubigeo")), 0, dr.Item("codigo_ubigeo"))
                        entidad.Direccion = IIf(IsDBNull(dr.Item("direccion")), "", dr.Item("direccion"))
                    End While
                    Return entidad
                End If
            End Using
            entidad.Representante_Legal = ""
            Return entidad
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

#Region "Asistencia"

    ''' <summary>
    ''' Returns the RELOJ text for the given clock id, or "" when no row matches. If several rows
    ''' match, the last one read is returned.
    ''' </summary>
    Public Shared Function Obtener_RelojPorId(IdReloj As Integer) As String
        Dim sqlqry As String = ("SELECT RELOJ FROM RELOJ_MARCADOR with (nolock)" & _
                                " WHERE IdReloj = " & CStr(IdReloj))
        Dim _Database As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = _Database.GetSqlStringCommand(sqlqry)
        Dim flag As String = ""

        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = _Database.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read()
                        flag = dr.Item("RELOJ")
                    End While

                    Return flag
                End If
            End Using
            Return flag
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Takes the current time from the database server's GETDATE() instead of the local clock, so
    ''' every caller gets its timestamp from the same server clock. It returns Date's default value
    ''' only if the query yields no row.
    ''' </summary>
    Public Shared Function Obtener_FechaRegAsistencia() As DateTime
        Dim sqlqry As String = ("SELECT GETDATE() AS FechaActual ")
        Dim _Database As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = _Database.GetSqlStringCommand(sqlqry)
        Dim FechaActual As Date

        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = _Database.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read()
                        FechaActual = dr.Item("FechaActual")
                    End While
                    Return FechaActual
                End If
            End Using
            Return FechaActual
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction and inserts one INGRESO_SALIDA_TRABAJADOR row. It
    ''' commits and returns True when at least one row is affected, and otherwise rolls back and
    ''' returns False. Any error rolls back and is rethrown.
    ''' </summary>
    Public Shared Function NuevoRegAsistencia(ByVal BE As IngresoSalidaTrabajador_BE) As Boolean
        Dim strQuery As String

        Dim _Database As New SqlDatabase(General.Conexion)
        Dim _ObjCmd As DbCommand

        Try
            Using _ConnectionScope As DbConnection = _Database.CreateConnection
                _ConnectionScope.Open()
                Dim _Transaction As DbTransaction = _ConnectionScope.BeginTransaction
                Try
                    ' CODIGO and IDAUDITORIA are inserted as NULL. RELOJ, IDSUCURSAL and IDPERSONA
                    ' are appended to the text unquoted, while the remaining values travel as
                    ' parameters.
                    strQuery = "INSERT INTO INGRESO_SALIDA_TRABAJADOR (CODIGO, CODIGO_TRABAJADOR, ENTRADA_SALIDA, FECHA, HORA, USUARIO_CREACION, MAQUINA_CREACION, IDAUDITORIA, RELOJ, IDSUCURSAL, IDPERSONA ) " & _
                                "VALUES (NULL, @codigo_trabajador,@entrada_salida,@fecha,@hora,@usuario_creacion,@maquina_creacion,NULL," & BE.RELOJ & "," & BE.IDSUCURSAL & "," & BE.IDPERSONA & "); "

                    _ObjCmd = _Database.GetSqlStringCommand(strQuery)
                    _ObjCmd.CommandTimeout = 100000000
                    ' If(x, "") turns a Nothing property into an empty string, so these columns
                    ' receive "" rather than a database NULL.
                    _Database.AddInParameter(_ObjCmd, "@codigo_trabajador", DbType.String, If(BE.CODIGO_TRABAJADOR, ""))
                    _Database.AddInParameter(_ObjCmd, "@entrada_salida", DbType.String, If(BE.ENTRADA_SALIDA, ""))
                    ' The date is sent as the string produced by Definiciones.MiFecha, which
                    ' leaves the conversion to the column type to SQL Server.
                    _Database.AddInParameter(_ObjCmd, "@fecha", DbType.String, If(Definiciones.MiFecha(BE.FECHA), ""))
                    _Database.AddInParameter(_ObjCmd, "@hora", DbType.String, If(BE.HORA, ""))
                    _Database.AddInParameter(_ObjCmd, "@usuario_creacion", DbType.String, If(BE.USUARIO_CREACION, ""))
                    _Database.AddInParameter(_ObjCmd, "@maquina_creacion", DbType.String, If(BE.MAQUINA_CREACION, ""))

                    ' Passing the transaction makes the command run on the transaction's open
                    ' connection, so the commit or rollback below covers this insert.
                    Dim Resultado As Integer = _Database.ExecuteNonQuery(_ObjCmd, _Transaction)

                    If Resultado >= 1 Then
                        _Transaction.Commit()
                        Return True
                    Else
                        _Transaction.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ' Rolling back here ends the transaction explicitly before the exception
                    ' leaves the Using block and the connection is disposed.
                    _Transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "DNI"

    ''' <summary>
    ''' Finds one active person id (codigo_estado '01') by optional filters and returns 0 when
    ''' nothing matches. TOP 1 has no ORDER BY, so when several people match, which id comes back is
    ''' not fixed by the query. The conditions on b in WHERE exclude rows the LEFT JOIN would leave
    ''' unmatched.
    ''' </summary>
    Public Shared Function Obtener_IdPersona(ByVal Tipo_Persona As Integer, ByVal Flag_Multiple As String, ByVal Tipo_Identidad As String, ByVal Numero_Identidad As String) As Integer

        Dim sqlqry As String = "SELECT TOP 1 a.idpersona FROM m_personas_tipo a with (nolock) LEFT JOIN m_personas b with (nolock) ON a.idpersona=b.idpersona WHERE b.codigo_estado = '01' AND NOT a.idpersona IS NULL "

        If Tipo_Persona > 0 Then
            ' A value of 0 or less skips this filter. For example, 3 appends "AND
            ' a.tipo_persona='3' ", which compares it as text.
            sqlqry += "AND a.tipo_persona='" & CStr(Tipo_Persona) & "' "
        End If

        ' In VB, Nothing <> "" is False, so a Nothing argument also skips the filter just like an
        ' empty string.
        If Flag_Multiple <> "" Then
            sqlqry += "AND b.flag_multiple=@flag_multiple "
        End If

        If Tipo_Identidad <> "" Then
            sqlqry += "AND b.tipo_identidad=@tipo_identidad "
        End If

        If Numero_Identidad <> "" Then
            sqlqry += "AND b.numero_identidad=@numero_identidad "
        End If

        Dim _Database As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = _Database.GetSqlStringCommand(sqlqry)
        ' All three parameters are added whatever filters were chosen. The ones not referenced by
        ' the SQL text are sent but ignored.
        _Database.AddInParameter(cmd, "@flag_multiple", DbType.String, If(Flag_Multiple, ""))
        _Database.AddInParameter(cmd, "@tipo_identidad", DbType.String, If(Tipo_Identidad, ""))
        _Database.AddInParameter(cmd, "@numero_identidad", DbType.String, If(Numero_Identidad, ""))
        Dim idpersona As Integer

        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = _Database.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read()
                        ' A NULL idpersona maps to 0, the same value returned when no row matches.
                        idpersona = IIf(IsDBNull(dr.Item("idpersona")), 0, dr.Item("idpersona"))
                    End While

                    Return idpersona
                End If
            End Using

            idpersona = 0

            Return idpersona
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Applies the same active-person and optional filters as Obtener_IdPersona, without
    ''' flag_multiple or TOP 1, and returns every match as a DataTable. The table can be empty.
    ''' </summary>
    Public Shared Function Obtener_Persona_X_DNI(ByVal Tipo_Persona As Integer, ByVal Tipo_Identidad As String, ByVal Numero_Identidad As String) As DataTable

        Dim sqlqry As String = "SELECT a.idpersona,apellido_paterno,nombres   FROM m_personas_tipo a with (nolock) LEFT JOIN m_personas b" & _
                                " with (nolock) ON a.idpersona=b.idpersona WHERE b.codigo_estado = '01' AND NOT a.idpersona IS NULL "

        If Tipo_Persona > 0 Then
            sqlqry += "AND a.tipo_persona='" & CStr(Tipo_Persona) & "' "
        End If

        If Tipo_Identidad <> "" Then
            sqlqry += "AND b.tipo_identidad=@tipo_identidad "
        End If

        If Numero_Identidad <> "" Then
            sqlqry += "AND b.numero_identidad=@numero_identidad "
        End If

        Dim _Database As New SqlDatabase(General.Conexion)
        Dim objCmd As DbCommand = _Database.GetSqlStringCommand(sqlqry)
        _Database.AddInParameter(objCmd, "@tipo_identidad", DbType.String, If(Tipo_Identidad, ""))
        _Database.AddInParameter(objCmd, "@numero_identidad", DbType.String, If(Numero_Identidad, ""))

        Try
            objCmd.CommandTimeout = 100000000
            Dim Adic As DataTable = _Database.ExecuteDataSet(objCmd).Tables(0)
            Return Adic
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Reads one column, named by Filtro, for a person and returns it as a string, or "" when there
    ''' is no row or the value is NULL. A non-empty numero_identidad takes precedence over
    ''' IdPersona. Unlike the other lookups, this one has no codigo_estado filter.
    ''' </summary>
    Public Shared Function Obtener_Variable(ByVal IdPersona As Integer, ByVal Filtro As String, Optional ByVal numero_identidad As String = "") As String

        ' NombreColumna quotes Filtro before it is placed in the select list. For example,
        ' "b.nombres" becomes "[b].[nombres]" AS variable.
        Dim sqlqry As String = "SELECT TOP 1 " & NombreColumna(Filtro) & " AS variable FROM m_personas_tipo a with (nolock) LEFT JOIN m_personas b with (nolock) ON a.idpersona=b.idpersona WHERE "

        If numero_identidad <> "" Then
            sqlqry += " b.numero_identidad=@numero_identidad"
        Else
            sqlqry += " a.idpersona = " & CStr(IdPersona)
        End If

        Dim _Database As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = _Database.GetSqlStringCommand(sqlqry)
        _Database.AddInParameter(cmd, "@numero_identidad", DbType.String, If(numero_identidad, ""))
        Dim variable As String = ""

        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = _Database.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read()
                        ' With TOP 1 at most one row is read, and a non-NULL value is converted to
                        ' String on assignment.
                        variable = IIf(IsDBNull(dr.Item("variable")), "", dr.Item("variable"))
                    End While

                    Return variable
                End If
            End Using

            variable = ""
            Return variable
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Turns a possibly dotted column reference into bracket-quoted parts joined by dots. For
    ''' example, " b . nombres " gives "[b].[nombres]", and "[b].[nombres]" stays "[b].[nombres]". A
    ''' Nothing or empty Filter becomes "[]".
    ''' </summary>
    Private Shared Function NombreColumna(ByVal Filtro As String) As String
        Using builder As New System.Data.SqlClient.SqlCommandBuilder()
            Dim partes As String() = If(Filtro, "").Trim().Split("."c)
            For i As Integer = 0 To partes.Length - 1
                Dim parte As String = partes(i).Trim()
                ' Only a part that is fully wrapped in brackets is unquoted first, so that
                ' already-quoted input is not wrapped twice.
                If parte.Length >= 2 AndAlso parte.StartsWith("[") AndAlso parte.EndsWith("]") Then
                    parte = builder.UnquoteIdentifier(parte)
                End If
                ' QuoteIdentifier adds the brackets and doubles any "]" inside the part, so the
                ' part is read as a single identifier.
                partes(i) = builder.QuoteIdentifier(parte)
            Next
            Return String.Join(".", partes)
        End Using
    End Function

#End Region

End Class
