Imports System
Imports System.Configuration
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' Reads and writes application users, their group, company and project links, and the access
''' checks built on those links, against a SQL Server database through Enterprise Library. Each
''' shared method builds its own SqlDatabase from General.Conexion, so no connection or state is
''' kept between calls. Read methods rethrow any failure as a plain Exception carrying only the
''' original message. The save methods Nuevo and both Grabar overloads instead run in one
''' transaction and report failure as False. The access checks read the current user from the
''' "usuario_id" app setting rather than from a parameter, and the value "Q" skips every database
''' lookup.
''' </summary>
Public Class UsuarioDAO
    ''' <summary>
    ''' Login check: returns a UsuarioBE whose Codigo_Usuario stays Nothing when no row matches, so
    ''' callers must test that field rather than expect Nothing or an exception. A match needs the
    ''' user code, the password after Definiciones.ClaveCrear, and codigo_estado '01', so users set
    ''' to '02' by Bloquear or '05' by Eliminar cannot log in.
    ''' </summary>
    Public Shared Function Verificar(Usuario As String, Clave As String) As BusinessEntities.UsuarioBE

        Dim BE As New BusinessEntities.UsuarioBE
        Dim db As Database
        Dim dbCommand As Common.DbCommand
        Dim sSQL As String
        Dim sClave As String = Nothing

        sSQL = ""

        ' The raw password is never sent to the database; only the ClaveCrear output is compared
        ' with the stored clave column.
        sClave = BusinessEntities.Definiciones.ClaveCrear(Clave)
        sSQL = "SELECT * FROM sys_usuarios with(nolock) WHERE codigo_usuario=@usuario AND clave=@clave AND codigo_estado='01'"

        db = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = db.GetSqlStringCommand(sSQL)
        ' A Nothing user or password becomes an empty string, so null input simply finds no row
        ' instead of failing on a null parameter.
        db.AddInParameter(dbCommand, "@usuario", DbType.String, If(Usuario, ""))
        db.AddInParameter(dbCommand, "@clave", DbType.String, If(sClave, ""))

        Try
            BE.Codigo_Usuario = Nothing

            Using dr As Common.DbDataReader = db.ExecuteReader(dbCommand)
                ' Only the first matching row is read; any further rows with the same code are
                ' ignored.
                If dr.HasRows Then
                    dr.Read()

                    BE.Codigo_Usuario = dr("codigo_usuario")
                    BE.Nombre = dr("nombre")
                    ' A NULL Flag_Elige_Proyecto is reported as "N", so callers always get a value
                    ' to compare against "S".
                    BE.Flag_Elige_Proyecto = IIf(IsDBNull(dr("Flag_Elige_Proyecto")), "N", dr("Flag_Elige_Proyecto"))
                End If

            End Using

            Return BE
        Catch e As Exception
            ' The new exception keeps only the message, so the original exception type and stack
            ' trace are not passed up.
            Throw New Exception(e.Message)
        End Try
        
    End Function
    ''' <summary>
    ''' Reachability probe for the configured server: True only when the query completes. Any
    ''' exception shows a critical message box and returns False, so this method needs an
    ''' interactive UI and must not be called from a service.
    ''' </summary>
    Public Shared Function TestConexion() As Boolean

        Dim db As New SqlDatabase(General.Conexion)
        Dim DBCommand As Common.DbCommand

        DBCommand = db.GetSqlStringCommand("SELECT * FROM sys_usuarios")

        Try
            db.ExecuteNonQuery(DBCommand)
            Return True
        Catch ex As Exception
            MsgBox("No se puede encontrar el servidor asegurese que la red esta funcionando correctamente o contacte con su departamento de soporte", MsgBoxStyle.Critical, "Error de Conexion")
            Return False
        End Try
        
    End Function
    ''' <summary>
    ''' Grid listing of users with their group names, omitting code '05' (set by Eliminar) and the
    ''' special user "Q". Because groups come through LEFT JOINs, a user in two groups appears on
    ''' two rows, and a user with no group appears once with a NULL grupo.
    ''' </summary>
    Public Shared Function ListaTodos() As DataTable

        Dim db As New SqlDatabase(General.Conexion)
        Dim DBCommand As Common.DbCommand

        ' Dt is a DataColumn, despite the name; it becomes the computed "estado" text column.
        Dim Dt As DataColumn
        Dim row As DataRow
        Dim sSQL As String = "SELECT U.codigo_usuario,U.nombre,U.cargo,U.codigo_estado,G.grupo,U.email " +
                            "FROM sys_usuarios U with (nolock) LEFT JOIN erp_grupo_usuario E with (nolock) ON U.codigo_usuario=E.codigo_usuario " +
                            "LEFT JOIN erp_grupos G with (nolock) ON E.idgrupo=G.idgrupo AND isnull(G.idestado,1)<>5 WHERE U.codigo_estado<>'05' " +
                            "AND U.codigo_usuario<>'Q' ORDER BY U.codigo_usuario"

        ' Holds each row's codigo_estado converted to the eEstado enum so its member name can be
        ' shown.
        Dim estado As Definiciones.eEstado
        DBCommand = db.GetSqlStringCommand(sSQL)

        Dim dtTemporal As New DataTable

        Try
            dtTemporal = db.ExecuteDataSet(DBCommand).Tables(0)

            Dt = New DataColumn
            Dt.DataType = System.Type.GetType("System.String")
            Dt.ColumnName = "estado"
            dtTemporal.Columns.Add(Dt)

            For Each row In dtTemporal.Rows
                ' The stored code is converted to the enum, and ToString gives the member name, or
                ' the bare number when no member has that value.
                estado = row("codigo_estado")
                ' Underscores become spaces for display, so a member named First_Second shows as
                ' "First Second".
                row("estado") = estado.ToString.Replace("_", " ")
            Next
            ' AcceptChanges marks the added column values as unchanged, so the table does not look
            ' edited to any later update or change check.
            dtTemporal.AcceptChanges()

            Return dtTemporal
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        
    End Function
    ''' <summary>
    ''' Duplicate login check for create or rename: counts rows whose code equals LogNuevo but not
    ''' LogActual. Keeping the same login, for example LogActual "ana" and LogNuevo "ana", returns
    ''' False because that row is excluded. For a new user, passing "" or Nothing as LogActual
    ''' checks against all users.
    ''' </summary>
    Public Shared Function ExisteLogin(LogActual As String, LogNuevo As String) As Boolean

        Dim db As New SqlDatabase(General.Conexion)
        Dim DBCommand As Common.DbCommand

        Dim sSQL As String = "SELECT COUNT(*) AS total FROM sys_usuarios WHERE codigo_usuario=@log_nuevo AND codigo_usuario<>@log_actual"

        DBCommand = db.GetSqlStringCommand(sSQL)
        db.AddInParameter(DBCommand, "@log_nuevo", DbType.String, If(LogNuevo, ""))
        db.AddInParameter(DBCommand, "@log_actual", DbType.String, If(LogActual, ""))

        Try

            ' ExecuteScalar returns the COUNT as an object, and late-bound comparison turns it
            ' into a Boolean.
            Return db.ExecuteScalar(DBCommand) > 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        
    End Function
    ''' <summary>
    ''' Loads one user for editing, including the stored clave value and the list of group ids. If
    ''' the code is not found, an empty UsuarioBE comes back with Codigo_Usuario and Grupos left
    ''' unassigned by this method.
    ''' </summary>
    Public Shared Function Leer(ByVal Codigo_Usuario As String) As BusinessEntities.UsuarioBE

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim DBCommand As Common.DbCommand
        Dim sSQL As String = "SELECT nombre,cargo,codigo_estado,clave,email,Flag_Elige_Proyecto,FLAG_FRANQUICIADOR " +
                             "FROM sys_usuarios WHERE codigo_usuario=@codigo_usuario "
        DBCommand = db.GetSqlStringCommand(sSQL)
        db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(Codigo_Usuario, ""))

        Dim BE As New BusinessEntities.UsuarioBE
        Dim Grupos As New List(Of Int32)
        Try
            Using DR As Common.DbDataReader = db.ExecuteReader(DBCommand)

                If DR.HasRows Then
                    DR.Read()

                    ' Each NULL column is mapped to Nothing (flags to "N"), since assigning DBNull
                    ' to these properties would fail or leak DBNull to callers.
                    BE.Cargo = IIf(IsDBNull(DR("cargo")), Nothing, DR("cargo"))
                    BE.Codigo_Estado = IIf(IsDBNull(DR("codigo_estado")), Nothing, DR("codigo_estado"))
                    ' The code is copied from the argument rather than the row, so it keeps the
                    ' caller's exact casing and spacing.
                    BE.Codigo_Usuario = Codigo_Usuario
                    BE.Clave = IIf(IsDBNull(DR("clave")), Nothing, DR("clave"))
                    BE.Nombre = IIf(IsDBNull(DR("nombre")), Nothing, DR("nombre"))
                    BE.Email = IIf(IsDBNull(DR("email")), Nothing, DR("email"))
                    BE.Flag_Elige_Proyecto = IIf(IsDBNull(DR("Flag_Elige_Proyecto")), "N", DR("Flag_Elige_Proyecto"))
                    BE.Flag_Elige_Franquiciador = IIf(IsDBNull(DR("FLAG_FRANQUICIADOR")), "N", DR("FLAG_FRANQUICIADOR"))

                    ' Group ids are read with a second command while the first reader is still
                    ' open inside its Using block.
                    sSQL = "SELECT idgrupo FROM erp_grupo_usuario with (nolock) WHERE codigo_usuario=@codigo_usuario"
                    DBCommand = db.GetSqlStringCommand(sSQL)
                    db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(Codigo_Usuario, ""))

                    Using dr2 As Common.DbDataReader = db.ExecuteReader(DBCommand)

                        If dr2.HasRows Then

                            ' Every membership row adds one id, so Grupos lists the user's groups
                            ' in whatever order the server returns them.
                            While dr2.Read()
                                Grupos.Add(dr2("idgrupo"))
                            End While

                        End If

                    End Using

                    ' Grupos is assigned only on this path, which the save methods rely on when
                    ' they call Grupos.Count.
                    BE.Grupos = Grupos

                End If

            End Using

            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        
    End Function
    ''' <summary>
    ''' Full save of an existing user. Inside one transaction it updates the row, replaces all group
    ''' and company links with BE.Grupos and BE.Empresas, and replaces all project links with the
    ''' rows of TBProyectos whose marca is True. It returns True only after commit. Any row-count
    ''' mismatch or exception rolls everything back and returns False without rethrowing. BE.Grupos
    ''' and BE.Empresas must be non-Nothing, and TBProyectos must have "marca" and "idproyecto"
    ''' columns, as produced by ListaProyectos.
    ''' </summary>
    Public Shared Function Grabar(ByVal BE As BusinessEntities.UsuarioBE, TBProyectos As DataTable) As Boolean
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim DBCommand As Common.DbCommand
        Dim sSQL As String = "UPDATE sys_usuarios SET nombre=@nombre,Flag_Elige_Proyecto=@flag_elige_proyecto " +
                            ",FLAG_FRANQUICIADOR=@flag_franquiciador " +
                            ",cargo=@cargo,clave=@clave,email=@email " +
                            " WHERE codigo_usuario=@codigo_usuario"

        DBCommand = db.GetSqlStringCommand(sSQL)
        db.AddInParameter(DBCommand, "@nombre", DbType.String, If(BE.Nombre, ""))
        db.AddInParameter(DBCommand, "@flag_elige_proyecto", DbType.String, If(BE.Flag_Elige_Proyecto, ""))
        db.AddInParameter(DBCommand, "@flag_franquiciador", DbType.String, If(BE.Flag_Elige_Franquiciador, ""))
        db.AddInParameter(DBCommand, "@cargo", DbType.String, If(BE.Cargo, ""))
        ' The password field is always rewritten with the ClaveCrear output of BE.Clave, so
        ' BE.Clave must be set even when only other fields change.
        db.AddInParameter(DBCommand, "@clave", DbType.String, If(BusinessEntities.Definiciones.ClaveCrear(BE.Clave), ""))
        db.AddInParameter(DBCommand, "@email", DbType.String, If(BE.Email, ""))
        db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(BE.Codigo_Usuario, ""))

        ' One explicit connection and transaction carry every statement below, so the update and
        ' all link changes commit or roll back together.
        Using connection = db.CreateConnection()
            connection.Open()
            Dim transaction As Common.DbTransaction = connection.BeginTransaction

            Try

                ' Exactly one row must be updated; zero means the code does not exist, and the
                ' save is abandoned before any links are touched.
                If db.ExecuteNonQuery(DBCommand, transaction) <> 1 Then
                    transaction.Rollback()
                    Return False
                End If

                ' Both link tables are cleared in one batch before the inserts, so the final links
                ' equal exactly the lists in BE, with no merge with old rows.
                sSQL = "DELETE FROM erp_grupo_usuario WHERE codigo_usuario=@codigo_usuario;"
                sSQL &= "delete from sys_usuarios_empresas where codigo_usuario=@codigo_usuario;"
                DBCommand = db.GetSqlStringCommand(sSQL)
                db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(BE.Codigo_Usuario, ""))
                db.ExecuteNonQuery(DBCommand, transaction)

                sSQL = ""

                ' One INSERT per group id is batched into a single command, and the affected count
                ' must equal the list size. For example, Grupos {3, 7} builds two INSERTs and
                ' needs a total of 2; a shortfall rolls back the whole save.
                If BE.Grupos.Count > 0 Then
                    For Each item In BE.Grupos
                        sSQL &= "INSERT INTO erp_grupo_usuario (idgrupo,codigo_usuario) VALUES (" & item & ",@codigo_usuario);"
                    Next

                    DBCommand = db.GetSqlStringCommand(sSQL)
                    db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(BE.Codigo_Usuario, ""))

                    If db.ExecuteNonQuery(DBCommand, transaction) <> BE.Grupos.Count Then
                        transaction.Rollback()
                        Return False
                    End If

                    DBCommand.Dispose()
                End If

                ' Companies follow the same pattern as groups: a single batch with one INSERT per
                ' id, checked against Empresas.Count.
                If BE.Empresas.Count > 0 Then
                    sSQL = ""
                    For Each item In BE.Empresas
                        sSQL &= "INSERT INTO sys_usuarios_empresas (idempresa,codigo_usuario) VALUES (" & item & ",@codigo_usuario);"
                    Next

                    DBCommand = db.GetSqlStringCommand(sSQL)
                    db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(BE.Codigo_Usuario, ""))

                    If db.ExecuteNonQuery(DBCommand, transaction) <> BE.Empresas.Count Then
                        transaction.Rollback()
                        Return False
                    End If
                End If

                sSQL = "DELETE FROM erp_usuario_proyecto WHERE codigo_usuario=@codigo_usuario"
                DBCommand = db.GetSqlStringCommand(sSQL)
                db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(BE.Codigo_Usuario, ""))
                db.ExecuteNonQuery(DBCommand, transaction)

                ' Only rows with marca True are inserted, one command each; unmarked rows are
                ' skipped, so an all-unmarked table leaves the user with no project links.
                For Each item As DataRow In TBProyectos.Rows
                    If item("marca") Then
                        sSQL = "INSERT INTO erp_usuario_proyecto (codigo_usuario,idproyecto) VALUES (@codigo_usuario," & item("idproyecto") & ")"
                        DBCommand = db.GetSqlStringCommand(sSQL)
                        db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(BE.Codigo_Usuario, ""))
                        ' Each project insert must affect one row, otherwise the whole save,
                        ' including the user update, is rolled back.
                        If db.ExecuteNonQuery(DBCommand, transaction) <> 1 Then
                            transaction.Rollback()
                            Return False
                        End If
                    End If
                Next
                
                transaction.Commit()
                Return True
            Catch ex As Exception
                ' Exceptions are converted to a rollback and a False return, so callers cannot see
                ' why the save failed.
                transaction.Rollback()
                Return False
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Creates a user and their group, company and project links in one transaction, with the same
    ''' row-count checks and rollback-to-False behaviour as Grabar. The new row gets codigo_estado
    ''' '01', which Verificar requires, so the user can log in at once. A duplicate code makes the
    ''' INSERT fail, which is caught and returned as False; checking ExisteLogin first gives a
    ''' clearer answer.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As BusinessEntities.UsuarioBE, TBProyectos As DataTable) As Boolean
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim DBCommand As Common.DbCommand
        Dim sSQL = "INSERT INTO sys_usuarios (codigo_usuario,clave,nombre,cargo,codigo_estado,email,Flag_Elige_Proyecto,FLAG_FRANQUICIADOR) " +
                   "VALUES (@codigo_usuario,@clave,@nombre,@cargo," +
                   "'01',@email,@flag_elige_proyecto,@flag_franquiciador )"

        DBCommand = db.GetSqlStringCommand(sSQL)
        db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(BE.Codigo_Usuario, ""))
        db.AddInParameter(DBCommand, "@clave", DbType.String, If(BusinessEntities.Definiciones.ClaveCrear(BE.Clave), ""))
        db.AddInParameter(DBCommand, "@nombre", DbType.String, If(BE.Nombre, ""))
        db.AddInParameter(DBCommand, "@cargo", DbType.String, If(BE.Cargo, ""))
        db.AddInParameter(DBCommand, "@email", DbType.String, If(BE.Email, ""))
        db.AddInParameter(DBCommand, "@flag_elige_proyecto", DbType.String, If(BE.Flag_Elige_Proyecto, ""))
        db.AddInParameter(DBCommand, "@flag_franquiciador", DbType.String, If(BE.Flag_Elige_Franquiciador, ""))

        Using connection = db.CreateConnection()
            connection.Open()
            Dim transaction As Common.DbTransaction = connection.BeginTransaction

            Try

                ' The user row must be inserted before any link rows that name this code.
                If db.ExecuteNonQuery(DBCommand, transaction) <> 1 Then
                    transaction.Rollback()
                    Return False
                End If

                sSQL = ""

                ' Unlike Grabar, no prior DELETE of group or company links runs, so any existing
                ' rows for this code stay and the new ones are added.
                If BE.Grupos.Count > 0 Then

                    For Each item In BE.Grupos
                        sSQL &= "INSERT INTO erp_grupo_usuario (idgrupo,codigo_usuario) VALUES (" & item & ",@codigo_usuario);"
                    Next

                    DBCommand = db.GetSqlStringCommand(sSQL)
                    db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(BE.Codigo_Usuario, ""))

                    If db.ExecuteNonQuery(DBCommand, transaction) <> BE.Grupos.Count Then
                        transaction.Rollback()
                        Return False
                    End If

                    DBCommand.Dispose()

                End If

                If BE.Empresas.Count > 0 Then
                    sSQL = ""
                    For Each item In BE.Empresas
                        sSQL &= "INSERT INTO sys_usuarios_empresas (idempresa,codigo_usuario) VALUES (" & item & ",@codigo_usuario);"
                    Next

                    DBCommand = db.GetSqlStringCommand(sSQL)
                    db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(BE.Codigo_Usuario, ""))

                    If db.ExecuteNonQuery(DBCommand, transaction) <> BE.Empresas.Count Then
                        transaction.Rollback()
                        Return False
                    End If
                End If

                ' Project links for this code are cleared before insert, so stale rows with the
                ' same code do not stay alongside the marked projects.
                sSQL = "DELETE FROM erp_usuario_proyecto WHERE codigo_usuario=@codigo_usuario"
                DBCommand = db.GetSqlStringCommand(sSQL)
                db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(BE.Codigo_Usuario, ""))
                db.ExecuteNonQuery(DBCommand, transaction)

                For Each item As DataRow In TBProyectos.Rows
                    If item("marca") Then
                        sSQL = "INSERT INTO erp_usuario_proyecto (codigo_usuario,idproyecto) VALUES (@codigo_usuario," & item("idproyecto") & ")"
                        DBCommand = db.GetSqlStringCommand(sSQL)
                        db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(BE.Codigo_Usuario, ""))
                        If db.ExecuteNonQuery(DBCommand, transaction) <> 1 Then
                            transaction.Rollback()
                            Return False
                        End If
                    End If
                Next

                transaction.Commit()
                Return True
            Catch ex As Exception
                transaction.Rollback()
                Return False
            End Try
        End Using

    End Function
    ''' <summary>
    ''' Lists every group with a Boolean "marca" showing whether the given user belongs to it, ready
    ''' for a checklist. The user filter is in the LEFT JOIN condition rather than a WHERE clause,
    ''' so groups the user is not in still appear, with a NULL codigo_usuario.
    ''' </summary>
    Public Shared Function GruposUsuario(ByVal Codigo_Usuario As String) As DataTable

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim DBCommand As Common.DbCommand
        Dim Dt As DataColumn
        Dim row As DataRow
        Dim sSQL As String = "SELECT G.idgrupo,G.grupo,L.codigo_usuario FROM erp_grupos G with (nolock) " +
                             "LEFT JOIN erp_grupo_usuario L with (nolock) ON G.idgrupo=L.idgrupo AND L.codigo_usuario=@codigo_usuario order by G.grupo "
        DBCommand = db.GetSqlStringCommand(sSQL)
        db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(Codigo_Usuario, ""))

        Dim dtTemporal As New DataTable

        Try
            dtTemporal = db.ExecuteDataSet(DBCommand).Tables(0)

            Dt = New DataColumn
            Dt.DataType = System.Type.GetType("System.Boolean")
            Dt.ColumnName = "marca"
            dtTemporal.Columns.Add(Dt)

            For Each row In dtTemporal.Rows
                ' A non-null joined code means membership. For example, groups A and B with the
                ' user only in B give marca False for A and True for B.
                row("marca") = Not IsDBNull(row("codigo_usuario"))
            Next
            ' AcceptChanges clears the added marca values from the change tracking, so only later
            ' user edits count as changes.
            dtTemporal.AcceptChanges()


            Return dtTemporal
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Companies linked to a user, limited to those whose codigo_estado is '01' or NULL. Because of
    ''' the LEFT JOIN, a link to an idempresa missing from empresas still appears, with a NULL
    ''' empresa name and flag_default "N".
    ''' </summary>
    Public Shared Function empresaPorUsuarios(ByVal codigo_usuario As String) As DataTable

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim DBCommand As Common.DbCommand
        Dim sSQL As String = "SELECT a.idempresa,b.empresa,ISNULL(b.flag_default,'N') AS flag_default " +
                             "FROM sys_usuarios_empresas a left join empresas b on a.idempresa=b.idempresa where " +
                             "a.codigo_usuario=@codigo_usuario and ISNULL(b.codigo_estado,'01')='01' "
        DBCommand = db.GetSqlStringCommand(sSQL)
        db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(codigo_usuario, ""))

        Dim dtTemporal As New DataTable

        Try
            dtTemporal = db.ExecuteDataSet(DBCommand).Tables(0)

            Return dtTemporal
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Sets codigo_estado to '02', which makes Verificar reject the user. Returns True only when
    ''' exactly one row changed, so an unknown code gives False.
    ''' </summary>
    Public Shared Function Bloquear(ByVal Codigo_Usuario As String) As Boolean

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim DBCommand As Common.DbCommand

        Dim sSQL As String = "UPDATE sys_usuarios SET codigo_estado='02' WHERE codigo_usuario=@codigo_usuario"
        DBCommand = db.GetSqlStringCommand(sSQL)
        db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(Codigo_Usuario, ""))

        Try
            Return db.ExecuteNonQuery(DBCommand) = 1

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Restores codigo_estado to '01', the value Verificar requires; returns True only when exactly
    ''' one row changed.
    ''' </summary>
    Public Shared Function DesBloquear(ByVal Codigo_Usuario As String) As Boolean

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim DBCommand As Common.DbCommand

        Dim sSQL As String = "UPDATE sys_usuarios SET codigo_estado='01' WHERE codigo_usuario=@codigo_usuario"
        DBCommand = db.GetSqlStringCommand(sSQL)
        db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(Codigo_Usuario, ""))

        Try
            Return db.ExecuteNonQuery(DBCommand) = 1

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Marks the user with codigo_estado '05', which ListaTodos filters out and Verificar rejects,
    ''' and then removes the user's group links. The row itself, its company links and its project
    ''' links are kept. The two statements run without a transaction, so a failure in the second
    ''' leaves the status change in place.
    ''' </summary>
    Public Shared Function Eliminar(ByVal Codigo_Usuario As String) As Boolean

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim DBCommand As Common.DbCommand

        Dim sSQL As String = "UPDATE sys_usuarios SET codigo_estado='05' WHERE codigo_usuario=@codigo_usuario"
        DBCommand = db.GetSqlStringCommand(sSQL)
        db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(Codigo_Usuario, ""))

        Try
            ' Group links are removed only when the status update hit exactly one row. The
            ' delete's own count is not checked, so a user with no groups still returns True.
            If db.ExecuteNonQuery(DBCommand) = 1 Then
                sSQL = "DELETE FROM erp_grupo_usuario WHERE codigo_usuario=@codigo_usuario"
                DBCommand = db.GetSqlStringCommand(sSQL)
                db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(Codigo_Usuario, ""))
                db.ExecuteNonQuery(DBCommand)
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Combo-box source: users with codigo_estado '01', excluding "Q", ordered by name.
    ''' </summary>
    Public Shared Function ListaCB() As DataTable

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim DBCommand As Common.DbCommand
        Dim sSQL As String = "SELECT codigo_usuario,nombre FROM sys_usuarios where codigo_estado='01' AND codigo_usuario<>'Q' ORDER BY nombre"

        DBCommand = db.GetSqlStringCommand(sSQL)

        Try

            Return db.ExecuteDataSet(DBCommand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Checks program access with a Tipo_Acceso argument. The "Q" setting returns True, and every
    ''' other user goes through the one-argument overload.
    ''' </summary>
    Public Shared Function EsAccesible(ByVal Programa As BusinessEntities.General.ePrograma, Tipo_Acceso As Definiciones.eTipoAcceso) As Boolean
        If ConfigurationManager.AppSettings("usuario_id") = "Q" Then
            Return True
        Else
            Return EsAccesible(Programa)
        End If
    End Function
    ''' <summary>
    ''' Program access for the user in the "usuario_id" app setting. "Q" always gets True. Otherwise
    ''' a grant through any of the user's groups (tipo 'G') is checked first, then a grant made
    ''' directly to the user (tipo 'U'), and either one is enough. Programa is concatenated into the
    ''' SQL as the enum's numeric value and matched against erp_acceso_det.codigo.
    ''' </summary>
    Public Shared Function EsAccesible(ByVal Programa As BusinessEntities.General.ePrograma) As Boolean

        If ConfigurationManager.AppSettings("usuario_id") = "Q" Then
            Return True
        Else
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim DBCommand As Common.DbCommand
            Dim sSQLGrupo As String = "SELECT COUNT(*) AS total FROM erp_grupo_usuario GU with (nolock) INNER JOIN erp_acceso A with (nolock) ON GU.idgrupo=A.idgrupo AND A.tipo='G' " +
                                      "INNER JOIN erp_acceso_det AD with (nolock) ON AD.idacceso=A.idacceso WHERE GU.codigo_usuario=@usuario_id AND AD.codigo=" & Programa
            Dim sSQLUsuario As String = "SELECT COUNT(*) AS total FROM erp_acceso A with (nolock) INNER JOIN erp_acceso_det D with (nolock) ON A.idacceso=D.idacceso " + _
                                        "AND A.tipo='U' WHERE A.codigo_usuario=@usuario_id AND D.codigo=" & Programa

            DBCommand = db.GetSqlStringCommand(sSQLGrupo)
            db.AddInParameter(DBCommand, "@usuario_id", DbType.String, If(ConfigurationManager.AppSettings("usuario_id"), ""))
            Try
                ' The direct-grant query runs only when the group count is zero, so users granted
                ' through groups need just one round trip.
                If db.ExecuteScalar(DBCommand) > 0 Then
                    Return True
                Else
                    DBCommand = db.GetSqlStringCommand(sSQLUsuario)
                    db.AddInParameter(DBCommand, "@usuario_id", DbType.String, If(ConfigurationManager.AppSettings("usuario_id"), ""))
                    DBCommand.CommandTimeout = 100000000
                    Return db.ExecuteScalar(DBCommand) > 0
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            
        End If
    End Function
    ''' <summary>
    ''' Module access for the configured user, checked against erp_acceso_det.idmodulo instead of
    ''' codigo. Several cases return True without a query: user "Q" for any module, user "SERMAT"
    ''' for Servicio_Tecnico, and any user at all for Central_de_citas or Servicio_TecnicoC. Other
    ''' cases use the same group-then-direct grant lookup as EsAccesible.
    ''' </summary>
    Public Shared Function EsAccesibleModulo(Modulo As BusinessEntities.General.eModulo) As Boolean

        If ConfigurationManager.AppSettings("usuario_id") = "Q" Then
            Return True
        ElseIf ConfigurationManager.AppSettings("usuario_id") = "SERMAT" And Modulo = BusinessEntities.General.eModulo.Servicio_Tecnico Then
            Return True
        ElseIf Modulo = BusinessEntities.General.eModulo.Central_de_citas Then
            Return True
        ElseIf Modulo = BusinessEntities.General.eModulo.Servicio_TecnicoC Then
            Return True
        Else
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim DBCommand As Common.DbCommand
            Dim sSQLGrupo As String = "SELECT COUNT(*) AS total FROM erp_grupo_usuario GU with (nolock) INNER JOIN erp_acceso A with (nolock) ON GU.idgrupo=A.idgrupo AND A.tipo='G' " +
                                      "INNER JOIN erp_acceso_det AD with (nolock) ON AD.idacceso=A.idacceso WHERE GU.codigo_usuario=@usuario_id AND AD.idmodulo=" & Modulo

            Dim sSQLUsuario As String = "SELECT COUNT(*) AS total FROM erp_acceso A with (nolock) INNER JOIN erp_acceso_det D with (nolock) ON A.idacceso=D.idacceso " + _
                                        "AND A.tipo='U' WHERE A.codigo_usuario=@usuario_id AND D.idmodulo=" & Modulo

            DBCommand = db.GetSqlStringCommand(sSQLGrupo)
            db.AddInParameter(DBCommand, "@usuario_id", DbType.String, If(ConfigurationManager.AppSettings("usuario_id"), ""))
            Try
                ' Group grants are tried first; the direct 'U' grant query runs only when no group
                ' grant exists.
                If db.ExecuteScalar(DBCommand) > 0 Then
                    Return True
                Else
                    DBCommand = db.GetSqlStringCommand(sSQLUsuario)
                    db.AddInParameter(DBCommand, "@usuario_id", DbType.String, If(ConfigurationManager.AppSettings("usuario_id"), ""))
                    Return db.ExecuteScalar(DBCommand) > 0
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            
        End If
    End Function
    ''' <summary>
    ''' Returns a table with one idmodulo column listing the modules the configured user can reach.
    ''' For "Q" it holds every value of eModulo. For other users it holds the distinct modules
    ''' granted through their groups only, so a module granted directly to the user, which
    ''' EsAccesibleModulo would accept, does not appear here.
    ''' </summary>
    Public Shared Function ModulosAccesibles() As DataTable

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim dt As New DataTable

        Try

            If ConfigurationManager.AppSettings("usuario_id") = "Q" Then
                'Si el usuario es administrador toma todos los módulos
                dt.Columns.Add("idmodulo", GetType(Integer))

                ' Enum.GetValues gives each defined member once, so "Q" gets one row per eModulo
                ' member.
                For Each i As BusinessEntities.General.eModulo In [Enum].GetValues(GetType(BusinessEntities.General.eModulo))
                    Dim row As DataRow = dt.NewRow()
                    row("idmodulo") = i
                    dt.Rows.Add(row)
                Next

                ' AcceptChanges leaves the built rows in Unchanged state, like those filled from
                ' the database on the other path.
                dt.AcceptChanges()

            Else

                Dim sSQL As String

                sSQL = "SELECT idmodulo FROM erp_grupo_usuario GU with (nolock) INNER JOIN erp_acceso A with (nolock) ON GU.idgrupo=A.idgrupo AND A.tipo='G' " &
                       "INNER JOIN erp_acceso_det AD with (nolock) ON AD.idacceso=A.idacceso WHERE GU.codigo_usuario=@usuario_id " &
                       "group by idmodulo "

                Dim DBCommand As Common.DbCommand = db.GetSqlStringCommand(sSQL)
                db.AddInParameter(DBCommand, "@usuario_id", DbType.String, If(ConfigurationManager.AppSettings("usuario_id"), ""))

                dt = db.ExecuteDataSet(DBCommand).Tables(0)

            End If
            
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Users with codigo_estado '01' in the given group, ordered by name. The group id goes into
    ''' the SQL as a number, and GROUP BY collapses any duplicate membership rows.
    ''' </summary>
    Public Shared Function cbUsuariosGrupo(IDGrupo As Int16) As DataTable

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim sSQL As String = "SELECT U.codigo_usuario,U.nombre FROM sys_usuarios U INNER JOIN erp_grupo_usuario G ON G.codigo_usuario=U.codigo_usuario " +
                             "WHERE U.codigo_estado='01' AND G.idgrupo=" & IDGrupo & " GROUP BY U.codigo_usuario,U.nombre ORDER BY U.nombre"
        Dim DBCommand As Common.DbCommand

        DBCommand = db.GetSqlStringCommand(sSQL)

        Try

            Return db.ExecuteDataSet(DBCommand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Users with codigo_estado '01' who, through a group grant, hold the given access type on the
    ''' given program. The program enum is matched to erp_programas.codigo through
    ''' erp_programa_acceso, and GROUP BY returns each user once even when several groups or grants
    ''' qualify. Only group memberships are joined, so access granted directly to a user is not
    ''' listed.
    ''' </summary>
    Public Shared Function cbUsuariosAcceso(IDPrograma As BusinessEntities.General.ePrograma, IDAcceso As BusinessEntities.Definiciones.eTipoAcceso) As DataTable

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim DBCommand As Common.DbCommand
        Dim sSQL As String = "SELECT U.codigo_usuario,S.nombre FROM erp_acceso A with (nolock) INNER JOIN erp_acceso_det D with (nolock) " & _
                                    "ON D.idacceso=A.idacceso INNER JOIN erp_grupo_usuario U with (nolock) ON U.idgrupo=A.idgrupo " & _
                                    "INNER JOIN sys_usuarios S with (nolock) ON S.codigo_usuario=U.codigo_usuario INNER JOIN erp_programa_acceso PA with (nolock) ON PA.idacceso=D.tipoacceso " & _
                                    "INNER JOIN erp_programas P with (nolock) ON P.idprograma=PA.idprograma WHERE " & _
                                    "D.tipoacceso=" & IDAcceso & " AND S.codigo_estado='01' AND P.codigo=" & IDPrograma & " " & _
                                    "GROUP BY U.codigo_usuario,S.nombre ORDER BY S.nombre"
        DBCommand = db.GetSqlStringCommand(sSQL)

        Try

            Return db.ExecuteDataSet(DBCommand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' All undeleted top-level projects, with idproyecto_padre 0, each with a "marca" flag set to
    ''' True when the user has a row in erp_usuario_proyecto. The result has exactly the columns
    ''' Grabar and Nuevo read back.
    ''' </summary>
    Public Shared Function ListaProyectos(Codigo_Usuario As String) As DataTable

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim DBCommand As Common.DbCommand
        Dim sSQL As String = "SELECT CAST(0 AS BIT) AS marca,idproyecto,proyecto ,empresa FROM proyectos a left join empresas b on a.idempresa=b.idempresa WHERE borrado=0 AND idproyecto_padre=0 ORDER BY proyecto"

        DBCommand = db.GetSqlStringCommand(sSQL)

        Dim dtTemporal As New DataTable

        Try
            ' Every project starts unmarked because the query casts 0 to BIT, and the second query
            ' only turns marks on.
            dtTemporal = db.ExecuteDataSet(DBCommand).Tables(0)

            sSQL = "SELECT idproyecto FROM erp_usuario_proyecto WHERE codigo_usuario=@codigo_usuario"
            DBCommand = db.GetSqlStringCommand(sSQL)
            db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(Codigo_Usuario, ""))
            Using dr As Common.DbDataReader = db.ExecuteReader(DBCommand)
                If dr.HasRows Then
                    While dr.Read
                        ' A linked project missing from the list, such as a child or deleted
                        ' project, finds no row and is skipped, so saving this table back drops
                        ' that link.
                        Dim find As DataRow() = dtTemporal.Select("idproyecto=" & dr("idproyecto"))
                        If find.Length > 0 Then
                            find(0)("marca") = True
                        End If
                    End While
                End If
            End Using
            
            ' AcceptChanges makes the marks count as original data, so later edits are the only
            ' changes tracked.
            dtTemporal.AcceptChanges()

            Return dtTemporal
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function cbSucursalHabiles() As DataTable

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim DBCommand As Common.DbCommand
        Dim sSQL As String = "SELECT CAST(0 AS BIT) AS marca,S.idcomedor AS idsucursal,S.comedor AS sucursal FROM comedor S INNER JOIN erp_usuario_sucursal U ON S.idcomedor=U.idsucursal " +
                             "WHERE U.codigo_usuario=@usuario_id GROUP BY S.idcomedor,S.comedor ORDER BY S.comedor "
        DBCommand = db.GetSqlStringCommand(sSQL)
        db.AddInParameter(DBCommand, "@usuario_id", DbType.String, If(ConfigurationManager.AppSettings("usuario_id"), ""))

        Dim dtDatos As New DataTable
        Try
            Return dtDatos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Basic profile save of an existing user: updates name, position, password and email, and
    ''' replaces group links with BE.Grupos, all in one transaction. Flags, company links and
    ''' project links are left as they are. It returns False after rollback on any row-count
    ''' mismatch or exception, and BE.Grupos must be non-Nothing.
    ''' </summary>
    Public Shared Function Grabar(ByVal BE As BusinessEntities.UsuarioBE) As Boolean
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim DBCommand As Common.DbCommand
        Dim sSQL = "UPDATE sys_usuarios SET nombre=@nombre,cargo=@cargo,clave=@clave,email=@email " +
                   "WHERE codigo_usuario=@codigo_usuario"

        DBCommand = db.GetSqlStringCommand(sSQL)
        db.AddInParameter(DBCommand, "@nombre", DbType.String, If(BE.Nombre, ""))
        db.AddInParameter(DBCommand, "@cargo", DbType.String, If(BE.Cargo, ""))
        db.AddInParameter(DBCommand, "@clave", DbType.String, If(BusinessEntities.Definiciones.ClaveCrear(BE.Clave), ""))
        db.AddInParameter(DBCommand, "@email", DbType.String, If(BE.Email, ""))
        db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(BE.Codigo_Usuario, ""))

        Using connection = db.CreateConnection()
            connection.Open()
            Dim transaction As Common.DbTransaction = connection.BeginTransaction

            Try

                If db.ExecuteNonQuery(DBCommand, transaction) <> 1 Then
                    transaction.Rollback()
                    Return False
                End If

                ' Groups are cleared first so the inserts below give exactly BE.Grupos. An empty
                ' list leaves the user with no groups.
                sSQL = "DELETE FROM erp_grupo_usuario WHERE codigo_usuario=@codigo_usuario"
                DBCommand = db.GetSqlStringCommand(sSQL)
                db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(BE.Codigo_Usuario, ""))
                db.ExecuteNonQuery(DBCommand, transaction)

                sSQL = ""

                If BE.Grupos.Count > 0 Then
                    For Each item In BE.Grupos
                        sSQL &= "INSERT INTO erp_grupo_usuario (idgrupo,codigo_usuario) VALUES (" & item & ",@codigo_usuario);"
                    Next

                    DBCommand = db.GetSqlStringCommand(sSQL)
                    db.AddInParameter(DBCommand, "@codigo_usuario", DbType.String, If(BE.Codigo_Usuario, ""))

                    ' The batch affected count must equal the number of ids, for example 3 for
                    ' three groups, or the whole save rolls back.
                    If db.ExecuteNonQuery(DBCommand, transaction) <> BE.Grupos.Count Then
                        transaction.Rollback()
                        Return False
                    End If
                End If

                transaction.Commit()
                Return True
            Catch ex As Exception
                transaction.Rollback()
                Return False
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Loads the configured user's group-based access rows (idmodulo, codigo, tipoacceso) into the
    ''' shared General.TB_Acceso table. When the "flag_elige_proyecto" app setting is "S", it also
    ''' loads the user's project and company pairs into General.TBProyectos. It must run after
    ''' "usuario_id" is set and before code that reads those shared tables.
    ''' </summary>
    Public Shared Sub CargaAccesos()
        Dim sSQL As String = "SELECT D.idmodulo,D.codigo,D.tipoacceso FROM erp_grupo_usuario U with (nolock) INNER JOIN erp_acceso A with (nolock) ON U.idgrupo=A.idgrupo  " +
                             "INNER JOIN erp_acceso_det D with (nolock) ON D.idacceso=A.idacceso WHERE U.codigo_usuario=@usuario_id"
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim DBCommand As Common.DbCommand

        DBCommand = db.GetSqlStringCommand(sSQL)
        db.AddInParameter(DBCommand, "@usuario_id", DbType.String, If(ConfigurationManager.AppSettings("usuario_id"), ""))

        Try
            BusinessEntities.General.TB_Acceso = db.ExecuteDataSet(DBCommand).Tables(0)

            ' Project rows are loaded only for "S". For any other value, General.TBProyectos is
            ' left as it was before this call.
            If ConfigurationManager.AppSettings("flag_elige_proyecto") = "S" Then
                ' The LEFT JOIN keeps links to projects missing from proyectos, with a NULL
                ' idempresa.
                sSQL = "SELECT U.idproyecto,P.idempresa FROM erp_usuario_proyecto U LEFT JOIN proyectos P ON U.idproyecto=P.idproyecto WHERE U.codigo_usuario=@usuario_id"
                DBCommand = db.GetSqlStringCommand(sSQL)
                db.AddInParameter(DBCommand, "@usuario_id", DbType.String, If(ConfigurationManager.AppSettings("usuario_id"), ""))

                BusinessEntities.General.TBProyectos = db.ExecuteDataSet(DBCommand).Tables(0)
            End If
        Catch ex As Exception
            ' Failures are not rethrown; after the message box the shared tables may hold old data
            ' or only the access rows, if the second query was the one that failed.
            MsgBox("No hay conexion al Servidor revise su conexion, se cerrará el sistema")
        End Try

    End Sub
End Class
