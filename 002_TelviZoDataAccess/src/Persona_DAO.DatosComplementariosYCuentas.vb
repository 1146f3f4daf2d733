Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities

Partial Public Class Persona_DAO


#Region " DATOS COMPLEMENTARIOS "

    ''' <summary>
    ''' Inserts a worker's complementary data into M_PERSONAS_TRABAJADOR, then the worker's marca
    ''' and local relations, all in one transaction opened after the audit header. Returns True only
    ''' after the commit. Resultado stays False when the main insert affects no rows or an audit
    ''' step does not succeed.
    ''' </summary>
    Public Shared Function NuevoDatosComplementarios(ByVal BE As Persona_BE.TrabajadorBE) As Boolean
        Dim Resultado As Boolean
        Dim oDetalleTrab As New Persona_BE.TrabajadorBE.MarcaBE
        Dim oDetalleTrabLocal As New Persona_BE.TrabajadorBE.LocalBE
        Dim sentencia As String
        Dim oDatabase As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim oDbCommand As DbCommand
        Try
            Using oDbConnection As IDbConnection = oDatabase.CreateConnection()
                oDbConnection.Open()
                Dim oDbTransaction As IDbTransaction = oDbConnection.BeginTransaction
                Try
                    ' 1.REGISTRAMOS AUDITORIA
                    BE.IdAuditoria = 0
                    ' IdAuditoria was just reset to 0, so a new audit header is always created
                    ' here, whatever the caller passed in.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("M_PERSONAS_TRABAJADOR", oDbTransaction)
                    End If
                    If BE.IdAuditoria > 0 Then
                        ' Movement type 1 is logged with an empty description; if it does not
                        ' succeed, no insert runs and Resultado stays False.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, "", oDbTransaction) Then
                            ' The IDSEDE column and its value are added together only when IdSede
                            ' is not 0, so a zero sede leaves the column to its database default.
                            ' The two dates are rendered by Definiciones.MiFecha and quoted; the
                            ' numeric ids are concatenated directly.
                            sentencia = "INSERT INTO M_PERSONAS_TRABAJADOR (IDPERSONA, CODIGO_ESTADO, IDCARGO, IDAREA, IDEMPRESA, SALUDO_BIENVENIDA, SALUDO_DESPEDIDA, GENERO, FECHA_INGRESO, FECHA_EGRESO, IDAUDITORIA, USUARIO_CREACION, MAQUINA_CREACION, DIVISION, GERENCIA, FLAG_EGRESO, CODIGO_MARCA, IDSUCURSAL " & IIf(BE.IdSede <> 0, ",IDSEDE", "") & ", idmodalidad) " &
                                    "VALUES (" & BE.IdPersona & ",@CodigoEstado, " & BE.IdCargo & ", " & BE.IdArea & ", " & BE.IdEmpresa & ", " & "@SaludoBienvenida,@SaludoDespedida ,@Genero, " & "'" & Definiciones.MiFecha(BE.FechaIngreso) & "', '" & Definiciones.MiFecha(BE.FechaEgreso) & "', " & BE.IdAuditoria & ", " & "@UsuarioCreacion, @MaquinaCreacion, @Division, @Gerencia, @FlagEgreso," & BE.Codigo_Marca & "," & BE.Sucursal & " " & IIf(BE.IdSede <> 0, "," & BE.IdSede & "", "") & " ," & BE.IdModalidad & ");"
                            oDbCommand = oDatabase.GetSqlStringCommand(sentencia)
                            ' Null strings are sent as "", except Genero and Flag_Egreso, which
                            ' are passed as they are.
                            oDatabase.AddInParameter(oDbCommand, "@CodigoEstado", DbType.String, If(BE.CodigoEstado, ""))
                            oDatabase.AddInParameter(oDbCommand, "@SaludoBienvenida", DbType.String, If(BE.SaludoBienvenida, ""))
                            oDatabase.AddInParameter(oDbCommand, "@SaludoDespedida", DbType.String, If(BE.SaludoDespedida, ""))
                            oDatabase.AddInParameter(oDbCommand, "@Genero", DbType.String, BE.Genero)
                            oDatabase.AddInParameter(oDbCommand, "@UsuarioCreacion", DbType.String, If(BE.UsuarioCreacion, ""))
                            oDatabase.AddInParameter(oDbCommand, "@MaquinaCreacion", DbType.String, If(BE.MaquinaCreacion, ""))
                            oDatabase.AddInParameter(oDbCommand, "@Division", DbType.String, If(BE.Division, ""))
                            oDatabase.AddInParameter(oDbCommand, "@Gerencia", DbType.String, If(BE.Gerencia, ""))
                            oDatabase.AddInParameter(oDbCommand, "@FlagEgreso", DbType.String, BE.Flag_Egreso)
                            oDbCommand.CommandTimeout = 100000000
                            ' The relation inserts run only after the main row exists, so they can
                            ' refer to the new IDPERSONA row.
                            If oDatabase.ExecuteNonQuery(oDbCommand, oDbTransaction) >= 1 Then
                                Dim sentenciaRelaciones As String = ""
                                Dim sentenciaMarca As String = ""
                                Dim sentenciaLocal As String = ""
                                ' One batch of INSERT statements is built, one per marca and one
                                ' per local, and sent as a single command.
                                For Each oDetalleTrab In BE.Marcas
                                    sentenciaMarca &= "insert into m_personas_trabajador_marca (idpersona,idmarca) values(" & BE.IdPersona & "," & oDetalleTrab.IdMarca & "); "
                                Next
                                For Each oDetalleTrabLocal In BE.Locales
                                    sentenciaLocal &= "insert into m_personas_trabajador_local (idpersona,idlocal) values(" & BE.IdPersona & "," & oDetalleTrabLocal.IdLocal & "); "
                                Next
                                ' With both lists empty no relation command is sent; the batch's
                                ' affected-row count is not checked before committing.
                                If sentenciaMarca <> "" Or sentenciaLocal <> "" Then
                                    sentenciaRelaciones = sentenciaMarca & sentenciaLocal
                                    oDbCommand.Dispose()
                                    oDbCommand = oDatabase.GetSqlStringCommand(sentenciaRelaciones)
                                    oDbCommand.CommandTimeout = 100000000
                                    oDatabase.ExecuteNonQuery(oDbCommand, oDbTransaction)
                                End If
                                oDbTransaction.Commit()
                                Resultado = True
                            Else
                                oDbTransaction.Rollback()
                                Resultado = False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    oDbTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        ' Reached after the Using block closes the connection; it carries True only when the
        ' commit above ran.
        Return Resultado
    End Function

    ''' <summary>
    ''' Updates a worker's complementary data and replaces all marca and local relations in one
    ''' transaction. Returns True only when exactly one M_PERSONAS_TRABAJADOR row was updated.
    ''' </summary>
    Public Shared Function ActualizaDatosComplementarios(ByVal BE As Persona_BE.TrabajadorBE) As Boolean
        Dim oDetalleTrab As New Persona_BE.TrabajadorBE.MarcaBE
        Dim oDetalleTrabLocal As New Persona_BE.TrabajadorBE.LocalBE
        Dim sentencia As String = ""
        Dim oDatabase As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim oDbCommand As DbCommand
        Try
            Using oDbConnection As DbConnection = oDatabase.CreateConnection()
                oDbConnection.Open()
                Dim oDbTransaction As DbTransaction = oDbConnection.BeginTransaction
                Try
                    ' Unlike NuevoDatosComplementarios, an existing IdAuditoria is reused, and
                    ' only a zero id creates a new header.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("M_PERSONAS_TRABAJADOR", oDbTransaction)
                    End If
                    If BE.IdAuditoria > 0 Then
                        ' Movement type 2 is logged for this update, against type 1 for the
                        ' insert.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, "", oDbTransaction) Then

                            ' String.Format fills only placeholders 1, 2, 3, 7, 8, 9, 15, 16 and
                            ' 17 from the 18 arguments; the others become @parameters. The unused
                            ' arguments keep the positions aligned, so removing one shifts every
                            ' later index. A zero IdSede writes idsede=null; otherwise the id is
                            ' written.
                            sentencia = String.Format("UPDATE M_PERSONAS_TRABAJADOR SET " &
                        "CODIGO_ESTADO=@CodigoEstado, IDAREA='{1}', IDCARGO='{2}', IDEMPRESA= '{3}', SALUDO_BIENVENIDA=@SaludoBienvenida, SALUDO_DESPEDIDA=@SaludoDespedida," &
                         "GENERO =@Genero, FECHA_INGRESO='{7}', FECHA_EGRESO='{8}', IDAUDITORIA= {9}, USUARIO_CREACION=@UsuarioCreacion, MAQUINA_CREACION=@MaquinaCreacion, " &
                        "DIVISION=@Division, GERENCIA=@Gerencia, FLAG_EGRESO=@FlagEgreso, CODIGO_MARCA='{15}', IDSUCURSAL='{16}' , idmodalidad='{17}' " &
                             (IIf(BE.IdSede <> 0, ",IDSEDE='" & BE.IdSede & "'  WHERE IDPERSONA='" & BE.IdPersona & "'", " ,idsede=null WHERE IDPERSONA='" & BE.IdPersona & "'")) & " ",
                        BE.CodigoEstado, BE.IdArea, BE.IdCargo, BE.IdEmpresa, BE.SaludoBienvenida, BE.SaludoDespedida, BE.Genero, Definiciones.MiFecha(BE.FechaIngreso),
                         Definiciones.MiFecha(BE.FechaEgreso), BE.IdAuditoria, BE.UsuarioCreacion, BE.MaquinaCreacion, BE.Division, BE.Gerencia, BE.Flag_Egreso, BE.Codigo_Marca, BE.Sucursal, BE.IdModalidad)
                            oDbCommand = oDatabase.GetSqlStringCommand(sentencia)
                            oDatabase.AddInParameter(oDbCommand, "@CodigoEstado", DbType.String, If(BE.CodigoEstado, ""))
                            oDatabase.AddInParameter(oDbCommand, "@SaludoBienvenida", DbType.String, If(BE.SaludoBienvenida, ""))
                            oDatabase.AddInParameter(oDbCommand, "@SaludoDespedida", DbType.String, If(BE.SaludoDespedida, ""))
                            oDatabase.AddInParameter(oDbCommand, "@Genero", DbType.String, BE.Genero)
                            oDatabase.AddInParameter(oDbCommand, "@UsuarioCreacion", DbType.String, If(BE.UsuarioCreacion, ""))
                            oDatabase.AddInParameter(oDbCommand, "@MaquinaCreacion", DbType.String, If(BE.MaquinaCreacion, ""))
                            oDatabase.AddInParameter(oDbCommand, "@Division", DbType.String, If(BE.Division, ""))
                            oDatabase.AddInParameter(oDbCommand, "@Gerencia", DbType.String, If(BE.Gerencia, ""))
                            oDatabase.AddInParameter(oDbCommand, "@FlagEgreso", DbType.String, BE.Flag_Egreso)
                            oDbCommand.CommandTimeout = 100000000
                            ' Zero rows, or more than one, skip the relation rewrite and end in
                            ' the rollback.
                            If oDatabase.ExecuteNonQuery(oDbCommand, oDbTransaction) = 1 Then
                                Dim sentenciaRelaciones As String = ""
                                Dim sentenciaMarca As String = ""
                                Dim sentenciaLocal As String = ""
                                For Each oDetalleTrab In BE.Marcas
                                    sentenciaMarca &= "insert into m_personas_trabajador_marca (idpersona, idmarca) values(" & BE.IdPersona & "," & oDetalleTrab.IdMarca & "); "
                                Next
                                For Each oDetalleTrabLocal In BE.Locales
                                    sentenciaLocal &= "insert into m_personas_trabajador_local (idpersona,idlocal) values(" & BE.IdPersona & "," & oDetalleTrabLocal.IdLocal & "); "
                                Next
                                ' Both delete statements always head the batch, so
                                ' sentenciaRelaciones is never empty. The existing relations are
                                ' always removed, and empty Marcas and Locales lists leave the
                                ' worker with none.
                                sentenciaRelaciones = "delete from m_personas_trabajador_marca where idpersona = " & BE.IdPersona & "; delete from m_personas_trabajador_local where idpersona = " & BE.IdPersona & ";" & sentenciaMarca & sentenciaLocal
                                If sentenciaRelaciones <> "" Then
                                    oDbCommand.Dispose()
                                    oDbCommand = oDatabase.GetSqlStringCommand(sentenciaRelaciones)
                                    oDbCommand.CommandTimeout = 100000000
                                    oDatabase.ExecuteNonQuery(oDbCommand, oDbTransaction)
                                End If
                                oDbTransaction.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached when an audit step failed or the update count was not 1; nothing
                    ' written in this transaction is kept.
                    oDbTransaction.Rollback()
                    Return False
                Catch ex As Exception
                    oDbTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region


