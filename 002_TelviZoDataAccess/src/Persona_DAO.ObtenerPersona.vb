' Reads person-related rows from SQL Server through Enterprise Library's SqlDatabase and maps them
' either into business entities or into DataTables. Each method builds its own query text, with
' the integer id appended where there is one, and opens a fresh SqlDatabase from
' General.Conexion(). Single-record methods stream rows through a DbDataReader and replace
' database NULLs with per-column defaults; when no row matches, they return a new entity instead
' of Nothing. Failures are rethrown as a plain Exception that carries only the original message.
' The methods share no state and need no particular call order.
Imports System.Data
Imports TelviZo.BusinessEntities
Partial Public Class Persona_DAO

    ''' <summary>
    ''' Returns the sales-channel settings of one client. When no row exists, Idpersona is set to 0,
    ''' so callers can treat Idpersona = 0 as "not found"; the other fields keep the values a new
    ''' ClienteCanalVenta starts with.
    ''' </summary>
    Public Shared Function traerCanalCliente(ByVal IdPersona As Integer) As Persona_BE.ClienteCanalVenta

        ' IdPersona is an Integer, so it is appended as a plain number. For example, 57 gives "...
        ' WHERE idpersona=57".
        Dim query As String = "SELECT idcanal,idpersona,idlista,idprecio, flag_requiere_ubigeo  FROM m_personas_clientes_canal_venta with (nolock) WHERE idpersona=" & IdPersona
        Dim _SqlDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        Dim _DbCommand As System.Data.Common.DbCommand = _SqlDatabase.GetSqlStringCommand(query)

        Dim Obj_Persona_BE As New Persona_BE.ClienteCanalVenta
        Try

            _DbCommand.CommandTimeout = 100000000
            Using dr As Common.DbDataReader = _SqlDatabase.ExecuteReader(_DbCommand)
                If dr.HasRows Then
                    ' Every Read overwrites all five fields, so if several channel rows exist for
                    ' the person, the last row read is the one returned.
                    While dr.Read
                        ' NULL numeric columns become 0. The flag column below instead defaults to
                        ' "N".
                        Obj_Persona_BE.Idpersona = IIf(IsDBNull(dr("idpersona")), 0, dr("idpersona"))
                        Obj_Persona_BE.Idcanal = IIf(IsDBNull(dr("idcanal")), 0, dr("idcanal"))
                        Obj_Persona_BE.Idlista = IIf(IsDBNull(dr("idlista")), 0, dr("idlista"))
                        Obj_Persona_BE.Idprecio = IIf(IsDBNull(dr("idprecio")), 0, dr("idprecio"))
                        Obj_Persona_BE.flag_requiere_ubigeo = IIf(IsDBNull(dr("flag_requiere_ubigeo")), "N", dr("flag_requiere_ubigeo"))

                    End While
                    ' Returning inside the Using block still disposes the reader before control
                    ' leaves the method.
                    Return Obj_Persona_BE
                End If
            End Using
            ' Reached only when the query returned no rows.
            Obj_Persona_BE.Idpersona = 0
            Return Obj_Persona_BE
        Catch ex As Exception
            ' Callers receive a new plain Exception whose Message is the original one. The
            ' original exception type is not kept.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns every row of m_personas with four columns and no filter. ExecuteDataSet loads the
    ''' whole result into memory, and only its first table is returned. An empty table comes back
    ''' when there are no rows.
    ''' </summary>
    Public Shared Function ListarTodosLight() As DataTable
        Dim dt As New DataTable
        Dim query As String = "SELECT idpersona,persona, numero_identidad,direccion FROM m_personas WITH (NOLOCK) "
        Dim _SqlDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        Dim _DbCommand As System.Data.Common.DbCommand = _SqlDatabase.GetSqlStringCommand(query)
        Try
            _DbCommand.CommandTimeout = 100000000
            dt = _SqlDatabase.ExecuteDataSet(_DbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' The Finally block disposes the command on both the success and the error path. The
            ' DataTable already filled is returned unaffected.
            _DbCommand.Dispose()
        End Try
        Return dt

    End Function

    ''' <summary>
    ''' Same shape as ListarTodosLight but limited to persons with codigo_estado '01' that have at
    ''' least one m_personas_tipo row with tipo_persona = 2. The IN subquery keeps each person to
    ''' one row even if they have several matching type rows.
    ''' </summary>
    Public Shared Function ListarTodosProveedoresLight() As DataTable
        Dim dt As New DataTable
        Dim query As String = "SELECT idpersona,persona, numero_identidad,direccion FROM m_personas WITH (NOLOCK) where codigo_estado = '01' and idpersona in ( select idpersona from m_personas_tipo with (nolock) where tipo_persona = 2 ) "

        Dim _SqlDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        Dim _DbCommand As System.Data.Common.DbCommand = _SqlDatabase.GetSqlStringCommand(query)
        Try
            _DbCommand.CommandTimeout = 100000000
            dt = _SqlDatabase.ExecuteDataSet(_DbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            _DbCommand.Dispose()
        End Try
        Return dt

    End Function

    ''' <summary>
    ''' Loads the full record of one person, including geography codes and birthday parts derived in
    ''' SQL.
    ''' </summary>
    Public Shared Function Obtener(ByVal IdPersona As Integer) As Persona_BE

        ' When ubigeo is non-empty, the country code is read from the matching
        ' m_ubicacion_geografica row. The department is the TIPO_UBIGEO 1 row whose
        ' CODIGO_UBIGEO_REAL shares its first two characters, and the city is the TIPO_UBIGEO 2
        ' row sharing the first four. For example, a real code "150101" matches department codes
        ' starting "15" and city codes starting "1501". An empty or NULL ubigeo yields 0 for all
        ' three.
        Dim query As String = "SELECT idpersona,persona,apellido_paterno,apellido_materno,nombres,flag_pnatural,tipo_identidad,numero_identidad,direccion,telefono,movil,contacto,flag_extranjero,codigo_pais,referencia,email1,flag_multiple,codigo_estado,idauditoria,nombre_comercial,codigo_forpag,idsucursal,direccion_entrega,minicodigo,ubigeo " _
                            & ",codigo_ubigeo_pais=(case when isnull(ubigeo,'')<>'' then (select codigo_pais from m_ubicacion_geografica with (nolock) where CODIGO_UBIGEO=ubigeo)  else 0 end) " _
                            & ",codigo_ubigeo_Dpto=(case when isnull(ubigeo,'')<>'' then (select codigo_ubigeo from m_ubicacion_geografica with (nolock) where TIPO_UBIGEO =1 and substring(CODIGO_UBIGEO_REAL,1,2)=SUBSTRING((select CODIGO_UBIGEO_REAL from m_ubicacion_geografica with (nolock) where CODIGO_UBIGEO=ubigeo),1,2))  else 0 end) " _
                            & ",codigo_ubigeo_ciudad=(case when isnull(ubigeo,'')<>''then (select codigo_ubigeo from m_ubicacion_geografica with (nolock) where TIPO_UBIGEO =2 and substring(CODIGO_UBIGEO_REAL,1,4)=SUBSTRING((select CODIGO_UBIGEO_REAL from m_ubicacion_geografica with (nolock) where CODIGO_UBIGEO=ubigeo),1,4)) else 0 end) " _
                            & ",codigo_ubigeo_distrito=ubigeo " _
                            & ",cumpleanio_dia=(case when isnull(cumpleanio,'')<>'' then (substring(cumpleanio,1,2)) else '00' end) " _
                            & ",cumpleanio_mes=(case when isnull(cumpleanio,'')<>'' then (substring(cumpleanio,3,2)) else '00' end) " _
                            & ",idcalificacion " _
                            & ",flag_frecuencia " _
                            & ",observacion " _
                            & ",idzona   " _
                            & ",idarea " _
                            & ",idmodulo " _
                            & ",centro_costo " _
                            & ",flag_mailing=(case when flag_mailing='' then 'S' else flag_mailing end) " _
                            & ",IDAGENCIA , sexo, fecha_nacimiento, flag_fecha_nac FROM m_personas WITH (NOLOCK) WHERE idpersona=" & IdPersona
        Dim _SqlDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        Dim _DbCommand As System.Data.Common.DbCommand = _SqlDatabase.GetSqlStringCommand(query)
        Dim Obj_Persona_BE As New Persona_BE

        Try

            ' An id of zero or below skips the database call entirely and returns a blank entity
            ' with IdPersona 0.
            If IdPersona > 0 Then
                _DbCommand.CommandTimeout = 100000000
                Using dr As Common.DbDataReader = _SqlDatabase.ExecuteReader(_DbCommand)
                    If dr.HasRows Then
                        ' A single row is expected. If more come back, the last one read fills the
                        ' entity.
                        While dr.Read
                            Obj_Persona_BE.IdPersona = IIf(IsDBNull(dr("idpersona")), 0, dr("idpersona"))
                            Obj_Persona_BE.Persona = IIf(IsDBNull(dr("persona")), "", dr("persona"))
                            Obj_Persona_BE.Apellido_Paterno = IIf(IsDBNull(dr("apellido_paterno")), "", dr("apellido_paterno"))
                            Obj_Persona_BE.Apellido_Materno = IIf(IsDBNull(dr("apellido_materno")), "", dr("apellido_materno"))
                            Obj_Persona_BE.Nombres = IIf(IsDBNull(dr("nombres")), "", dr("nombres"))
                            ' NULL defaults differ by column. Flag_PNatural, flag_mailing and
                            ' flag_fecha_nac fall back to "S", most other flags to "N", and
                            ' Tipo_Identidad and Codigo_Estado to "01".
                            Obj_Persona_BE.Flag_PNatural = IIf(IsDBNull(dr("flag_pnatural")), "S", dr("flag_pnatural"))
                            Obj_Persona_BE.Tipo_Identidad = IIf(IsDBNull(dr("tipo_identidad")), "01", dr("tipo_identidad"))
                            Obj_Persona_BE.Numero_Identidad = IIf(IsDBNull(dr("numero_identidad")), "", dr("numero_identidad"))
                            Obj_Persona_BE.Direccion = IIf(IsDBNull(dr("direccion")), "", dr("direccion"))
                            Obj_Persona_BE.Telefono = IIf(IsDBNull(dr("telefono")), "", dr("telefono"))
                            Obj_Persona_BE.Movil = IIf(IsDBNull(dr("movil")), "", dr("movil"))
                            Obj_Persona_BE.Contacto = IIf(IsDBNull(dr("contacto")), "", dr("contacto"))
                            Obj_Persona_BE.Flag_Extranjero = IIf(IsDBNull(dr("flag_extranjero")), "N", dr("flag_extranjero"))
                            Obj_Persona_BE.Codigo_Pais = IIf(IsDBNull(dr("codigo_pais")), 0, dr("codigo_pais"))
                            Obj_Persona_BE.Referencia = IIf(IsDBNull(dr("referencia")), "", dr("referencia"))
                            Obj_Persona_BE.EMail1 = IIf(IsDBNull(dr("email1")), "", dr("email1"))
                            Obj_Persona_BE.Flag_Multiple = IIf(IsDBNull(dr("flag_multiple")), "N", dr("flag_multiple"))
                            Obj_Persona_BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado"))
                            Obj_Persona_BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                            Obj_Persona_BE.Nombre_Comercial = IIf(IsDBNull(dr("nombre_comercial")), "", dr("nombre_comercial"))
                            Obj_Persona_BE.Codigo_forpag = IIf(IsDBNull(dr("codigo_forpag")), "", dr("codigo_forpag"))
                            Obj_Persona_BE.Idsucursal = IIf(IsDBNull(dr("idsucursal")), 0, dr("idsucursal"))
                            Obj_Persona_BE.Direccion_entrega = IIf(IsDBNull(dr("direccion_entrega")), "", dr("direccion_entrega"))
                            Obj_Persona_BE.Minicodigo = IIf(IsDBNull(dr("minicodigo")), "", dr("minicodigo"))
                            Obj_Persona_BE.Ubigeo = IIf(IsDBNull(dr("ubigeo")), "", dr("ubigeo"))
                            ' The geography subqueries return NULL when no matching row exists,
                            ' and that NULL is mapped to 0 here.
                            Obj_Persona_BE.Codigo_ubigeo_pais = IIf(IsDBNull(dr("codigo_ubigeo_pais")), 0, dr("codigo_ubigeo_pais"))
                            Obj_Persona_BE.codigo_ubigeo_Departamento = IIf(IsDBNull(dr("codigo_ubigeo_Dpto")), 0, dr("codigo_ubigeo_Dpto"))
                            Obj_Persona_BE.Codigo_ubigeo_ciudad = IIf(IsDBNull(dr("codigo_ubigeo_ciudad")), 0, dr("codigo_ubigeo_ciudad"))
                            Obj_Persona_BE.Codigo_ubigeo_distrito = IIf(IsDBNull(dr("codigo_ubigeo_distrito")), 0, dr("codigo_ubigeo_distrito"))
                            ' The SQL splits cumpleanio positionally: characters 1–2 give the day
                            ' and 3–4 the month. For example, "2507" gives day "25" and month
                            ' "07", and an empty value gives "00" for both.
                            Obj_Persona_BE.Cumpleanio_dia = IIf(IsDBNull(dr("cumpleanio_dia")), "00", dr("cumpleanio_dia"))
                            Obj_Persona_BE.Cumpleanio_mes = IIf(IsDBNull(dr("cumpleanio_mes")), "00", dr("cumpleanio_mes"))
                            ' Idcalificacion defaults to 1, not 0, when the column is NULL.
                            Obj_Persona_BE.Idcalificacion = IIf(IsDBNull(dr("idcalificacion")), 1, dr("idcalificacion"))
                            Obj_Persona_BE.Flag_frecuencia = IIf(IsDBNull(dr("flag_frecuencia")), "N", dr("flag_frecuencia"))
                            Obj_Persona_BE.observacion = IIf(IsDBNull(dr("observacion")), "", dr("observacion"))
                            ' These three ids fall back to an empty string rather than 0.
                            Obj_Persona_BE.idzona = IIf(IsDBNull(dr("idzona")), "", dr("idzona"))
                            Obj_Persona_BE.idarea = IIf(IsDBNull(dr("idarea")), "", dr("idarea"))
                            Obj_Persona_BE.idmodulo = IIf(IsDBNull(dr("idmodulo")), "", dr("idmodulo"))
                            Obj_Persona_BE.centro_costo = IIf(IsDBNull(dr("centro_costo")), 0, dr("centro_costo"))
                            ' The SQL already turns an empty flag_mailing into 'S', and this line
                            ' turns NULL into "S", so both missing forms read as "S".
                            Obj_Persona_BE.flag_mailing = IIf(IsDBNull(dr("flag_mailing")), "S", dr("flag_mailing"))
                            Obj_Persona_BE.IDAGENCIA = IIf(IsDBNull(dr("IDAGENCIA")), 0, dr("IDAGENCIA"))
                            Obj_Persona_BE.Sexo = IIf(IsDBNull(dr("sexo")), "", dr("sexo"))
                            ' A NULL birth date is passed on as Nothing rather than as a
                            ' placeholder date.
                            Obj_Persona_BE.fecha_nac = IIf(IsDBNull(dr("fecha_nacimiento")), Nothing, dr("fecha_nacimiento"))
                            Obj_Persona_BE.flag_fecha_nac = IIf(IsDBNull(dr("flag_fecha_nac")), "S", dr("flag_fecha_nac"))
                        End While
                        Return Obj_Persona_BE
                    End If
                End Using
            Else
                Obj_Persona_BE.IdPersona = 0
            End If
            ' Reached when the id is zero or below, or when no row matched. In the second case
            ' IdPersona was never assigned, so it holds whatever a new Persona_BE starts with.
            Return Obj_Persona_BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns only the delivery address that m_personas_proveedores stores for the supplier. If
    ''' several rows match, the last row read wins.
    ''' </summary>
    Public Shared Function Obtener_Proveedor(ByVal IdPersona As Integer) As Persona_BE.ProveedorBE

        Dim query As String = "SELECT direccion_entrega FROM m_personas_proveedores  WITH (NOLOCK) WHERE idpersona=" & IdPersona
        Dim _SqlDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        Dim _DbCommand As System.Data.Common.DbCommand = _SqlDatabase.GetSqlStringCommand(query)
        Dim Obj_Persona_BE As New Persona_BE.ProveedorBE
        Try
            _DbCommand.CommandTimeout = 100000000
            Using dr As Common.DbDataReader = _SqlDatabase.ExecuteReader(_DbCommand)
                If dr.HasRows Then
                    While dr.Read
                        Obj_Persona_BE.Direccion_Entrega = IIf(IsDBNull(dr("direccion_entrega")), "", dr("direccion_entrega"))
                    End While
                    Return Obj_Persona_BE
                End If
            End Using
            ' With no matching row, the address is set to an empty string, so callers never
            ' receive Nothing in Direccion_Entrega.
            Obj_Persona_BE.Direccion_Entrega = ""
            Return Obj_Persona_BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
