' Reads and updates rows of an asynchronous sales store and creates person records in a central
' database. Document headers wait with FLAG_GENERACION_COLAS 'NO' until
' ActualizaFlagGeneracionCola sets it to 'OK', which drops them from ListarVentasCabecera. Queue
' messages wait with validado 'NO' until one of the ActualizaValidacionCola methods sets 'OK',
' which removes them from the unvalidated listings. VerificarColaConCentral checks a message hash
' against a separate queue connection. NuevoPersona reuses an active person with the same identity
' number, or else inserts the person, type, client, contact and local rows in one transaction.
Imports System.Data.SqlClient
Imports System.Data
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlServerCe
Partial Public Class DocumentoVentaAsincronoDAO

    ''' <summary>
    ''' Returns the header rows whose queue generation is still pending, lowest IDTRANSACCION first.
    ''' A header keeps appearing on each call until ActualizaFlagGeneracionCola sets its flag to
    ''' 'OK'.
    ''' </summary>
    Public Function ListarVentasCabecera() As DataTable
        Dim sqlQuery As String
        sqlQuery = "select * from CABECERA_DOCUMENTO WITH (NOLOCK) WHERE FLAG_GENERACION_COLAS ='NO' ORDER BY IDTRANSACCION ASC"
        Try
            Dim cmd As System.Data.Common.DbCommand
            Dim db As New SqlDatabase(General.Conexion("ASINCRONO"))
            cmd = db.GetSqlStringCommand(sqlQuery)
            ' CommandTimeout is in seconds, so this very large value in effect removes the time
            ' limit for slow reads.
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' Only the message is carried into a new plain Exception, so callers lose the original
            ' exception type and stack trace.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists messages of one queue that are not yet validated, in IDORDER order. On an error it
    ''' raises the original exception.
    ''' </summary>
    Public Function ListarColasFaltante(prefijo As String) As DataTable
        Dim sqlQuery As String
        sqlQuery = "select [queue],txt from QUEUE_MQ WITH (NOLOCK) WHERE [queue]=@queue AND VALIDADO ='NO' ORDER BY IDORDER ASC"
        Try
            Dim cmd As System.Data.Common.DbCommand
            Dim db As New SqlDatabase(General.Conexion("ASINCRONO"))
            cmd = db.GetSqlStringCommand(sqlQuery)
            cmd.CommandTimeout = 100000000
            ' The queue name is the fixed base with prefijo appended. For example, prefijo "01"
            ' searches queue "venta_asincrona_slx01". A Nothing prefijo concatenates as empty and
            ' searches the bare base name.
            db.AddInParameter(cmd, "@queue", DbType.String, "venta_asincrona_slx" + prefijo)
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Returns "OK" when the central queue already holds a row with this IDHASH and "NO" when it
    ''' holds none. On an error the original exception is raised. A null IDHASH is
    ''' searched as "".
    ''' </summary>
    Public Function VerificarColaConCentral(IDHASH As String) As String
        Dim sqlQuery As String
        ' The table is named with its database and schema, so the lookup targets that database
        ' whatever the connection's default database is.
        sqlQuery = "SELECT IDHASH  FROM [torberio_queue].[dbo].[QUEUE_MQ] with (nolock)  where IDHASH=@IDHASH "

        Dim lTablas As String = ""
        Dim ResultadoVal As String
        ResultadoVal = ""
        Try
            ' This connection comes from General.ConexionMQ, not from the "ASINCRONO" connection
            ' the other queue methods use.
            Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.ConexionMQ())
            Dim cmd As System.Data.Common.DbCommand
            cmd = db.GetSqlStringCommand(sqlQuery)
            cmd = db.GetSqlStringCommand(sqlQuery)
            cmd.CommandTimeout = 100000000
            db.AddInParameter(cmd, "@IDHASH", DbType.String, If(IDHASH, ""))
            Using dr As Common.DbDataReader = CType(db.ExecuteReader(cmd), System.Data.Common.DbDataReader)
                ' Only the existence of a row matters. HasRows answers that without reading any
                ' row, and each branch sets ResultadoVal, so the result is never left as "".
                If dr.HasRows Then
                    ResultadoVal = "OK"
                Else
                    ResultadoVal = "NO"
                End If
            End Using

            VerificarColaConCentral = ResultadoVal
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the unvalidated messages of one queue and one IDORDER in secuencial order, with
    ''' every column the validation step needs, including IDHASH for VerificarColaConCentral. A
    ''' Nothing cola is searched as "".
    ''' </summary>
    Public Function TraerDataSqlExpressxIdOrder(cola As String, IDORDER As String) As DataTable
        Dim cnEx As New SqlConnection
        Dim SqlQuery As String
        Dim da As SqlDataAdapter
        Dim dt As New DataTable

        SqlQuery = "SELECT [queue],[IDECOMMERCE],[IDORDER],[fecha],[tipo],[group],[txt],[idqueue],[estado],[MAQUINA],[validado],IDHASH " +
" FROM [QUEUE_MQ] with (nolock) where [validado] in ('NO') and [queue]=@cola and [IDORDER]=@IDORDER order by secuencial asc;"
        Try
            Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion("ASINCRONO"))
            Dim cmd As System.Data.Common.DbCommand
            cmd = db.GetSqlStringCommand(SqlQuery)
            cmd.CommandTimeout = 100000000
            db.AddInParameter(cmd, "@cola", DbType.String, If(cola, ""))
            db.AddInParameter(cmd, "@IDORDER", DbType.String, IDORDER)
            Return db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            ' Like the other readers, this wraps only the message in a new Exception, so the
            ' original type is lost.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the messages of every queue whose validado equals valor, in secuencial order. valor
    ''' is placed between quotes in the IN list; for example, "NO" gives in ('NO').
    ''' </summary>
    Public Function TraerDataSqlExpress(valor As String) As DataTable
        Dim cnEx As New SqlConnection
        Dim SqlQuery As String
        Dim da As SqlDataAdapter
        Dim dt As New DataTable

        SqlQuery = "SELECT [queue],[IDECOMMERCE],[IDORDER],[fecha],[tipo],[group],[txt],[idqueue],[estado],[MAQUINA],[validado],IDHASH " +
                " FROM [QUEUE_MQ] with (nolock) where [validado] in ('" + valor + "')  order by secuencial asc;"
        Try
            Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion("ASINCRONO"))
            Dim cmd As System.Data.Common.DbCommand
            cmd = db.GetSqlStringCommand(SqlQuery)
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            ' The failure is re-raised with only the original message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    '=============================================================PASO 1 =============
    Public Function ActualizaFlagGeneracionCola(IdTransaccion As Integer) As Boolean

        ' Marks one header as having its queues generated. ListarVentasCabecera filters on 'NO',
        ' so the row stops being listed after this runs.
        Dim comando As SqlCommand
        Dim connection As SqlConnection
        Dim da As SqlDataAdapter
        Dim dt As New DataTable
        Dim sqladapter As SqlDataAdapter
        Dim StrSql As String

        StrSql = ""

        connection = New SqlConnection
        ' IdTransaccion is an Integer, so the text holds only its digits. For example, 42 gives
        ' "WHERE IDTRANSACCION=42".
        StrSql = "update CABECERA_DOCUMENTO set FLAG_GENERACION_COLAS='OK' WHERE IDTRANSACCION=" & IdTransaccion
        Try
            connection.ConnectionString = General.Conexion("ASINCRONO")
            connection.Open()
            comando = New SqlCommand(StrSql, connection)
            comando.ExecuteNonQuery()
            ' True means only that the statement ran. The affected-row count is not checked, so an
            ' id that matches no header also returns True.
            Return True
        Catch ex As Exception
            ' Any exception, including a failure to open the connection, is swallowed and reported
            ' as False.
            Return False
        Finally
            ' Disposing in Finally closes the connection on both the success and the failure path.
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks every message of one queue and IDORDER as validated, whatever its group. Those rows
    ''' then leave ListarColasFaltante and TraerDataSqlExpressxIdOrder, which both filter on
    ''' validado 'NO'.
    ''' </summary>
    Public Function ActualizaValidacionColaEnServidorV2(queue As String, IDORDER As Decimal) As Boolean

        Dim comando As SqlCommand
        Dim connection As SqlConnection
        Dim da As SqlDataAdapter
        Dim dt As New DataTable
        Dim sqladapter As SqlDataAdapter
        Dim StrSql As String

        StrSql = ""

        connection = New SqlConnection
        StrSql = "update QUEUE_MQ set validado='OK' WHERE [queue]=@queue AND IDORDER=@IDORDER"
        Try
            connection.ConnectionString = General.Conexion("ASINCRONO")
            connection.Open()
            comando = New SqlCommand(StrSql, connection)
            comando.Parameters.AddWithValue("@queue", If(queue, ""))
            ' AddWithValue infers the parameter type from the Decimal, so IDORDER is sent as a
            ' numeric value. The three-argument overload sends it as a string.
            comando.Parameters.AddWithValue("@IDORDER", IDORDER)
            comando.ExecuteNonQuery()
            ' It returns True even when no row matched and False on any exception, the same
            ' contract as ActualizaFlagGeneracionCola.
            Return True
        Catch ex As Exception
            Return False
        Finally
            connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' This is the narrower form of ActualizaValidacionColaEnServidorV2: only rows that also match
    ''' the group are marked 'OK'.
    ''' </summary>
    Public Function ActualizaValidacionColaEnServidor(queue As String, IDORDER As String, group As String) As Boolean

        Dim comando As SqlCommand
        Dim connection As SqlConnection
        Dim da As SqlDataAdapter
        Dim dt As New DataTable
        Dim sqladapter As SqlDataAdapter
        Dim StrSql As String

        StrSql = ""

        connection = New SqlConnection
        StrSql = "update QUEUE_MQ set validado='OK' WHERE [queue]=@queue AND IDORDER=@IDORDER AND [group] =@group"
        Try
            connection.ConnectionString = General.Conexion("ASINCRONO")
            connection.Open()
            comando = New SqlCommand(StrSql, connection)
            comando.Parameters.AddWithValue("@queue", If(queue, ""))
            ' Nothing arguments are sent as "", so they match only rows whose column holds an
            ' empty string, not rows where it is NULL.
            comando.Parameters.AddWithValue("@IDORDER", If(IDORDER, ""))
            comando.Parameters.AddWithValue("@group", If(group, ""))
            comando.ExecuteNonQuery()
            ' The result is returned through the function name. The connection is then disposed in
            ' Finally either way.
            ActualizaValidacionColaEnServidor = True
        Catch ex As Exception
            ActualizaValidacionColaEnServidor = False
        Finally
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the idpersona for the identity in DAO.Identidad. It returns an existing active
    ''' person's id when one exists; otherwise it inserts a new person with a freshly allocated id
    ''' and returns that id.
    ''' </summary>
    Public Function NuevoPersona(ByVal DAO As DocumentoVentaAsincrono_BE, ByVal Tipo_Persona As Integer) As Integer
        ' Every statement in this method runs on the "CENTRAL" connection.
        Dim oDatabase_Orig As New SqlDatabase(General.Conexion("CENTRAL"))
        Dim cmd As System.Data.Common.DbCommand

        Dim M_Personas As New DocumentoVentaAsincrono_BE.MPersonasBE
        Dim MPersonasC As New DocumentoVentaAsincrono_BE.MPersonasContactoBE
        Dim MPersonasLocal As DocumentoVentaAsincrono_BE.MPersonasLocalBE

        Dim idPersona As Integer = 0
        Dim rpta As Integer = 0
        Try

            Using cn As Common.DbConnection = oDatabase_Orig.CreateConnection()
                cn.Open()

                Dim tx As Common.DbTransaction
                ' One transaction covers the lookup, the id allocation and every insert, so they
                ' commit together at the end or roll back together on error.
                tx = cn.BeginTransaction
                Dim SQLQuery As String = ""
                Try

                    ' Only active persons (CODIGO_ESTADO '01') count as existing. A Nothing
                    ' DAO.Identidad is searched as "".
                    SQLQuery = "select TOP 1 * from m_personas with(nolock) where CODIGO_ESTADO='01' and NUMERO_IDENTIDAD=@identidad"
                    cmd = oDatabase_Orig.GetSqlStringCommand(SQLQuery)
                    cmd.CommandTimeout = 100000000
                    oDatabase_Orig.AddInParameter(cmd, "@identidad", DbType.String, If(DAO.Identidad, ""))
                    ' Running through tx executes the reader on the transaction's connection,
                    ' which a connection with an open transaction requires.
                    Using dr As Common.DbDataReader = CType(oDatabase_Orig.ExecuteReader(cmd, tx), System.Data.Common.DbDataReader)
                        If dr.HasRows Then

                            ' TOP 1 limits the result to at most one row, so the loop assigns
                            ' idPersona once at most.
                            Do While dr.Read
                                idPersona = CType(dr("idpersona"), Integer)
                            Loop
                        Else
                            idPersona = 0
                        End If

                        dr.Close()
                    End Using
                    SQLQuery = ""
                    cmd.Dispose()

                    ' A nonzero idPersona means the person already exists. Control then goes to
                    ' the Else branch, which returns that id without inserting anything.
                    If idPersona = 0 Then

                        MPersonasLocal = New DocumentoVentaAsincrono_BE.MPersonasLocalBE
                        Dim Sucursal As New Sucursal_BE

                        ' The branch is looked up from the first person in DAO.MPersonas.
                        For Each M_Personas In DAO.MPersonas
                            ' Exiting on the first item leaves M_Personas holding the first
                            ' element. If DAO.MPersonas is empty, M_Personas stays the empty
                            ' MPersonasBE created above.
                            Exit For
                        Next
                        Dim UbicacionZona As Sucursal_BE.Sucursales_Ubicacion_BE = Nothing
                        Sucursal = Sucursal_DAO.traerSucursalPorID(M_Personas.idsucursal)

                        Dim Sucursal_Tipo As New Sucursal_BE.SucursalesTipo_BE
                        ' The branch type decides below whether the person's zone comes from the
                        ' branch location.
                        Sucursal_Tipo = Sucursal_DAO.TraerTipoSucursalBE(Sucursal.idtipo_sucursal)

                        ' Only when the branch type's flag is "S" are the zone and ubigeo copied.
                        ' Otherwise UbicacionZona stays Nothing and each person keeps its own
                        ' idzona.
                        If Sucursal_Tipo.flag_predomina_zona = "S" Then

                            Dim Ubicacion As New Sucursal_BE.Sucursales_Ubicacion_BE
                            Ubicacion = Sucursal_DAO.TraerUbicacionBE(M_Personas.idsucursal)

                            UbicacionZona = Ubicacion

                            MPersonasLocal.UBIGEO = Ubicacion.ubigeo
                            MPersonasLocal.IDZONA = Ubicacion.idzona

                        End If


                        'idpersona
                        SQLQuery = "SELECT TOP 1 idpersona FROM m_personas WITH (UPDLOCK, HOLDLOCK) ORDER BY idpersona DESC"
                        ' UPDLOCK with HOLDLOCK keeps the lock on the highest id until the
                        ' transaction ends, so a concurrent caller blocks here instead of reading
                        ' the same maximum.
                        cmd = oDatabase_Orig.GetSqlStringCommand(SQLQuery)
                        cmd.CommandTimeout = 100000000
                        Using dr As Common.DbDataReader = CType(oDatabase_Orig.ExecuteReader(cmd, tx), System.Data.Common.DbDataReader)
                            If dr.HasRows Then

                                Do While dr.Read
                                    ' The next id is the current maximum plus one; for example, a
                                    ' maximum of 1500 gives 1501. An empty table gives 1.
                                    idPersona = dr("idpersona") + 1
                                Loop
                            Else
                                idPersona = 1
                            End If

                            dr.Close()
                        End Using
                        SQLQuery = ""
                        cmd.Dispose()

                        Dim res As Integer = 0

                        For Each M_Personas In DAO.MPersonas
                            ' When the branch location applies, its zone overrides the idzona
                            ' supplied with the person.
                            If UbicacionZona IsNot Nothing Then M_Personas.idzona = UbicacionZona.idzona
                            SQLQuery = "INSERT INTO m_personas " +
                                       "(idpersona,persona,abreviado,apellido_paterno,apellido_materno,nombres," +
                                       "flag_pnatural,tipo_identidad,numero_identidad,direccion,telefono," +
                                       "telefono2,movil,contacto," +
                                       "flag_extranjero,codigo_pais,referencia,pagina_web," +
                                       "email1,email2,flag_multiple,flag_enviado,codigo_estado," +
                                       "nombre_comercial,codigo_forpag,direccion_entrega,minicodigo,ubigeo," +
                                       "cumpleanio,idcalificacion,flag_frecuencia,centro_costo,observacion ," +
                                       "idarea ,idmodulo ,flag_mailing, " +
                                       "idsucursal_referencia, usuario_creacion, maquina_creacion, fecha_creacion,IDAGENCIA,idzona, sexo, fecha_nacimiento, flag_fecha_nac  ) VALUES (" +
                                       "@idpersona,@persona,@abreviado,@apellido_paterno,@apellido_materno,@nombres," +
                                       "@flag_pnatural,@tipo_identidad,@numero_identidad,@direccion,@telefono," +
                                       "@telefono2,@movil,@contacto," +
                                       "@flag_extranjero,@codigo_pais,@referencia,@pagina_web," +
                                       "@email1,@email2,@flag_multiple,@flag_enviado,@codigo_estado," +
                                       "@nombre_comercial,@codigo_forpag,@direccion_entrega,@minicodigo,@ubigeo," +
                                       "@cumpleanio,@idcalificacion,@flag_frecuencia,@centro_costo,NULL ,NULL,NULL,@flag_mailing, " +
                                       "@idsucursal,@usuario_creacion,@maquina_creacion,getdate(), 0, " +
                                       "@idzona,@sexo,@fecha_nacimiento,@flag_fecha_nac); "


                            cmd = oDatabase_Orig.GetSqlStringCommand(SQLQuery)
                            cmd.CommandTimeout = 100000000
                            oDatabase_Orig.AddInParameter(cmd, "@idpersona", DbType.Int32, idPersona)
                            ' Nothing strings are stored as "" rather than NULL. The exceptions
                            ' are a few columns below and the literal NULLs for observacion,
                            ' idarea and idmodulo. IDAGENCIA is always 0, and fecha_creacion takes
                            ' the server time.
                            oDatabase_Orig.AddInParameter(cmd, "@persona", DbType.String, If(M_Personas.Persona, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@abreviado", DbType.String, If(M_Personas.Abreviado, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@apellido_paterno", DbType.String, If(M_Personas.Apellido_Paterno, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@apellido_materno", DbType.String, If(M_Personas.Apellido_Materno, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@nombres", DbType.String, If(M_Personas.Nombres, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@flag_pnatural", DbType.String, If(M_Personas.Flag_PNatural, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@tipo_identidad", DbType.String, If(M_Personas.Tipo_Identidad, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@numero_identidad", DbType.String, If(M_Personas.Numero_Identidad, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@direccion", DbType.String, If(M_Personas.Direccion, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@telefono", DbType.String, If(M_Personas.Telefono, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@telefono2", DbType.String, If(M_Personas.Telefono2, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@movil", DbType.String, If(M_Personas.Movil, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@contacto", DbType.String, If(M_Personas.Contacto, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@flag_extranjero", DbType.String, If(M_Personas.Flag_Extranjero, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@codigo_pais", DbType.String, If(M_Personas.Codigo_Pais, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@referencia", DbType.String, If(M_Personas.Referencia, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@pagina_web", DbType.String, If(M_Personas.Pagina_WEB, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@email1", DbType.String, If(M_Personas.EMail1, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@email2", DbType.String, If(M_Personas.EMail2, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@flag_multiple", DbType.String, If(M_Personas.Flag_Multiple, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@flag_enviado", DbType.String, If(M_Personas.Flag_Enviado, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@codigo_estado", DbType.String, If(M_Personas.Codigo_Estado, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@nombre_comercial", DbType.String, If(M_Personas.Nombre_Comercial, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@codigo_forpag", DbType.String, If(M_Personas.codigo_forpag, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@direccion_entrega", DbType.String, If(M_Personas.direccion_entrega, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@minicodigo", DbType.String, If(M_Personas.minicodigo, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@ubigeo", DbType.String, If(M_Personas.ubigeo, ""))
                            ' An empty cumpleanio and an idcalificacion of 0 are both stored as
                            ' NULL rather than as "" or 0.
                            oDatabase_Orig.AddInParameter(cmd, "@cumpleanio", DbType.String, IIf(M_Personas.cumpleanio = "", DBNull.Value, M_Personas.cumpleanio))
                            oDatabase_Orig.AddInParameter(cmd, "@idcalificacion", DbType.String, IIf(M_Personas.idcalificacion = 0, DBNull.Value, CType(M_Personas.idcalificacion, String)))
                            oDatabase_Orig.AddInParameter(cmd, "@flag_frecuencia", DbType.String, If(M_Personas.flag_frecuencia, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@centro_costo", DbType.String, If(M_Personas.centro_costo, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@flag_mailing", DbType.String, If(M_Personas.flag_mailing, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@idsucursal", DbType.String, If(CType(M_Personas.idsucursal, String), ""))
                            oDatabase_Orig.AddInParameter(cmd, "@usuario_creacion", DbType.String, If(DAO.Usuario_Creacion, ""))
                            oDatabase_Orig.AddInParameter(cmd, "@maquina_creacion", DbType.String, If(DAO.Maquina_creacion, ""))
                            ' Comparing with Nothing treats the type's default as absent, so an
                            ' unset idzona is stored as NULL.
                            oDatabase_Orig.AddInParameter(cmd, "@idzona", DbType.String, IIf(M_Personas.idzona = Nothing, DBNull.Value, M_Personas.idzona))
                            oDatabase_Orig.AddInParameter(cmd, "@sexo", DbType.String, If(M_Personas.sexo, ""))
                            ' Only the date part of fecha_nac is passed; the time is stripped
                            ' before formatting.
                            oDatabase_Orig.AddInParameter(cmd, "@fecha_nacimiento", DbType.String, Definiciones.MiFecha(M_Personas.fecha_nac.Date))
                            oDatabase_Orig.AddInParameter(cmd, "@flag_fecha_nac", DbType.String, If(M_Personas.flag_fecha_nac, ""))
                            oDatabase_Orig.ExecuteNonQuery(cmd, tx)

                            ' The Integer Tipo_Persona is written as quoted text; for example, 1
                            ' gives '1'.
                            SQLQuery = "INSERT INTO m_personas_tipo (idpersona,tipo_persona) VALUES (" + CType(idPersona, String) + ",'" + CType(Tipo_Persona, String) + "'); "
                            cmd = oDatabase_Orig.GetSqlStringCommand(SQLQuery)
                            cmd.CommandTimeout = 100000000
                            res = oDatabase_Orig.ExecuteNonQuery(cmd, tx)

                            ' Type 1 also gets a row in m_personas_clientes, so res then holds
                            ' that insert's count rather than the type insert's.
                            If Tipo_Persona = 1 Then
                                SQLQuery = "insert into m_personas_clientes(idpersona) values(" & CType(idPersona, String) & ");"
                                cmd = oDatabase_Orig.GetSqlStringCommand(SQLQuery)
                                cmd.CommandTimeout = 100000000
                                res = oDatabase_Orig.ExecuteNonQuery(cmd, tx)
                            End If

                        Next
                        ' res holds the row count of the last insert in the loop. If DAO.MPersonas
                        ' is empty, no insert runs and res stays 0. Nothing is then committed, and
                        ' the function ends returning 0.
                        If res > 0 Then

                            'Contacto
                            Dim comandR As String = ""
                            Dim comandW As String = ""
                            Dim comandInsertMaestroPersonas As String = ""
                            Dim SqlQueryLocal As String = ""
                            Dim SqlQueryMPersonasLocal As String = ""
                            Dim cmdLocal As Common.DbCommand
                            Dim cmdLocalLocal As Common.DbCommand
                            Dim corr As String = ""
                            ' All contact and local inserts go into one batch on this command, run
                            ' once at the end. @idpersona is shared by every statement in it.
                            cmdLocalLocal = cn.CreateCommand()
                            oDatabase_Orig.AddInParameter(cmdLocalLocal, "@idpersona", DbType.Int32, idPersona)
                            For Each MPersonasC In DAO.MPersonasContacto

                                ' rpta numbers each contact's parameters so their names stay
                                ' distinct; for example, the second contact uses @secuencia2 and
                                ' @contacto2. Every contact row gets codigo_estado '01'.
                                rpta = rpta + 1

                                SqlQueryLocal = SqlQueryLocal + "INSERT INTO m_personas_contacto (" +
                                                "idpersona,secuencia," +
                                                "contacto,email1," +
                                                "email2,codigo_estado," +
                                                "telefono,celular," +
                                                "telefono2,direccion," +
                                                "cargo,nextel,ciudad,flag_compras) " +
                                                 "VALUES (@idpersona,@secuencia" & rpta &
                                                 ",@contacto" & rpta & ",@email1" & rpta &
                                                 ",@email2" & rpta & ",'01'," &
                                                 "@telefono" & rpta & ",@celular" & rpta &
                                                 ",@telefono2" & rpta & ",@direccion" & rpta &
                                                 ",@cargo" & rpta & ",@nextel" & rpta &
                                                 ",@ciudad" & rpta & ",@flag_compras" & rpta & "); "

                                oDatabase_Orig.AddInParameter(cmdLocalLocal, "@secuencia" & rpta, DbType.String, If(MPersonasC.Secuencia, ""))
                                oDatabase_Orig.AddInParameter(cmdLocalLocal, "@contacto" & rpta, DbType.String, If(MPersonasC.Contacto, ""))
                                oDatabase_Orig.AddInParameter(cmdLocalLocal, "@email1" & rpta, DbType.String, If(MPersonasC.Email1, ""))
                                oDatabase_Orig.AddInParameter(cmdLocalLocal, "@email2" & rpta, DbType.String, If(MPersonasC.Email2, ""))
                                oDatabase_Orig.AddInParameter(cmdLocalLocal, "@telefono" & rpta, DbType.String, If(MPersonasC.Telefono, ""))
                                oDatabase_Orig.AddInParameter(cmdLocalLocal, "@celular" & rpta, DbType.String, If(MPersonasC.Celular, ""))
                                oDatabase_Orig.AddInParameter(cmdLocalLocal, "@telefono2" & rpta, DbType.String, If(MPersonasC.Telefono2, ""))
                                oDatabase_Orig.AddInParameter(cmdLocalLocal, "@direccion" & rpta, DbType.String, If(MPersonasC.Direccion, ""))
                                oDatabase_Orig.AddInParameter(cmdLocalLocal, "@cargo" & rpta, DbType.String, If(MPersonasC.Cargo, ""))
                                oDatabase_Orig.AddInParameter(cmdLocalLocal, "@nextel" & rpta, DbType.String, If(MPersonasC.Nextel, ""))
                                oDatabase_Orig.AddInParameter(cmdLocalLocal, "@ciudad" & rpta, DbType.String, If(MPersonasC.Ciudad, ""))
                                ' A Flag_Compras of Nothing is stored as "N" instead of "".
                                oDatabase_Orig.AddInParameter(cmdLocalLocal, "@flag_compras" & rpta, DbType.String, IIf(MPersonasC.Flag_Compras = Nothing, "N", MPersonasC.Flag_Compras))

                            Next

                            '''INSERTAR EN LOCALES DE MPERSONAS
                            If Not IsNothing(MPersonasLocal) Then
                                SqlQueryLocal = SqlQueryLocal + " INSERT INTO M_PERSONAS_LOCALES (idpersona,idzona,ubigeo) VALUES (@idpersona,@idzona_local,@ubigeo_local); "
                                oDatabase_Orig.AddInParameter(cmdLocalLocal, "@idzona_local", DbType.String, If(MPersonasLocal.IDZONA, ""))
                                oDatabase_Orig.AddInParameter(cmdLocalLocal, "@ubigeo_local", DbType.String, If(MPersonasLocal.UBIGEO, ""))

                            End If

                            ' The batch is not empty whenever the locales row was appended, which
                            ' this path always does, so the batch runs even with no contacts.
                            If SqlQueryLocal <> "" Then
                                cmdLocalLocal.CommandText = SqlQueryLocal
                                cmdLocalLocal.CommandTimeout = 100000000
                                ' The batch runs inside tx, so a failed contact or local insert
                                ' also undoes the person insert.
                                oDatabase_Orig.ExecuteNonQuery(cmdLocalLocal, tx)
                            End If

                            ' The commit comes only after every insert has succeeded, and the new
                            ' id is then returned.
                            tx.Commit()
                            NuevoPersona = idPersona
                            Exit Function
                        End If
                    Else
                        NuevoPersona = idPersona
                        Exit Function
                    End If

                Catch ex As Exception
                    ' Any failure after the transaction began rolls back all inserts. It is then
                    ' re-raised with only its message.
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' This outer handler also covers failures to create or open the connection, which
            ' happen before the transaction exists. It wraps the message again, so callers see
            ' only the text of the first failure.
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