#Region " VENDEDORES "

    ''' <summary>
    ''' Returns a clienteVendedoresBE holding the idvendedor of the given client. When several rows
    ''' exist the last one read wins; with none, the object keeps its default IdVendedor.
    ''' </summary>
    Public Shared Function Listar_Todos_ClienteVendedores(ByVal IdPersona As Integer) As Persona_BE.clienteVendedoresBE
        Dim Sentencia As String
        Dim oDatabase As Database
        Dim oDbCommand As DbCommand
        Dim oDataReader As DbDataReader
        Dim oClienteVendedor As New Persona_BE.clienteVendedoresBE
        Sentencia = "Select idvendedor FROM m_personas_clientes_vendedores with (nolock) WHERE idpersona=" & IdPersona
        oDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
        oDbCommand = oDatabase.GetSqlStringCommand(Sentencia)
        Try
            oDbCommand.CommandTimeout = 100000000
            oDataReader = oDatabase.ExecuteReader(oDbCommand)
            Using oDataReader
                If oDataReader.HasRows Then
                    While oDataReader.Read()
                        oClienteVendedor.IdVendedor = oDataReader("idvendedor")
                    End While
                    oDataReader.Close()
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return oClienteVendedor
    End Function

#End Region

#Region "Cuentas Bancos"
    ''' <summary>
    ''' Lists a person's bank accounts with bank and currency names. The left joins keep accounts
    ''' whose currency or bank is missing, with NULL names. Missing values default to codigo_estado
    ''' '01', the flag columns to 'N', and tipo_cuenta, codigo_sunat and cci to ''.
    ''' </summary>
    Public Shared Function Listar_Todos_Cuentas_Bancos(ByVal IdPersona As Integer, ByVal filtro As String) As DataTable
        Dim cad As String
        cad = "Select secuencia,p.codigo_banco,c.caja_banco As banco,p.codigo_moneda,m.moneda,numero_cuenta,ISNULL(p.codigo_estado,'01') as codigo_estado,ISNULL(flag_detraccion,'N') AS flag_detraccion,ISNULL(tipo_cuenta,'') AS tipo_cuenta ,flag_compras=ISNULL(flag_compras,'N')  ,ISNULL(m.codigo_sunat, '') As codigo_sunat ,flag_proveedores=isnull(p.flag_proveedores,'N') ,flag_cts=isnull(p.flag_cts,'N') ,cci=isnull(cci,'') FROM m_personas_cuenta_banco p left join m_moneda m on p.codigo_moneda =m.codigo_moneda left join m_cajabanco c on p.codigo_banco = c.codigo_banco WHERE p.idpersona=" & IdPersona
        ' Here filtro follows " and ", so it must be a bare condition, unlike the attendance
        ' reports, where it must start with a connector. It may use the aliases p, m and c.
        If filtro <> "" Then
            cad = cad & " and " & filtro
        End If
        Dim oDatabase As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbcomand As DbCommand = oDatabase.GetSqlStringCommand(cad)
        Try
            dbcomand.CommandTimeout = 100000000
            Return oDatabase.ExecuteDataSet(dbcomand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region
#Region "Contar Registros"
    ''' <summary>
    ''' Counts the m_personas_tipo rows that give a person a given tipo_persona; 0 means the person
    ''' does not have that type.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal IdPersona As Integer, ByVal Tipo_Persona As Integer) As Integer
        Dim Sentencia As String
        Sentencia = "SELECT COUNT(tipo_persona) FROM m_personas_tipo WHERE idpersona=" & IdPersona & "  AND tipo_persona=" & Tipo_Persona
        Dim oDatabase As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbComand As DbCommand = oDatabase.GetSqlStringCommand(Sentencia)
        Try
            dbComand.CommandTimeout = 100000000
            ' ExecuteScalar returns Object; the COUNT value is converted implicitly to the Integer
            ' result.
            Return oDatabase.ExecuteScalar(dbComand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
End Class
