Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports System.Windows.Forms

Partial Public Class Persona_DAO

    ''' <summary>
    ''' Lista los datos de las personas segun su tipo.
    ''' </summary>
    ''' <param name="Tipo_Persona">Clientes 1, Empleados 2, Proveedores 3, Bancos 4, Altas 5, Formas de entrega 6</param>
    ''' <param name="filtro">Cadena para filtrar la busqueda.</param>
    ''' <returns>Tabla con los datos de las personas.</returns>
    Shared Function Listar_Todos(ByVal Tipo_Persona As Integer, filtro As String, tipoBusqueda As BusinessEntities.Definiciones.eTipoBusqueda) As DataTable
        Dim sql As String = "SELECT a.idpersona,a.persona,c.identidad,a.numero_identidad,nombre_comercial,a.codigo_estado,a.direccion,a.direccion_entrega,ISNULL(a.idauditoria,0) AS idauditoria , ISNULL(c.codigo_sunat,'') AS codigo_sunat ,d.forma_pago,nombre_comercial,minicodigo,isnull(flag_extranjero,'N') as flag_extranjero,flag_pnatural " &
                            ",frecuencia=case when isnull(flag_frecuencia,'N')='S' then 'FRECUENTE' else 'EVENTUAL' end " &
                            ",email=(select top 1 email1 from m_personas_contacto e  with (nolock) where e.idpersona=a.idpersona) " &
                            ",telefono=(select top 1 telefono from m_personas_contacto e  with (nolock) where e.idpersona=a.idpersona) " &
                            ",distrito=(select top 1 ubicacion_geografica FROM m_ubicacion_geografica mug with (nolock) WHERE mug.codigo_ubigeo = a.ubigeo) " &
                            ",cumpleanio=(case when (LEN(a.cumpleanio)=4 and a.cumpleanio<>'0000') then (case when SUBSTRING(a.cumpleanio,1,2) in ('40','41','63','70','00','33') then null else SUBSTRING(a.cumpleanio,1,2) end) else null end + ' ' + datename(month,convert(datetime,('2016'+case when (LEN(a.cumpleanio)=4 and a.cumpleanio<>'0000') then SUBSTRING(a.cumpleanio,3,2) else null end +case when (LEN(a.cumpleanio)=4 and a.cumpleanio<>'0000') then (case when SUBSTRING(a.cumpleanio,1,2) in ('40','41','63','70','00','33') then null else SUBSTRING(a.cumpleanio,1,2) end) else null end ))))  "
        ' Only when Tipo_Persona is 2 are four more contact columns appended, so callers that read
        ' contacto, cargo, celular or nextel must pass 2. Each one is a TOP 1 subquery that yields
        ' a single value, so every person still produces exactly one row.
        If Tipo_Persona = 2 Then
            sql = String.Concat(sql, ",contacto=(select top 1 contacto from m_personas_contacto e  with (nolock) where e.idpersona=a.idpersona)",
                               ",cargo=(select top 1 cargo from m_personas_contacto e  with (nolock) where e.idpersona=a.idpersona)",
                               ",celular=(select top 1 celular from m_personas_contacto e  with (nolock) where e.idpersona=a.idpersona) ",
                               ",nextel=(select top 1 nextel from m_personas_contacto e  with (nolock) where e.idpersona=a.idpersona) ")
        End If
        ' Tipo_Persona is an Integer, so String.Concat writes it as plain digits, for example
        ' "WHERE b.tipo_persona=1". The LEFT JOIN to m_personas_tipo is followed by this WHERE on
        ' b, so persons with no matching type row are dropped.
        sql = String.Concat(sql, "FROM m_personas a  with (nolock) LEFT JOIN m_personas_tipo b  with (nolock) ON a.idpersona=b.idpersona",
            " LEFT JOIN m_tipoidentidad c  with (nolock) ON a.tipo_identidad=c.tipo_identidad left join m_formapago d  with (nolock) on a.codigo_forpag=d.codigo_forpag", _
            " WHERE b.tipo_persona=", Tipo_Persona, " ")
        ' In Visual Basic, Nothing <> "" is False, so a null filter behaves like an empty one and
        ' adds no condition. The same test at the parameter step keeps @filtro present exactly
        ' when the SQL refers to it.
        If filtro <> "" Then
            If tipoBusqueda = Definiciones.eTipoBusqueda.intIdPersona Then
                ' The value is bound as a parameter and wrapped in '%' on both sides, so this is a
                ' substring match. The numeric id is compared as text, so filtro "12" matches ids
                ' 12, 112 and 1203.
                sql = String.Concat(sql, "AND (a.idpersona LIKE '%' + @filtro + '%') ")
            ElseIf tipoBusqueda = Definiciones.eTipoBusqueda.strPersona Then
                sql = String.Concat(sql, "AND (a.persona LIKE '%' + @filtro + '%') ")
            ElseIf tipoBusqueda = Definiciones.eTipoBusqueda.strNumDoc Then
                sql = String.Concat(sql, "AND (a.numero_identidad LIKE '%' + @filtro + '%') ")
            ElseIf tipoBusqueda = Definiciones.eTipoBusqueda.Todos Then
                sql = String.Concat(sql, "AND (a.idpersona LIKE '%' + @filtro + '%' OR a.persona LIKE '%' + @filtro + '%' OR a.numero_identidad LIKE '%' + @filtro + '%') ")
            End If
        End If
        ' The leading space keeps ORDER BY from fusing with the last clause when no filter was
        ' appended.
        sql = String.Concat(sql, " order by a.idpersona ")

        ' Every call builds a new SqlDatabase from General.Conexion(), so no connection state is
        ' shared between these methods.
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd = db.GetSqlStringCommand(sql)
        If filtro <> "" Then
            db.AddInParameter(cmd, "@filtro", DbType.String, filtro)
        End If
        Try
            ' CommandTimeout is in seconds. This value effectively removes the limit for long
            ' listings.
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' The rethrown exception carries only the message text. The original exception type,
            ' such as SqlException, and its stack trace are not passed on to callers.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the contact rows for one person. IdPersona is written straight into the SQL as
    ''' digits.
    ''' </summary>
    Shared Function Listar_Todos_Contactos(ByVal IdPersona As Integer, filtro As String, Optional ByVal flag_vacio As String = "S") As DataTable
        ' Null states come back as '01' and null flag_compras as 'N', so grid code can compare
        ' these columns without null checks.
        Dim sql As String = "SELECT secuencia,contacto,email1,email2,isnull(codigo_estado,'01') as codigo_estado,telefono,celular,telefono2,direccion,cargo=isnull(cargo,''),nextel=isnull(nextel,''),ciudad=isnull(ciudad,'')  ,flag_compras=isnull(a.flag_compras,'N') FROM m_personas_contacto a with (nolock) WHERE idpersona=" & IdPersona
        If filtro <> "" Then
            ' Filtro is inserted verbatim after " and ", so the caller must pass a complete SQL
            ' condition, for example "codigo_estado='01'".
            sql &= " and " & filtro
        End If

        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd = db.GetSqlStringCommand(sql)
        Dim dt As New DataTable
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)

            If flag_vacio = "S" Then
                If dt.Rows.Count = 0 Then
                End If
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        ' A person with no contacts yields an empty table with the selected columns, not Nothing.
        Return dt
    End Function

    Public Shared Function ListarDatosComplementarios(ByVal filtro As String) As DataTable
        ' Lists persons of type 3 with their worker data. LEFT JOINs keep a person even without a
        ' worker row or lookup match, leaving those columns null. Tipo_documento has no ELSE, so
        ' codes other than '01', '02' and '03' give NULL, while unknown estado and genero codes
        ' give an empty string.
        Dim sql As String = "select a.IDPERSONA,c.SECUENCIA,NUMERO_IDENTIDAD, PERSONA, TIPO_IDENTIDAD, CASE TIPO_IDENTIDAD WHEN '01' THEN 'R.U.C.' WHEN '02' THEN 'D.N.I.' WHEN '03' THEN 'R.U.T.' END AS 'tipo_documento', FECHA_INGRESO, CASE c.CODIGO_ESTADO WHEN '01' THEN 'ACTIVO' WHEN '02' THEN 'INACTIVO' ELSE '' END AS CODIGO_ESTADO,SALUDO_BIENVENIDA, SALUDO_DESPEDIDA, FOTO, CASE GENERO WHEN 'M' THEN 'MASCULINO' WHEN 'F' THEN 'FEMENINO' ELSE '' END AS GENERO,FECHA_EGRESO, ca.AREA, cc.CARGO, e.EMPRESA," & _
                            " m.MODALIDAD, c.IDAUDITORIA, C.USUARIO_CREACION, C.MAQUINA_CREACION, DIVISION, GERENCIA, FLAG_EGRESO, s.SEDE" & _
                            " from M_PERSONAS a WITH (NOLOCK) inner join M_PERSONAS_TIPO b WITH (NOLOCK) on a.IDPERSONA = b.IDPERSONA" & _
                            " left join M_PERSONAS_TRABAJADOR c WITH (NOLOCK) on c.IDPERSONA = a.IDPERSONA" & _
                            " left join M_PERSONAS_TRABAJADOR_AREA ca WITH (NOLOCK) on ca.IDAREA = c.IDAREA" & _
                            " left join M_PERSONAS_TRABAJADOR_CARGO cc WITH (NOLOCK) on cc.IDCARGO = c.IDCARGO" & _
                            " left join EMPRESAS e WITH (NOLOCK) on e.IDEMPRESA = c.IDEMPRESA" & _
                            " left join M_PERSONAS_TRABAJADOR_SEDE s WITH (NOLOCK) on s.IDSEDE = c.IDSEDE" & _
                            " left join M_PERSONAS_TRABAJADOR_MODALIDAD m WITH (NOLOCK) on m.IDMODALIDAD = c.IDMODALIDAD where TIPO_PERSONA=3 "
        If filtro <> "" Then
            ' The filter is appended directly after "TIPO_PERSONA=3 " with no connector, so the
            ' caller must begin it with AND, for example "AND a.PERSONA LIKE '%ANA%'".
            sql &= filtro
        End If
        sql &= " ORDER BY A.PERSONA "


        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Reads one worker record by person id into a TrabajadorBE. If no row exists, the freshly
    ''' constructed entity is returned with its default values.
    ''' </summary>
    Public Shared Function ObtenerDatosComplementarios(ByVal idPersona As Integer) As BusinessEntities.Persona_BE.TrabajadorBE
        Dim db As New SqlDatabase(General.Conexion())
        Dim sql As String = "select IDPERSONA, SECUENCIA, CODIGO_ESTADO, IDAREA, IDCARGO, IDEMPRESA, SALUDO_BIENVENIDA, SALUDO_DESPEDIDA, FOTO, GENERO, FECHA_INGRESO, " & _
                            "FECHA_EGRESO, IDAUDITORIA, USUARIO_CREACION, MAQUINA_CREACION, DIVISION, GERENCIA, FLAG_EGRESO, CODIGO_MARCA, IDSUCURSAL, IDSEDE , idmodalidad from M_PERSONAS_TRABAJADOR " & _
                            "where IDPERSONA = " & idPersona & ""
        Dim cmd = db.GetSqlStringCommand(sql)
        Dim dr As DbDataReader
        Dim myEntidad As New BusinessEntities.Persona_BE.TrabajadorBE
        Try
            cmd.CommandTimeout = 100000000
            dr = db.ExecuteReader(cmd)
            ' Using disposes the reader on every exit path, including the early Return inside the
            ' If.
            Using dr
                If dr.HasRows Then
                    ' Each row overwrites the same entity, so if several rows share IDPERSONA, the
                    ' values from the last row read are returned.
                    While dr.Read()
                        ' IIf evaluates both branches before choosing, which is harmless here
                        ' because reading dr(...) has no side effects. Each DBNull becomes 0, ""
                        ' or Nothing before assignment to the typed property.
                        myEntidad.IdPersona = IIf(IsDBNull(dr("IDPERSONA")), 0, dr("IDPERSONA"))
                        myEntidad.Secuencia = IIf(IsDBNull(dr("SECUENCIA")), 0, dr("SECUENCIA"))
                        myEntidad.CodigoEstado = IIf(IsDBNull(dr("CODIGO_ESTADO")), "", dr("CODIGO_ESTADO"))
                        myEntidad.IdArea = IIf(IsDBNull(dr("IDAREA")), 0, dr("IDAREA"))
                        myEntidad.IdCargo = IIf(IsDBNull(dr("IDCARGO")), 0, dr("IDCARGO"))
                        myEntidad.IdEmpresa = IIf(IsDBNull(dr("IDEMPRESA")), 0, dr("IDEMPRESA"))
                        myEntidad.SaludoBienvenida = IIf(IsDBNull(dr("SALUDO_BIENVENIDA")), "", dr("SALUDO_BIENVENIDA"))
                        myEntidad.SaludoDespedida = IIf(IsDBNull(dr("SALUDO_DESPEDIDA")), "", dr("SALUDO_DESPEDIDA"))
                        myEntidad.Genero = IIf(IsDBNull(dr("GENERO")), "", dr("GENERO"))
                        ' Nothing assigned to a Date property becomes Date.MinValue, and assigned
                        ' to a nullable date it stays null, so callers must check against
                        ' whichever the entity uses.
                        myEntidad.FechaIngreso = IIf(IsDBNull(dr("FECHA_INGRESO")), Nothing, dr("FECHA_INGRESO"))
                        myEntidad.FechaEgreso = IIf(IsDBNull(dr("FECHA_EGRESO")), Nothing, dr("FECHA_EGRESO"))
                        myEntidad.IdAuditoria = IIf(IsDBNull(dr("IDAUDITORIA")), 0, dr("IDAUDITORIA"))
                        myEntidad.UsuarioCreacion = IIf(IsDBNull(dr("USUARIO_CREACION")), "", dr("USUARIO_CREACION"))
                        myEntidad.MaquinaCreacion = IIf(IsDBNull(dr("MAQUINA_CREACION")), "", dr("MAQUINA_CREACION"))
                        myEntidad.Division = IIf(IsDBNull(dr("DIVISION")), "", dr("DIVISION"))
                        myEntidad.Gerencia = IIf(IsDBNull(dr("GERENCIA")), "", dr("GERENCIA"))
                        myEntidad.Flag_Egreso = IIf(IsDBNull(dr("FLAG_EGRESO")), "", dr("FLAG_EGRESO"))
                        myEntidad.Sucursal = IIf(IsDBNull(dr("IDSUCURSAL")), 0, dr("IDSUCURSAL"))
                        ' CODIGO_MARCA defaults to 0 like the id columns, so a missing value
                        ' cannot be told apart from a stored 0.
                        myEntidad.Codigo_Marca = IIf(IsDBNull(dr("CODIGO_MARCA")), 0, dr("CODIGO_MARCA"))
                        myEntidad.IdSede = IIf(IsDBNull(dr("IDSEDE")), 0, dr("IDSEDE"))
                        myEntidad.IdModalidad = IIf(IsDBNull(dr("idmodalidad")), 0, dr("idmodalidad"))
                    End While
                    Return myEntidad
                End If
            End Using
            ' Reached when the query returns no rows, giving the same default-filled entity
            ' described above.
            Return myEntidad
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try
    End Function

End Class
