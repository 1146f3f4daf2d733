Imports TelviZo.BusinessEntities
Imports Microsoft.Practices
Imports Microsoft.Practices.EnterpriseLibrary
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.Common

''' <summary>
''' Reads and writes user rows in sys_usuarios through an Enterprise Library SqlDatabase built from
''' General.Conexion, with each call opening its own connection. Listar_Todos and Lista_CB return
''' DataTables for listings, and Obtener fills one Usuario_BE. Nuevo and Actualiza run the same
''' sequence inside one transaction: make sure an audit id exists, log an audit movement, read the
''' user's current groups, write the user row, hand the old groups to Erp_Grupo_DAO.Extorna, then
''' apply the new list with Erp_Grupo_DAO.Actualiza. They commit only when every step reports
''' success and roll back otherwise.
''' </summary>
Public Class Usuario_DAO

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a quoted SQL literal, e.g. O'Neil
    ''' becomes O''Neil.
    ''' </summary>
    Private Shared Function Texto_Sql(ByVal Valor As String) As String
        Return Replace(Valor, "'", "''")
    End Function

    Public Shared Function Listar_Todos() As DataTable
        Dim sSQL As String, dt As New DataTable

        ' Because of the left joins, a user with no group still appears with a null grupo, and a
        ' user in several groups appears once per group. ISNULL on c.idestado keeps the group-less
        ' users from being dropped by the '5' filter, and a null idauditoria comes back as 0.
        sSQL = "SELECT a.codigo_usuario,a.nombre,a.cargo,a.codigo_estado,a.email,c.grupo,ISNULL(a.idauditoria,0) AS idauditoria " & _
               "FROM sys_usuarios a with (nolock) " & _
               "LEFT JOIN erp_grupo_usuario b with (nolock) ON a.codigo_usuario=b.codigo_usuario " & _
               "LEFT JOIN erp_grupos c with (nolock) ON b.idgrupo=c.idgrupo " & _
               "WHERE a.codigo_estado<>'05' AND a.codigo_usuario<>'Q' AND ISNULL(c.idestado,'')<>'5'"

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            ' ADO.NET counts CommandTimeout in seconds, so this large value leaves the query with
            ' practically no time limit.
            cmd.CommandTimeout = 100000000

            Dim ds As DataSet = db.ExecuteDataSet(cmd)
            ' Only the first result table is used, since the statement returns a single result
            ' set.
            dt = ds.Tables(0)

        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the message text, not the original
            ' exception type.
            Throw New Exception(ex.Message)
        End Try

        Return dt
    End Function

    Public Shared Function Nuevo(ByVal BE As Usuario_BE, ByVal BE_Grupo As List(Of Erp_Grupo_BE)) As Boolean
        Dim sSQL As String = ""
        Dim db As New SqlDatabase(General.Conexion)

        Dim dt As New DataTable
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim trans As DbTransaction = cn.BeginTransaction
                Try
                    ' An IdAuditoria of 0 means the user has no audit record yet, so one is
                    ' created inside the same transaction and written back onto BE. If the
                    ' returned id is not positive, every later step is skipped and the method
                    ' rolls back.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("SYS_USUARIOS", trans)
                    If BE.IdAuditoria > 0 Then
                        Dim resultado As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, SPM_Cls.SPM_Enumerados.AccionMovAuditoria.Nuevo, BE.Nombre, trans)
                        If resultado Then
                            ' The user's current groups are read before any change so that Extorna
                            ' can process them after the insert. This read is not passed the
                            ' transaction.
                            dt = Erp_Grupo_DAO.Listar_Todos_Cabecera("b.codigo_usuario='" + Texto_Sql(BE.Codigo_Usuario) + "'")

                            ' Only idauditoria is concatenated into the text as a quoted literal.
                            ' The other columns travel as parameters, and any null property is
                            ' sent as an empty string.
                            sSQL = "INSERT INTO sys_usuarios (codigo_usuario,clave,nombre,cargo,codigo_estado,email,idauditoria) VALUES (" + _
                                        "@codigo_usuario," + _
                                        "@clave," + _
                                        "@nombre," + _
                                        "@cargo," + _
                                        "@codigo_estado," + _
                                        "@email,'" & _
                                        BE.IdAuditoria & "')"

                            Dim cmd As DbCommand = db.GetSqlStringCommand(sSQL)
                            db.AddInParameter(cmd, "@codigo_usuario", DbType.String, If(BE.Codigo_Usuario, ""))
                            db.AddInParameter(cmd, "@clave", DbType.String, If(BE.Clave, ""))
                            db.AddInParameter(cmd, "@nombre", DbType.String, If(BE.Nombre, ""))
                            db.AddInParameter(cmd, "@cargo", DbType.String, If(BE.Cargo, ""))
                            db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            db.AddInParameter(cmd, "@email", DbType.String, If(BE.Email, ""))

                            cmd.CommandTimeout = 100000000

                            ' Success means exactly one row was inserted; any other count leads to
                            ' the rollback below.
                            resultado = db.ExecuteNonQuery(cmd, trans) = 1
                            If resultado Then
                                ' Old group assignments go through Extorna before Actualiza writes
                                ' the new list. Each call receives the open transaction, so a
                                ' failure in either one also undoes the audit entry and the user
                                ' row.
                                resultado = Erp_Grupo_DAO.Extorna(dt, BE.Codigo_Usuario, trans)
                                If resultado Then
                                    Dim Resultado_Grupo As Boolean = Erp_Grupo_DAO.Actualiza(BE_Grupo, BE.Codigo_Usuario, trans)
                                    If Resultado_Grupo Then
                                        trans.Commit()
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Every step that returned False ends here, and the rollback discards the
                    ' audit record, the movement and the row together.
                    trans.Rollback()
                    Return False
                Catch ex As Exception
                    ' On an exception the transaction is rolled back before rethrowing, and the
                    ' outer Catch then wraps the message once more.
                    trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Looks up one user by code with a parameterized query. If several rows matched, the loop
    ''' would leave the values of the last one read.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Usuario As String) As Usuario_BE
        Dim sSQL As String
        Dim db As New SqlDatabase(General.Conexion)

        sSQL = "SELECT codigo_usuario,clave,nombre,cargo,codigo_estado,email,idauditoria FROM sys_usuarios WHERE codigo_usuario=@codigo_usuario"

        Dim cmd As DbCommand = db.GetSqlStringCommand(sSQL)
        db.AddInParameter(cmd, "@codigo_usuario", DbType.String, If(Codigo_Usuario, ""))
        Dim BE As New Usuario_BE

        Try
            cmd.CommandTimeout = 100000000
            Using rs As DbDataReader = db.ExecuteReader(cmd)
                If rs.HasRows Then
                    While (rs.Read())
                        BE.Codigo_Usuario = IIf(IsDBNull(rs("codigo_usuario")), "", rs("codigo_usuario"))
                        BE.Clave = IIf(IsDBNull(rs("clave")), "", rs("clave"))
                        BE.Nombre = IIf(IsDBNull(rs("nombre")), "", rs("nombre"))
                        BE.Cargo = IIf(IsDBNull(rs("cargo")), "", rs("cargo"))
                        ' A null state defaults to "01", the same value Lista_CB treats as active.
                        ' Other null text columns become "" and a null idauditoria becomes 0.
                        BE.Codigo_Estado = IIf(IsDBNull(rs("codigo_estado")), "01", rs("codigo_estado"))
                        BE.Email = IIf(IsDBNull(rs("email")), "", rs("email"))
                        BE.IdAuditoria = IIf(IsDBNull(rs("idauditoria")), 0, rs("idauditoria"))
                    End While
                Else
                    ' When no row is found, an empty Codigo_Usuario tells the caller that the user
                    ' does not exist.
                    BE.Codigo_Usuario = ""
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return BE
    End Function
    ''' <summary>
    ''' Mirrors Nuevo, but it logs a Modificacion movement and updates the row keyed by
    ''' codigo_usuario.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Usuario_BE, ByVal BE_Grupo As List(Of Erp_Grupo_BE)) As Boolean
        Dim sSQL As String = ""
        Dim db As New SqlDatabase(General.Conexion)

        Dim cmd As DbCommand
        Dim dt As New DataTable
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim trans As DbTransaction = cn.BeginTransaction
                Try
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("SYS_USUARIOS", trans)
                    If BE.IdAuditoria > 0 Then
                        Dim resultado As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, SPM_Cls.SPM_Enumerados.AccionMovAuditoria.Modificacion, BE.Nombre, trans)
                        If resultado Then
                            dt = Erp_Grupo_DAO.Listar_Todos_Cabecera("b.codigo_usuario='" + Texto_Sql(BE.Codigo_Usuario) + "'")
                            sSQL = "UPDATE sys_usuarios SET clave=@clave,nombre=@nombre,cargo=@cargo,codigo_estado=@codigo_estado,email=@email,idauditoria='" & BE.IdAuditoria & "' WHERE codigo_usuario=@codigo_usuario"
                            cmd = db.GetSqlStringCommand(sSQL)
                            db.AddInParameter(cmd, "@clave", DbType.String, If(BE.Clave, ""))
                            db.AddInParameter(cmd, "@nombre", DbType.String, If(BE.Nombre, ""))
                            db.AddInParameter(cmd, "@cargo", DbType.String, If(BE.Cargo, ""))
                            db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            db.AddInParameter(cmd, "@email", DbType.String, If(BE.Email, ""))
                            db.AddInParameter(cmd, "@codigo_usuario", DbType.String, If(BE.Codigo_Usuario, ""))
                            cmd.CommandTimeout = 100000000

                            ' If no row has that codigo_usuario, the count is 0 and the whole
                            ' transaction, including any audit id just created, is rolled back
                            ' with False.
                            resultado = db.ExecuteNonQuery(cmd, trans) = 1
                            If resultado Then
                                resultado = Erp_Grupo_DAO.Extorna(dt, BE.Codigo_Usuario, trans)
                                If resultado Then
                                    Dim Resultado_Grupo As Boolean = Erp_Grupo_DAO.Actualiza(BE_Grupo, BE.Codigo_Usuario, trans)
                                    If Resultado_Grupo Then
                                        trans.Commit()
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    trans.Rollback()
                    Return False
                Catch ex As Exception
                    trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the active users as code and name sorted by name, for filling lists. A null state
    ''' counts as active, and the codes Q and FRANQUICIADOR are left out. No return type is
    ''' declared, so the DataTable comes back as Object.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal Filtro As String)
        Dim sSQL As String, dt As New DataTable

        sSQL = "SELECT a.codigo_usuario,a.nombre FROM sys_usuarios a WHERE ISNULL(a.codigo_estado,'01')='01' AND a.codigo_usuario<>'Q' AND a.codigo_usuario<>'FRANQUICIADOR' "
        ' Filtro is appended verbatim after AND and must already be valid SQL over alias a, with
        ' its values quoted, e.g. through Texto_Sql. An empty Filtro adds no condition.
        If Filtro <> "" Then sSQL += "AND " + Filtro + " "
        sSQL += "ORDER BY a.nombre"

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            cmd.CommandTimeout = 100000000

            Dim ds As DataSet = db.ExecuteDataSet(cmd)
            dt = ds.Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return dt
    End Function
End Class
