' Reads and writes product category records in m_familia_categorias on SQL Server through
' Enterprise Library. Each shared method builds its own SqlDatabase, using General.Conexion or,
' where Flag_SC is True, the "conexion_central" app setting. Writes run in one transaction: get or
' reuse an audit id through Auditoria_DAO, log a movement, run the statement, and commit only when
' every step succeeds, otherwise rolling back and restoring the entity's audit id. The listing
' merges categories with the rows of Familia_Linea_DAO and Familia_SubLinea_DAO into one
' three-level table. Every failure is rethrown as a plain Exception that carries only the original
' message.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities

''' <summary>
''' Stateless holder of shared methods; no field survives between calls, so each call opens its own
''' database object and connection.
''' </summary>
Public Class Familia_Categoria_DAO
    ''' <summary>
    ''' Builds one flat table for a three-level tree: category rows (nivel 1), then line rows (nivel
    ''' 2), then subline rows (nivel 3), appended in that order without sorting. For category "01",
    ''' line "03" and subline "02", the subline row gets familia_codigo and niveles "01.03.02",
    ''' familia_padre "01.03" and nivel 3.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Flag_SC As Boolean) As DataTable
        Dim sqlCad As String
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Database
        ' IIf evaluates both arguments, so the app setting and General.Conexion are both read
        ' whichever one Flag_SC picks.
        db = New SqlDatabase(IIf(Flag_SC, System.Configuration.ConfigurationManager.AppSettings.Item("conexion_central"), General.Conexion))
        Dim cmd As System.Data.Common.DbCommand

        ' The empty-string columns give category rows the same schema as the line and subline rows
        ' added below, which write into these column names; renaming a column here breaks those
        ' assignments.
        sqlCad = "SELECT codigo_categoria AS familia_codigo," & _
        "categoria AS familia_descripcion," & _
        "codigo_categoria,'' AS codigo_linea,'' AS codigo_sublinea," & _
        "categoria,'' AS linea,'' AS sublinea," & _
        "'' AS familia_padre,codigo_estado,ISNULL(idauditoria,0) AS idauditoria,abreviado," & _
        "codigo_categoria AS niveles,1 AS nivel " & _
        "FROM m_familia_categorias a"
        cmd = db.GetSqlStringCommand(sqlCad)
        Dim dtFamilias As DataTable = New DataTable
        Dim dtFamilia_Lineas As DataTable = New DataTable
        Dim dtFamilia_SubLineas As DataTable = New DataTable
        Try
            ' CommandTimeout is in seconds; the same value is set on every command in this class.
            cmd.CommandTimeout = 100000000
            dtFamilias = db.ExecuteDataSet(cmd).Tables(0)
            ' Both lists must expose codigo_categoria, codigo_linea, categoria, linea,
            ' codigo_estado, idauditoria and abreviado, and the subline list also codigo_sublinea
            ' and sublinea, or the Item lookups below throw.
            dtFamilia_Lineas = Familia_Linea_DAO.Listar_Todos("", Nothing, Flag_SC)
            dtFamilia_SubLineas = Familia_SubLinea_DAO.Listar_Todos("", "", Flag_SC)
            For Each fila As DataRow In dtFamilia_Lineas.Rows
                Dim dr As DataRow = dtFamilias.NewRow
                dr("familia_codigo") = fila.Item("codigo_categoria") & "." & fila.Item("codigo_linea")
                dr("familia_descripcion") = fila.Item("linea")
                dr("codigo_categoria") = fila.Item("codigo_categoria")
                dr("codigo_linea") = fila.Item("codigo_linea")
                dr("codigo_sublinea") = ""
                dr("categoria") = fila.Item("categoria")
                dr("linea") = fila.Item("linea")
                dr("sublinea") = ""
                ' A line's parent key is the bare category code, which matches that category row's
                ' familia_codigo.
                dr("familia_padre") = fila.Item("codigo_categoria")
                dr("codigo_estado") = fila.Item("codigo_estado")
                ' Copied as is; only the category query wraps idauditoria in ISNULL, so line rows
                ' can carry DBNull here.
                dr("idauditoria") = fila.Item("idauditoria")
                dr("abreviado") = fila.Item("abreviado")
                dr("niveles") = fila.Item("codigo_categoria") & "." & fila.Item("codigo_linea")
                dr("nivel") = 2
                dtFamilias.Rows.Add(dr)
            Next

            For Each fila As DataRow In dtFamilia_SubLineas.Rows
                Dim dr As DataRow = dtFamilias.NewRow
                dr("familia_codigo") = fila.Item("codigo_categoria") & "." & fila.Item("codigo_linea") & "." & fila.Item("codigo_sublinea")
                dr("familia_descripcion") = fila.Item("sublinea")
                dr("codigo_categoria") = fila.Item("codigo_categoria")
                dr("codigo_linea") = fila.Item("codigo_linea")
                dr("codigo_sublinea") = fila.Item("codigo_sublinea")
                dr("categoria") = fila.Item("categoria")
                dr("linea") = fila.Item("linea")
                dr("sublinea") = fila.Item("sublinea")
                ' A subline's parent key is "categoria.linea", the same string the line loop
                ' writes as that line's familia_codigo.
                dr("familia_padre") = fila.Item("codigo_categoria") & "." & fila.Item("codigo_linea")
                dr("codigo_estado") = fila.Item("codigo_estado")
                dr("idauditoria") = fila.Item("idauditoria")
                dr("abreviado") = fila.Item("abreviado")
                dr("niveles") = fila.Item("codigo_categoria") & "." & fila.Item("codigo_linea") & "." & fila.Item("codigo_sublinea")
                dr("nivel") = 3
                dtFamilias.Rows.Add(dr)
            Next
            ' Marks all added rows Unchanged, so callers get a table with no pending changes.
            dtFamilias.AcceptChanges()
            Return dtFamilias

        Catch ex As Exception ' CAPTURA DE ERRORES
            ' The new exception keeps only the message; the original type and stack trace are
            ' dropped.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns how many category rows carry this code, so 0 means the code is not in use. It always
    ''' uses the local connection, never the central one.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal Codigo_Categoria As String) As Integer
        Dim sqlCad As String
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Database

        sqlCad = "SELECT COUNT(codigo_categoria) FROM m_familia_categorias WHERE codigo_categoria=@codigo_categoria"
        db = New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand
        cmd = db.GetSqlStringCommand(sqlCad)
        ' A Nothing code is sent as "", so it matches only rows whose code is the empty string.
        db.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
        Try
            cmd.CommandTimeout = 100000000
            Return CInt(db.ExecuteScalar(cmd))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a category and returns its code, or "" when audit creation, audit logging or the
    ''' insert does not succeed. With Cod_Def True the code in BE is used as given; otherwise the
    ''' next numeric code is computed inside the same transaction.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Familia_Categoria_BE, ByVal Cod_Def As Boolean) As String
        Dim sqlCad As String = ""
        Dim Codigo_Categoria As String = ""
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Database
        db = New SqlDatabase(General.Conexion)

        Try
            Using CN As System.Data.Common.DbConnection = db.CreateConnection
                CN.Open()
                Dim TX As System.Data.Common.DbTransaction = CN.BeginTransaction
                ' Saved so that a rollback does not leave BE holding an audit id whose row was
                ' rolled back.
                Dim IdAuditoriaPrevio = BE.IdAuditoria

                Try
                    ' A header is created only when BE has none; a value still 0 or negative
                    ' afterwards skips straight to the rollback below.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("M_FAMILIA_CATEGORIAS", TX)
                    If BE.IdAuditoria > 0 Then
                        ' The movement is logged as Modo_Apertura.Nuevo with the category name,
                        ' inside TX, so it is undone with everything else on rollback.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, Modo_Apertura.Nuevo, BE.Categoria, TX) = True Then
                            If Cod_Def = True Then
                                Codigo_Categoria = BE.Codigo_Categoria
                            Else
                                Dim sqlSub As String
                                ' UPDLOCK with HOLDLOCK keeps the read range locked until TX ends,
                                ' so two concurrent inserts cannot both read the same maximum and
                                ' produce the same code. The CAST fails if any stored code is not
                                ' numeric.
                                sqlSub = "SELECT TOP 1 CAST(codigo_categoria AS INT) AS codigo_categoria FROM m_familia_categorias WITH (UPDLOCK, HOLDLOCK) ORDER BY CAST(codigo_categoria AS INT) DESC"
                                Dim cmdSub As System.Data.Common.DbCommand
                                cmdSub = db.GetSqlStringCommand(sqlSub)
                                cmdSub.CommandTimeout = 100000000
                                Using DRSUB As System.Data.Common.DbDataReader = db.ExecuteReader(cmdSub, TX)
                                    If DRSUB.HasRows = True Then
                                        While DRSUB.Read
                                            ' Val yields a Double, and "00" pads to at least two
                                            ' digits: a maximum of 7 gives "08", and 99 gives
                                            ' "100".
                                            Dim codigo As Double = Val(DRSUB.Item("codigo_categoria")) + 1
                                            Codigo_Categoria = codigo.ToString("00")
                                        End While
                                    Else
                                        ' An empty table starts numbering at "01".
                                        Codigo_Categoria = "01"
                                    End If
                                End Using
                                cmdSub.Dispose()
                            End If
                            ' flag_prodterm 'N', flag_new 'S' and flag_surtido 'N' are fixed
                            ' literals; every other column comes from BE or the computed code.
                            sqlCad = "INSERT INTO m_familia_categorias " &
                            "(codigo_categoria,categoria,codigo_estado,flag_prodterm,flag_new,flag_existencia,flag_predeterminado,flag_surtido,codigo_ubicacion,idauditoria,abreviado) " &
                            "VALUES (@codigo_categoria,@categoria," &
                            "@codigo_estado,'N','S',"
                            sqlCad = sqlCad + "@flag_existencia,@flag_predeterminado,'N',"
                            sqlCad = sqlCad + "@codigo_ubicacion,"
                            sqlCad = sqlCad & "@idauditoria,@abreviado" & ")"
                            Dim cmd As System.Data.Common.DbCommand
                            cmd = db.GetSqlStringCommand(sqlCad)
                            db.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
                            db.AddInParameter(cmd, "@categoria", DbType.String, If(BE.Categoria, ""))
                            db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            db.AddInParameter(cmd, "@flag_existencia", DbType.String, If(BE.Flag_Existencia, ""))
                            db.AddInParameter(cmd, "@flag_predeterminado", DbType.String, If(BE.Flag_Predeterminado, ""))
                            ' A Codigo_Ubicacion of 0 is stored as NULL and any other value as its
                            ' string form; Obtener turns NULL back into 0, so the value survives a
                            ' round trip.
                            db.AddInParameter(cmd, "@codigo_ubicacion", DbType.String, If(BE.Codigo_Ubicacion = 0, DBNull.Value, CObj(CStr(BE.Codigo_Ubicacion))))
                            db.AddInParameter(cmd, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            db.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            cmd.CommandTimeout = 100000000
                            ' Only exactly one inserted row commits; any other count falls through
                            ' to the rollback below.
                            If db.ExecuteNonQuery(cmd, TX) = 1 Then
                                TX.Commit()
                                Return Codigo_Categoria
                            End If
                        End If
                    End If
                    ' Reached when the audit id is not positive, movement logging returns False,
                    ' or the insert count is not 1.
                    TX.Rollback()
                    BE.IdAuditoria = IdAuditoriaPrevio
                    Return ""
                Catch ex As Exception
                    TX.Rollback()
                    BE.IdAuditoria = IdAuditoriaPrevio
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch x As Exception
            Throw New Exception(x.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the entity for the code, or, when no row matches, a new entity whose
    ''' Codigo_Categoria is "", which is how callers can tell it was not found. Usuario_comprador is
    ''' never read here.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Categoria As String, ByVal Flag_SC As Boolean) As Familia_Categoria_BE
        Dim sqlCad As String
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Database
        db = New SqlDatabase(IIf(Flag_SC, System.Configuration.ConfigurationManager.AppSettings.Item("conexion_central"), General.Conexion))
        sqlCad = "SELECT codigo_categoria,categoria,codigo_estado,flag_predeterminado,flag_existencia,codigo_ubicacion,idauditoria,abreviado " & _
        "FROM m_familia_categorias a WHERE codigo_categoria=@codigo_categoria"
        Dim cmd As System.Data.Common.DbCommand
        cmd = db.GetSqlStringCommand(sqlCad)
        db.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
        Dim BE As New Familia_Categoria_BE
        Try
            cmd.CommandTimeout = 100000000
            Using DR As System.Data.Common.DbDataReader = db.ExecuteReader(cmd)
                If DR.HasRows = True Then
                    ' If several rows matched, the last one read wins.
                    While DR.Read
                        BE.Codigo_Categoria = IIf(IsDBNull(DR.Item("codigo_categoria")) = True, "", DR.Item("codigo_categoria"))
                        BE.Categoria = IIf(IsDBNull(DR.Item("categoria")) = True, "", DR.Item("categoria"))
                        ' NULL columns become defaults: estado "01", both flags "N", ubicacion and
                        ' audit id 0, text "".
                        BE.Codigo_Estado = IIf(IsDBNull(DR.Item("codigo_estado")) = True, "01", DR.Item("codigo_estado"))
                        BE.Flag_Predeterminado = IIf(IsDBNull(DR.Item("flag_predeterminado")) = True, "N", DR.Item("flag_predeterminado"))
                        BE.Flag_Existencia = IIf(IsDBNull(DR.Item("flag_existencia")) = True, "N", DR.Item("flag_existencia"))
                        BE.Codigo_Ubicacion = IIf(IsDBNull(DR.Item("codigo_ubicacion")) = True, 0, DR.Item("codigo_ubicacion"))
                        BE.IdAuditoria = IIf(IsDBNull(DR.Item("idauditoria")) = True, 0, DR.Item("idauditoria"))
                        BE.Abreviado = IIf(IsDBNull(DR.Item("abreviado")) = True, "", DR.Item("abreviado"))
                    End While
                    Return BE
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        ' Reached only when the reader has no rows.
        BE.Codigo_Categoria = ""
        Return BE
    End Function

    ''' <summary>
    ''' Sets the buyer on every line of the category in its own transaction. Because the helper
    ''' accepts any count of 0 or more, a category with no lines still returns True.
    ''' </summary>
    Public Shared Function actualizaCompradorLineas(ByVal codigo_categoria As String, ByVal comprador As String) As Boolean
        Dim resultado As Boolean = False
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Database
        db = New SqlDatabase(General.Conexion)
        Try
            Using CN As System.Data.Common.DbConnection = db.CreateConnection
                CN.Open()
                Dim TX As System.Data.Common.DbTransaction = CN.BeginTransaction
                Try
                    If actualizaCompradorTX(db, "m_familia_lineas", codigo_categoria, comprador, TX) Then
                        TX.Commit()
                        resultado = True
                    Else
                        resultado = False
                        TX.Rollback()
                    End If

                Catch ex As Exception
                    resultado = False
                    TX.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch x As Exception
            Throw New Exception(x.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Same as the line version but for m_familia_sublineas; a category with no sublines also
    ''' returns True.
    ''' </summary>
    Public Shared Function actualizaCompradorSubLineas(ByVal codigo_categoria As String, ByVal comprador As String) As Boolean
        Dim resultado As Boolean = False
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Database
        db = New SqlDatabase(General.Conexion)
        Try
            Using CN As System.Data.Common.DbConnection = db.CreateConnection
                CN.Open()
                Dim TX As System.Data.Common.DbTransaction = CN.BeginTransaction
                Try
                    If actualizaCompradorTX(db, "m_familia_sublineas", codigo_categoria, comprador, TX) Then
                        TX.Commit()
                        resultado = True
                    Else
                        resultado = False
                        TX.Rollback()
                    End If

                Catch ex As Exception
                    resultado = False
                    TX.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch x As Exception
            Throw New Exception(x.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Runs on the caller's transaction and never commits or rolls back itself. The table name goes
    ''' straight into the SQL text, so only the literal table names used in this class are passed.
    ''' </summary>
    Private Shared Function actualizaCompradorTX(ByVal db As Microsoft.Practices.EnterpriseLibrary.Data.Database, ByVal tabla As String, ByVal codigo_categoria As String, ByVal comprador As String, ByVal TX As System.Data.Common.DbTransaction) As Boolean
        Dim cmd As System.Data.Common.DbCommand
        cmd = db.GetSqlStringCommand("update " & tabla & " set usuario_comprador = @comprador where codigo_categoria = @codigo_categoria ")
        db.AddInParameter(cmd, "@comprador", DbType.String, If(comprador, ""))
        db.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(codigo_categoria, ""))
        cmd.CommandTimeout = 100000000
        ' ExecuteNonQuery returns the affected row count, so zero matches still counts as success
        ' here.
        Return db.ExecuteNonQuery(cmd, TX) >= 0
    End Function

    ''' <summary>
    ''' Updates the category and, in the same transaction, copies Usuario_comprador to all its lines
    ''' and sublines; everything commits together or not at all. Returns False when the code matches
    ''' no row, since the update must affect exactly one.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Familia_Categoria_BE) As Boolean
        Dim sqlCad As String = ""
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Database
        db = New SqlDatabase(General.Conexion)
        Try
            Using CN As System.Data.Common.DbConnection = db.CreateConnection
                CN.Open()
                Dim TX As System.Data.Common.DbTransaction = CN.BeginTransaction
                Dim IdAuditoriaPrevio = BE.IdAuditoria
                Try
                    ' Same audit sequence as Nuevo, but the movement is logged as
                    ' Modo_Apertura.Edicion.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("M_FAMILIA_CATEGORIAS", TX)
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, Modo_Apertura.Edicion, BE.Categoria, TX) = True Then
                            sqlCad = "UPDATE m_familia_categorias SET categoria=@categoria,"
                            sqlCad = sqlCad & "codigo_estado=@codigo_estado," & _
                            "flag_predeterminado=@flag_predeterminado," & _
                            "flag_existencia=@flag_existencia, " & _
                            "codigo_ubicacion=@codigo_ubicacion," & _
                            "abreviado=@abreviado, " & _
                            "idauditoria=@idauditoria " & _
                            "WHERE codigo_categoria=@codigo_categoria"
                            Dim cmd As System.Data.Common.DbCommand
                            cmd = db.GetSqlStringCommand(sqlCad)
                            db.AddInParameter(cmd, "@categoria", DbType.String, If(BE.Categoria, ""))
                            db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            db.AddInParameter(cmd, "@flag_predeterminado", DbType.String, If(BE.Flag_Predeterminado, ""))
                            db.AddInParameter(cmd, "@flag_existencia", DbType.String, If(BE.Flag_Existencia, ""))
                            ' Same 0-to-NULL mapping as the insert, so an update can clear the
                            ' location.
                            db.AddInParameter(cmd, "@codigo_ubicacion", DbType.String, If(BE.Codigo_Ubicacion = 0, DBNull.Value, CObj(CStr(BE.Codigo_Ubicacion))))
                            db.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            db.AddInParameter(cmd, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            db.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(BE.Codigo_Categoria, ""))
                            cmd.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(cmd, TX) = 1 Then
                                Dim flag As Boolean
                                ' These buyer updates run inside TX, so a rollback of TX undoes
                                ' them too.
                                flag = actualizaCompradorTX(db, "m_familia_lineas", BE.Codigo_Categoria, BE.Usuario_comprador, TX)
                                If (flag) Then
                                    ' Sublines are updated only after the line update has
                                    ' succeeded.
                                    Dim resultados = actualizaCompradorTX(db, "m_familia_sublineas", BE.Codigo_Categoria, BE.Usuario_comprador, TX)
                                    If (resultados) Then
                                        TX.Commit()
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Reached when the audit id is not positive, logging fails, or the category
                    ' update does not hit exactly one row. The audit id is then restored as in
                    ' Nuevo.
                    TX.Rollback()
                    BE.IdAuditoria = IdAuditoriaPrevio
                    Return False
                Catch ex As Exception
                    TX.Rollback()
                    BE.IdAuditoria = IdAuditoriaPrevio
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch x As Exception
            Throw New Exception(x.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists active categories (codigo_estado '01' or NULL) ordered by name and adds an empty
    ''' Object column "imagen" for callers to fill. With Flag_Todos, a "TODAS LAS CATEGORIAS" row
    ''' with code "" is appended after the sorted rows, with idcategoria, abreviado and imagen left
    ''' DBNull.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal Flag_Todos As Boolean, ByVal Flag_SC As Boolean) As DataTable
        Dim sqlCad As String
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Database
        db = New SqlDatabase(IIf(Flag_SC, System.Configuration.ConfigurationManager.AppSettings.Item("conexion_central"), General.Conexion))
        sqlCad = "SELECT codigo_categoria,categoria,idcategoria,ISNULL(abreviado,'') AS abreviado FROM m_familia_categorias WHERE ISNULL(codigo_estado,'01')='01' ORDER BY categoria"
        Dim cmd As System.Data.Common.DbCommand
        cmd = db.GetSqlStringCommand(sqlCad)
        Dim dt As DataTable = New DataTable
        Dim colImagen As New DataColumn

        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            colImagen = New DataColumn
            ' Typed as Object so callers can store any value, such as an image, without a
            ' conversion.
            colImagen.DataType = System.Type.GetType("System.Object")
            colImagen.ColumnName = "imagen"
            dt.Columns.Add(colImagen)
            dt.AcceptChanges()
            If Flag_Todos = True Then
                Dim dr As DataRow = dt.NewRow
                dr("codigo_categoria") = ""
                dr("categoria") = "TODAS LAS CATEGORIAS"
                dt.Rows.Add(dr)
                dt.AcceptChanges()
            End If
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads idcategoria and categoria from the familia_categorias table, not m_familia_categorias,
    ''' using the same active filter and order. It always uses the local connection and adds no
    ''' extra columns.
    ''' </summary>
    Public Shared Function Lista_Categorias_CB() As DataTable
        Dim sqlCad As String
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Database
        db = New SqlDatabase(General.Conexion)
        sqlCad = "SELECT idcategoria,categoria FROM familia_categorias WHERE ISNULL(codigo_estado,'01')='01' ORDER BY categoria"
        Dim cmd As System.Data.Common.DbCommand
        cmd = db.GetSqlStringCommand(sqlCad)
        Dim dt As DataTable = New DataTable
        Dim colImagen As New DataColumn

        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes one category with no audit record and no transaction. Returns True only when exactly
    ''' one row is removed, so an unknown code returns False; lines and sublines of the category are
    ''' not touched here.
    ''' </summary>
    Public Shared Function Elimina(ByVal Codigo_Categoria As String) As Boolean
        Dim sqlCad As String = ""
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Database
        db = New SqlDatabase(General.Conexion)
        Try
            sqlCad = "DELETE FROM m_familia_categorias WHERE codigo_categoria" & _
            "=@codigo_categoria"
            Dim cmd As System.Data.Common.DbCommand
            cmd = db.GetSqlStringCommand(sqlCad)
            db.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
