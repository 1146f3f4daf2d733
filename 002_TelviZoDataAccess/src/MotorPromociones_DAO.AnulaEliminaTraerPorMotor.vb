' Runs SQL Server reads, a cancel and a delete against the PROMOCION_MOTOR_* tables, all keyed by
' IDMOTOR, through the Enterprise Library SqlDatabase wrapper built from General.Conexion(). Anula
' and Eliminar each open their own connection and transaction, commit only when the statement
' reports affected rows, and dispose the connection in a Finally block. Every Traer* method runs
' one parameterized SELECT with NOLOCK and returns the first table of the DataSet, or the entity
' that Util.llenaEntidad fills from it. Nothing is shared between calls, so they can be made in
' any order. Every failure is rethrown as a plain Exception that carries only the original
' message.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary


Partial Public Class MotorPromociones_DAO

    ''' <summary>
    ''' Marks the header row of IdMotor with CODIGO_ESTADO '05' and stamps it with an audit id,
    ''' inside one transaction with the audit records. Returns True only when the audit movement is
    ''' logged and at least one header row is updated. Passing IdAuditoria = 0 makes the method
    ''' create a new audit header first.
    ''' </summary>
    Public Function Anula(ByVal IdMotor As Integer, ByVal IdAuditoria As Integer) As Boolean

        Dim accesoDatos As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion())
        Dim sSQL As String
        Dim ComandoSQL As Common.DbCommand

        Dim Connection As Common.DbConnection
        Dim trans As Common.DbTransaction
        ' The outer Try only rewraps failures from CreateConnection, Open and BeginTransaction.
        ' Errors raised after the transaction starts are rolled back by the inner Catch and then
        ' pass through here.
        Try

            Connection = accesoDatos.CreateConnection()
            Try
                Connection.Open()
                trans = Connection.BeginTransaction()
                Try

                    ' Zero means the caller has no audit record yet. Auditoria_DAO.Nuevo creates
                    ' one for the PROMOCION_MOTOR_CABECERA table on the same transaction, so a
                    ' later rollback discards it too.
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("PROMOCION_MOTOR_CABECERA", trans)
                    End If

                    ' A non-positive id, whether passed in or returned by Nuevo, skips every write
                    ' and falls through to Return False.
                    If IdAuditoria > 0 Then
                        ' The Anula movement is logged before the UPDATE. If the movement is not
                        ' recorded, the header is left untouched.
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, AccionDocumentos.Anula, "", trans) Then

                            ' Only the header table changes. Child rows keyed by the same IDMOTOR
                            ' stay as they are, and the new IDAUDITORIA ties the row to the
                            ' movement just logged.
                            sSQL = "UPDATE PROMOCION_MOTOR_CABECERA" & vbCrLf & _
                                  " SET IDAUDITORIA = @1," & vbCrLf & _
                                  " CODIGO_ESTADO = '05' " & vbCrLf & _
                                  " WHERE IDMOTOR = @2"
                            ComandoSQL = accesoDatos.GetSqlStringCommand(sSQL)
                            ComandoSQL.CommandTimeout = 100000000

                            ComandoSQL.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                            ComandoSQL.Parameters("@1").Value = IdAuditoria
                            ComandoSQL.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
                            ComandoSQL.Parameters("@2").Value = IdMotor

                            ' A missing IDMOTOR updates 0 rows, so the transaction is not
                            ' committed and the method returns False.
                            If accesoDatos.ExecuteNonQuery(ComandoSQL, trans) >= 1 Then
                                trans.Commit()
                                Return True
                            End If
                        End If
                    End If

                    ' This path neither commits nor rolls back. The open transaction ends with the
                    ' connection that Finally disposes, so the audit rows written above are not
                    ' kept.
                    Return False

                Catch ex As Exception
                    ' Rolls back the audit header, the movement and the UPDATE together, so no
                    ' partial cancel stays in the database.
                    trans.Rollback()
                    ' The new Exception keeps only the message. Callers lose the original
                    ' exception type, such as SqlException, and its stack trace.
                    Throw New Exception(ex.Message)
                End Try

            Finally
                ' Disposal runs on every exit, including the Return statements inside the inner
                ' Try.
                If Not Connection Is Nothing Then Connection.Dispose()
            End Try
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Physically deletes a motor's rows from seven child tables and its header, as one batch in
    ''' one transaction. Returns True when the batch removed any row at all.
    ''' </summary>
    Public Function Eliminar(ByVal idMotor As Integer) As Boolean

        Dim accesoDatos As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion())
        Dim sSQL As String
        Dim comando As Common.DbCommand

        Dim Connection As Common.DbConnection
        Dim transaccion As Common.DbTransaction
        Try

            Connection = accesoDatos.CreateConnection()
            Try
                Connection.Open()
                transaccion = Connection.BeginTransaction()
                Try


                    ' Child tables are cleared before PROMOCION_MOTOR_CABECERA, and all eight
                    ' statements share the single @1 parameter. Because they run as one batch, a
                    ' failure in any statement raises an error that the Catch rolls back.
                    sSQL = " DELETE PROMOCION_MOTOR_PARAMETROS_CARACTERISTICAS WHERE IDMOTOR = @1;" & vbCrLf & _
                           " DELETE PROMOCION_MOTOR_PARAMETROS WHERE IDMOTOR = @1;" & vbCrLf & _
                           " DELETE PROMOCION_MOTOR_SUCURSALES WHERE IDMOTOR = @1;" & vbCrLf & _
                           " DELETE PROMOCION_MOTOR_CATEGORIAS_LINEAS WHERE IDMOTOR = @1;" & vbCrLf & _
                           " DELETE PROMOCION_MOTOR_DNI WHERE IDMOTOR = @1;" & vbCrLf & _
                           " DELETE PROMOCION_MOTOR_MARCAS WHERE IDMOTOR = @1;" & vbCrLf & _
                           " DELETE PROMOCION_MOTOR_PRODUCTOS WHERE IDMOTOR = @1;" & vbCrLf & _
                           " DELETE FROM PROMOCION_MOTOR_CABECERA WHERE IDMOTOR = @1;"

                    comando = accesoDatos.GetSqlStringCommand(sSQL)
                    comando.CommandTimeout = 100000000

                    comando.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    comando.Parameters("@1").Value = idMotor

                    ' For a multi-statement batch, ExecuteNonQuery returns the sum of the affected
                    ' rows. For example, a motor with no header but three branch rows returns 3,
                    ' which commits and yields True.
                    If accesoDatos.ExecuteNonQuery(comando, transaccion) > 0 Then
                        transaccion.Commit()
                        Return True
                    Else
                        ' Nothing matched in any table, so the empty transaction is rolled back
                        ' explicitly and False tells the caller that the id was not found.
                        transaccion.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    ' Rolls back any deletes already run in the batch before rewrapping the error.
                    transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            Finally
                If Not Connection Is Nothing Then Connection.Dispose()
            End Try
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try


    End Function

    ''' <summary>
    ''' Loads a single header row into a MotorPromociones_BE by passing the result table to
    ''' Util.llenaEntidad. The entity created at declaration is what gets passed in, and whatever
    ''' llenaEntidad returns is what this method returns.
    ''' </summary>
    Public Function TraerPorID(ByVal id As Integer) As MotorPromociones_BE

        Dim sSQL As String
        Dim comando As Common.DbCommand
        Dim Motivo As New MotorPromociones_BE

        Dim resultados As New DataTable


        ' LTRIM strips leading spaces from CODIGO_ESTADO, so a stored ' 05' is compared as '05'
        ' downstream. The alias keeps the column name that the entity mapping looks for.
        sSQL = "SELECT PMC.IDMOTOR" & vbCrLf &
                   ", PMC.DESCRIPCION" & vbCrLf &
                   ", PMC.FECHA_INICIO" & vbCrLf &
                   ", PMC.FECHA_FIN" & vbCrLf &
                   ", LTRIM(PMC.CODIGO_ESTADO) as CODIGO_ESTADO " & vbCrLf &
                   ", PMC.IDAUDITORIA" & vbCrLf &
                   ", PMC.IDTIPO_PROMOCION" & vbCrLf &
                   " FROM PROMOCION_MOTOR_CABECERA PMC WITH (NOLOCK) " & vbCrLf &
                   " WHERE IDMOTOR=@1"

        Dim accesoDatos As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion())
        comando = accesoDatos.GetSqlStringCommand(sSQL)
        Try

            comando.CommandTimeout = 100000000

            comando.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            comando.Parameters("@1").Value = id

            ' Tables(0) is the only result set of this single SELECT. An unknown id gives an empty
            ' table rather than an error.
            resultados = accesoDatos.ExecuteDataSet(comando).Tables(0)

            ' The entity is filled from the DataTable. How columns map to properties, and what
            ' happens with zero rows, is up to Util.llenaEntidad.
            Motivo = Util.llenaEntidad(Motivo, resultados)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return Motivo

    End Function

    ''' <summary>
    ''' Returns the full parameter-flag rows of one motor. Callers read the columns by name, so the
    ''' aliases must stay as they are.
    ''' </summary>
    Public Function TraerParametros(ByVal idMotor As Integer) As DataTable

        Dim sSQL As String
        Dim comando As Common.DbCommand

        Dim resultados As New DataTable

        ' The flags from FLAG_LISTA_PRECIO_OFERTA onward are wrapped in ISNULL, so a NULL comes
        ' back as 'N', and CODIGO_VALE_GENERICO comes back non-null. The earlier flags,
        ' FLAG_CATEGORIAS through FLAG_GLOBAL, are returned raw and can arrive as DBNull.
        sSQL = "SELECT PMP.IDMOTOR" & vbCrLf &
               ", PMP.IDMOTOR_PARAMETRO" & vbCrLf &
               ", PMP.FLAG_CATEGORIAS" & vbCrLf &
               ", PMP.FLAG_ACUMULA_PUNTOS" & vbCrLf &
               ", PMP.FLAG_DNI" & vbCrLf &
               ", PMP.FLAG_LISTA_PRODUCTOS" & vbCrLf &
               ", PMP.FLAG_MARCA" & vbCrLf &
               ", PMP.FLAG_TEMPORADAS" & vbCrLf &
               ", PMP.FLAG_TIPOCOMPRA" & vbCrLf &
               ", PMP.FLAG_LISTA_NEGRA" & vbCrLf &
               ", PMP.FLAG_CONVENIOS" & vbCrLf &
               ", PMP.FLAG_TIPO_COMPRA" & vbCrLf &
               ", PMP.FLAG_GLOBAL" & vbCrLf &
               ", ISNULL(PMP.FLAG_LISTA_PRECIO_OFERTA,'N') AS FLAG_LISTA_PRECIO_OFERTA" & vbCrLf &
               ", ISNULL(PMP.FLAG_COMBO,'N') AS FLAG_COMBO" & vbCrLf &
               ", ISNULL(PMP.FLAG_MANUAL,'N') AS FLAG_MANUAL" & vbCrLf &
               ", ISNULL(PMP.FLAG_2DO_PRODUCTO,'N') AS FLAG_2DO_PRODUCTO" & vbCrLf &
               ", ISNULL(PMP.FLAG_LISTA_PRODUCTOS2,'N') AS FLAG_LISTA_PRODUCTOS2" & vbCrLf &
               ", ISNULL(PMP.FLAG_CATEGORIAS2,'N') AS FLAG_CATEGORIAS2" & vbCrLf &
               ", ISNULL(PMP.FLAG_GRATIS,'N') AS FLAG_GRATIS" & vbCrLf &
               ", ISNULL(PMP.FLAG_3GRUPOS,'N') AS FLAG_3GRUPOS" & vbCrLf &
               ", ISNULL(PMP.FLAG_VALE_AUTO,'N') AS FLAG_VALE_AUTO" & vbCrLf &
               ", ISNULL(PMP.FLAG_VALE_GENERICO,'N') AS FLAG_VALE_GENERICO" & vbCrLf &
               ", ISNULL(PMP.CODIGO_VALE_GENERICO,'') AS CODIGO_VALE_GENERICO" & vbCrLf &
               ", ISNULL(PMP.FLAG_REFERENCIAL,'N') AS FLAG_REFERENCIAL" & vbCrLf &
               " FROM PROMOCION_MOTOR_PARAMETROS PMP WITH (NOLOCK) " & vbCrLf &
               " WHERE PMP.IDMOTOR = @1"


        Dim accesoDatos As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion())
        comando = accesoDatos.GetSqlStringCommand(sSQL)
        Try

            comando.CommandTimeout = 100000000

            comando.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            comando.Parameters("@1").Value = idMotor

            ' NOLOCK lets this read see rows that other transactions have not yet committed, such
            ' as a motor still being saved.
            resultados = accesoDatos.ExecuteDataSet(comando).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultados

    End Function

    ''' <summary>
    ''' Returns the shorter, older column set of the parameters table, without FLAG_GLOBAL or any
    ''' ISNULL-defaulted flags.
    ''' </summary>
    Public Function TraerParametrosPorIdMotors(ByVal IdMotors As Integer) As DataTable

        Dim sSQL As String
        Dim comando As Common.DbCommand

        Dim resultados As New DataTable

        ' IdMotors is bound as a single Int, so IN (@1) matches exactly one IDMOTOR. For example,
        ' 42 behaves like IDMOTOR = 42.
        sSQL = "SELECT PMP.IDMOTOR" & vbCrLf &
                   ", PMP.IDMOTOR_PARAMETRO" & vbCrLf &
                   ", PMP.FLAG_CATEGORIAS" & vbCrLf &
                   ", PMP.FLAG_ACUMULA_PUNTOS" & vbCrLf &
                   ", PMP.FLAG_DNI" & vbCrLf &
                   ", PMP.FLAG_LISTA_PRODUCTOS" & vbCrLf &
                   ", PMP.FLAG_MARCA" & vbCrLf &
                   ", PMP.FLAG_TEMPORADAS" & vbCrLf &
                   ", PMP.FLAG_TIPOCOMPRA" & vbCrLf &
                   ", PMP.FLAG_LISTA_NEGRA" & vbCrLf &
                   ", PMP.FLAG_CONVENIOS" & vbCrLf &
                   ", PMP.FLAG_TIPO_COMPRA" & vbCrLf &
                   " FROM PROMOCION_MOTOR_PARAMETROS PMP WITH (NOLOCK) " & vbCrLf &
                   " WHERE PMP.IDMOTOR in (@1) "


        Dim accesoDatos As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion())
        comando = accesoDatos.GetSqlStringCommand(sSQL)
        Try

            comando.CommandTimeout = 100000000

            comando.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            comando.Parameters("@1").Value = IdMotors

            resultados = accesoDatos.ExecuteDataSet(comando).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultados

    End Function

    ''' <summary>
    ''' Returns the IDITEM rows attached to one parameter row, and both keys must match. For
    ''' example, (5, 2) returns only items stored under motor 5 and parameter 2.
    ''' </summary>
    Public Function TraerParametrosCaracteristicas(ByVal IdMotor As Integer, ByVal IdMotorParametro As Integer) As DataTable

        Dim sSQL As String
        Dim comando As Common.DbCommand

        Dim resultados As New DataTable

        sSQL = "SELECT PMPC.IDMOTOR" & vbCrLf &
                   ", PMPC.IDMOTOR_PARAMETRO" & vbCrLf &
                   ", PMPC.IDITEM" & vbCrLf &
                   " FROM PROMOCION_MOTOR_PARAMETROS_CARACTERISTICAS PMPC WITH (NOLOCK) " & vbCrLf &
                   " WHERE PMPC.IDMOTOR = @1 AND PMPC.IDMOTOR_PARAMETRO = @2"

        Dim accesoDatos As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion())
        comando = accesoDatos.GetSqlStringCommand(sSQL)
        Try

            comando.CommandTimeout = 100000000

            comando.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            comando.Parameters("@1").Value = IdMotor

            comando.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
            comando.Parameters("@2").Value = IdMotorParametro

            resultados = accesoDatos.ExecuteDataSet(comando).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultados

    End Function

    ''' <summary>
    ''' Returns every company and branch pair linked to the motor, with one row for each pair.
    ''' </summary>
    Public Function TraerSucursales(ByVal IdMotor As Integer) As DataTable

        Dim sSQL As String
        Dim comando As Common.DbCommand

        Dim resultados As New DataTable

        sSQL = "SELECT PMS.IDMOTOR" & vbCrLf &
                   ", PMS.IDEMPRESA" & vbCrLf &
                   ", PMS.IDSUCURSAL" & vbCrLf &
                   " FROM PROMOCION_MOTOR_SUCURSALES PMS WITH (NOLOCK) " & vbCrLf &
                   " WHERE PMS.IDMOTOR = @1"

        Dim accesoDatos As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion())
        comando = accesoDatos.GetSqlStringCommand(sSQL)
        Try

            comando.CommandTimeout = 100000000

            comando.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            comando.Parameters("@1").Value = IdMotor

            resultados = accesoDatos.ExecuteDataSet(comando).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultados

    End Function

    ''' <summary>
    ''' Same result shape as TraerSucursales, but for several motors at once. IdMotors is a
    ''' comma-separated list of ids.
    ''' </summary>
    Public Function TraerSucursalesPorMotorIds(ByVal IdMotors As String) As DataTable

        Dim sSQL As String
        Dim comando As Common.DbCommand

        Dim resultados As New DataTable

        ' Spaces are removed and the list is wrapped in commas, so each id is matched as a whole
        ' token. For example, '12, 7' becomes ',12,7,', where IDMOTOR 7 matches '%,7,%' but
        ' IDMOTOR 2 does not, because ',2,' never occurs.
        sSQL = "SELECT PMS.IDMOTOR" & vbCrLf &
                   ", PMS.IDEMPRESA" & vbCrLf &
                   ", PMS.IDSUCURSAL" & vbCrLf &
                   " FROM PROMOCION_MOTOR_SUCURSALES PMS WITH (NOLOCK) " & vbCrLf &
                   " WHERE ',' + REPLACE(@1, ' ', '') + ',' LIKE '%,' + CAST(PMS.IDMOTOR AS VARCHAR(20)) + ',%'"

        Dim accesoDatos As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion())
        comando = accesoDatos.GetSqlStringCommand(sSQL)
        Try

            comando.CommandTimeout = 100000000

            ' Size -1 declares the parameter as varchar(max), so long id lists are not truncated.
            comando.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar, -1))
            comando.Parameters("@1").Value = IdMotors

            resultados = accesoDatos.ExecuteDataSet(comando).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultados

    End Function

    ''' <summary>
    ''' Returns the category and line rows of one motor in PROMOCION_MOTOR_CATEGORIAS_LINEAS, each
    ''' with its own DESCUENTO and SECUENCIA.
    ''' </summary>
    Public Function TraerCategoriasLineas(ByVal IdMotor As Integer) As DataTable

        Dim sSQL As String
        Dim comando As Common.DbCommand

        Dim resultados As New DataTable

        sSQL = "SELECT PMCL.IDMOTOR" & vbCrLf &
                   ", PMCL.SECUENCIA" & vbCrLf &
                   ", PMCL.IDCATEGORIA" & vbCrLf &
                   ", PMCL.IDLINEA" & vbCrLf &
                   ", PMCL.DESCUENTO" & vbCrLf &
                   " FROM PROMOCION_MOTOR_CATEGORIAS_LINEAS PMCL WITH (NOLOCK) " & vbCrLf &
                   " WHERE PMCL.IDMOTOR = @1"

        Dim accesoDatos As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion())
        comando = accesoDatos.GetSqlStringCommand(sSQL)
        Try

            comando.CommandTimeout = 100000000

            comando.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            comando.Parameters("@1").Value = IdMotor

            resultados = accesoDatos.ExecuteDataSet(comando).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultados

    End Function
    ''' <summary>
    ''' Reads the separate PROMOCION_MOTOR_CATEGORIAS_LINEAS_2 table, which also carries
    ''' PRECIO_OFERTA. It does not read the table used by TraerCategoriasLineas.
    ''' </summary>
    Public Function TraerCategoriasLineas2(ByVal IdMotor As Integer) As DataTable

        Dim sSQL As String
        Dim comando As Common.DbCommand

        Dim resultados As New DataTable
        sSQL = "SELECT PMCL.IDMOTOR" & vbCrLf &
                   ", PMCL.SECUENCIA" & vbCrLf &
                   ", PMCL.IDCATEGORIA" & vbCrLf &
                   ", PMCL.IDLINEA" & vbCrLf &
                   ", PMCL.DESCUENTO" & vbCrLf &
                   ", PMCL.PRECIO_OFERTA" & vbCrLf &
                   " FROM PROMOCION_MOTOR_CATEGORIAS_LINEAS_2 PMCL WITH (NOLOCK) " & vbCrLf &
                   " WHERE PMCL.IDMOTOR = @1"

        Dim accesoDatos As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion())
        comando = accesoDatos.GetSqlStringCommand(sSQL)
        Try

            comando.CommandTimeout = 100000000

            comando.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            comando.Parameters("@1").Value = IdMotor

            resultados = accesoDatos.ExecuteDataSet(comando).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultados

    End Function
    ''' <summary>
    ''' Returns the payment-method codes and names stored for the motor in
    ''' PROMOCION_MOTOR_FORMA_PAGO.
    ''' </summary>
    Public Function TraerFormaPago(ByVal IdMotor As Integer) As DataTable

        Dim sSQL As String
        Dim comando As Common.DbCommand

        Dim resultados As New DataTable

        sSQL = "SELECT PMCL.IDMOTOR" & vbCrLf &
                   ", PMCL.codigo_forma_pagoventa" & vbCrLf &
                   ", PMCL.forma_pagoventa" & vbCrLf &
                   " FROM PROMOCION_MOTOR_FORMA_PAGO PMCL WITH (NOLOCK) " & vbCrLf &
                   " WHERE PMCL.IDMOTOR = @1"

        Dim accesoDatos As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion())
        comando = accesoDatos.GetSqlStringCommand(sSQL)
        Try

            comando.CommandTimeout = 100000000

            comando.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            comando.Parameters("@1").Value = IdMotor

            resultados = accesoDatos.ExecuteDataSet(comando).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultados

    End Function

    ''' <summary>
    ''' Returns category and line rows without DESCUENTO. IdMotors is a comma-separated list of ids.
    ''' </summary>
    Public Function TraerCategoriasLineasPorMotorIds(ByVal IdMotors As String) As DataTable

        Dim sSQL As String
        Dim comando As Common.DbCommand

        Dim resultados As New DataTable

        ' The SELECT omits DESCUENTO and uses the same comma-token match as
        ' TraerSucursalesPorMotorIds, so ' 3,15 ' matches IDMOTOR 3 and 15 but not 1 or 5.
        sSQL = "SELECT PMCL.IDMOTOR" & vbCrLf &
                   ", PMCL.SECUENCIA" & vbCrLf &
                   ", PMCL.IDCATEGORIA" & vbCrLf &
                   ", PMCL.IDLINEA" & vbCrLf &
                   " FROM PROMOCION_MOTOR_CATEGORIAS_LINEAS PMCL WITH (NOLOCK) " & vbCrLf &
                   " WHERE ',' + REPLACE(@1, ' ', '') + ',' LIKE '%,' + CAST(PMCL.IDMOTOR AS VARCHAR(20)) + ',%'"

        Dim accesoDatos As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion())
        comando = accesoDatos.GetSqlStringCommand(sSQL)
        Try

            comando.CommandTimeout = 100000000

            ' Bound as varchar(max), so the list length is not capped by the parameter size.
            comando.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar, -1))
            comando.Parameters("@1").Value = IdMotors

            resultados = accesoDatos.ExecuteDataSet(comando).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultados

    End Function

    ''' <summary>
    ''' Returns the identity-number rows of the motor, each with its own discount and date range.
    ''' </summary>
    Public Function TraerDNI(ByVal IdMotor As Integer) As DataTable

        Dim sSQL As String
        Dim comando As Common.DbCommand

        Dim resultados As New DataTable

        ' LEFT JOIN keeps rows whose IDPERSONA has no M_PERSONAS match, or is NULL. For those rows
        ' PERSONA arrives as DBNull, so callers must check it before reading.
        sSQL = "SELECT PMDNI.IDMOTOR" & vbCrLf &
                   ", PMDNI.SECUENCIA" & vbCrLf &
                   ", PMDNI.NUMERO_IDENTIDAD" & vbCrLf &
                   ", PMDNI.IDPERSONA" & vbCrLf &
                   ", P.PERSONA" & vbCrLf &
                   ", PMDNI.DESCUENTO" & vbCrLf &
                   ", PMDNI.FECHA_INICIO" & vbCrLf &
                   ", PMDNI.FECHA_FIN" & vbCrLf &
                   " FROM PROMOCION_MOTOR_DNI PMDNI WITH (NOLOCK) " & vbCrLf &
                   " LEFT JOIN M_PERSONAS P  WITH (NOLOCK) ON PMDNI.IDPERSONA = P.IDPERSONA" & vbCrLf &
                   " WHERE PMDNI.IDMOTOR = @1"

        Dim accesoDatos As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion())
        comando = accesoDatos.GetSqlStringCommand(sSQL)
        Try

            comando.CommandTimeout = 100000000

            comando.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            comando.Parameters("@1").Value = IdMotor

            resultados = accesoDatos.ExecuteDataSet(comando).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultados

    End Function

    ''' <summary>
    ''' Returns the combo rows of the motor. Each row holds up to four product codes plus DESCUENTO
    ''' and PRECIO_OFERTA.
    ''' </summary>
    Public Function TraerCombo(ByVal IdMotor As Integer) As DataTable

        Dim sSQL As String
        Dim comando As Common.DbCommand
        Dim resultados As New DataTable

        sSQL = "SELECT PMCOMBO.IDMOTOR, " & vbCrLf &
                   " PMCOMBO.SECUENCIA, " & vbCrLf &
                   " PMCOMBO.CODIGO_PRODUCTO1, " & vbCrLf &
                   " PMCOMBO.CODIGO_PRODUCTO2, " & vbCrLf &
                   " PMCOMBO.CODIGO_PRODUCTO3, " & vbCrLf &
                   " PMCOMBO.CODIGO_PRODUCTO4, " & vbCrLf &
                   " PMCOMBO.DESCUENTO, " & vbCrLf &
                   " PMCOMBO.PRECIO_OFERTA " & vbCrLf &
                   " FROM PROMOCION_MOTOR_COMBO PMCOMBO WITH (NOLOCK)  " & vbCrLf &
                   " WHERE PMCOMBO.IDMOTOR = @1"

        Dim accesoDatos As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion())
        comando = accesoDatos.GetSqlStringCommand(sSQL)
        Try

            comando.CommandTimeout = 100000000

            comando.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            comando.Parameters("@1").Value = IdMotor

            resultados = accesoDatos.ExecuteDataSet(comando).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultados

    End Function


    ''' <summary>
    ''' Returns the group rows of the motor, with columns GRUPO1 to GRUPO3 ordered by SECUENCIA as
    ''' stored.
    ''' </summary>
    Public Function TraerGrupo(ByVal IdMotor As Integer) As DataTable

        Dim sSQL As String
        Dim comando As Common.DbCommand
        Dim resultados As New DataTable

        sSQL = "SELECT PMGRUPO.IDMOTOR, " & vbCrLf &
                   " PMGRUPO.SECUENCIA, " & vbCrLf &
                   " PMGRUPO.GRUPO1, " & vbCrLf &
                   " PMGRUPO.GRUPO2, " & vbCrLf &
                   " PMGRUPO.GRUPO3 " & vbCrLf &
                   " FROM PROMOCION_MOTOR_GRUPO PMGRUPO WITH (NOLOCK)  " & vbCrLf &
                   " WHERE PMGRUPO.IDMOTOR = @1"

        Dim accesoDatos As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion())
        comando = accesoDatos.GetSqlStringCommand(sSQL)
        Try

            comando.CommandTimeout = 100000000

            comando.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            comando.Parameters("@1").Value = IdMotor

            resultados = accesoDatos.ExecuteDataSet(comando).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultados

    End Function

    ''' <summary>
    ''' Returns the agreement rows of the motor, with RUC, name, discount and TOPEMAXIMO for each
    ''' SECUENCIA.
    ''' </summary>
    Public Function TraerConvenios(ByVal IdMotor As Integer) As DataTable

        Dim sSQL As String
        Dim comando As Common.DbCommand

        Dim resultados As New DataTable

        sSQL = "SELECT PMCONVENIO.IDMOTOR" & vbCrLf &
                   ", PMCONVENIO.SECUENCIA" & vbCrLf &
                   ", PMCONVENIO.RUC" & vbCrLf &
                   ", PMCONVENIO.NOMBRE" & vbCrLf &
                   ", PMCONVENIO.DESCUENTO" & vbCrLf &
                   ", PMCONVENIO.TOPEMAXIMO" & vbCrLf &
                   " FROM PROMOCION_MOTOR_CONVENIO PMCONVENIO WITH (NOLOCK) " & vbCrLf &
                   " WHERE PMCONVENIO.IDMOTOR = @1"

        Dim accesoDatos As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion())
        comando = accesoDatos.GetSqlStringCommand(sSQL)
        Try

            comando.CommandTimeout = 100000000

            comando.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            comando.Parameters("@1").Value = IdMotor

            resultados = accesoDatos.ExecuteDataSet(comando).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultados

    End Function

    ''' <summary>
    ''' Returns only the brand codes linked to the motor. A motor with no brands yields an empty
    ''' table, not an error.
    ''' </summary>
    Public Function TraerMarcas(ByVal IdMotor As Integer) As DataTable

        Dim sSQL As String
        Dim comando As Common.DbCommand

        Dim resultados As New DataTable

        sSQL = "SELECT PMM.IDMOTOR" & vbCrLf &
                   ", PMM.CODIGO_MARCA" & vbCrLf &
                   " FROM PROMOCION_MOTOR_MARCAS PMM WITH (NOLOCK) " & vbCrLf &
                   " WHERE PMM.IDMOTOR = @1"

        Dim accesoDatos As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion())
        comando = accesoDatos.GetSqlStringCommand(sSQL)
        Try

            comando.CommandTimeout = 100000000

            comando.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            comando.Parameters("@1").Value = IdMotor

            resultados = accesoDatos.ExecuteDataSet(comando).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultados

    End Function

End Class
