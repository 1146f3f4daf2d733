' Reads and writes rows of the familia_sublineas table, each keyed by the triple idcategoria,
' idlinea, idsublinea, and the matching accounting rows in FAMILIA_SUBLINEAS_PLANCONTABLE, through
' Shared functions built on the Enterprise Library SqlDatabase wrapper. Several readers take a
' Flag_SC switch that selects the connection string stored under the conexion_central app setting
' instead of General.Conexion; every writer uses General.Conexion. Nuevo, Actualiza and
' ActualizaCuentaSubLinea open their own connection and transaction, make sure the entity carries
' an audit id from Auditoria_DAO, log a movement under it, and only then run their statement.
' Every method rethrows failures as a new Exception that carries only the original message.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Configuration
Imports TelviZo.BusinessEntities

''' <summary>
''' Holds no state: every member is Shared and creates its own SqlDatabase per call, so callers need
''' no instance and no particular order of calls.
''' </summary>
Public Class FamiliaSubLinea_DAO

    ''' <summary>
    ''' Returns every sub-line with its category name, line name and the buyer's name looked up in
    ''' sys_usuarios. The joins are LEFT joins, so a sub-line without a matching category or line
    ''' row still appears with null names, and a null idauditoria is reported as 0.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal idcategoria As String, ByVal idlinea As String, ByVal Flag_SC As Boolean) As DataTable
        ' IIf evaluates both arguments before choosing, so General.Conexion is read even when the
        ' conexion_central setting is the one used.
        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings.Item("conexion_central"), General.Conexion))
        Dim strQuery As String = "SELECT a.idcategoria,a.idlinea,a.idsublinea,a.sublinea,a.codigo_estado,ISNULL(a.idauditoria,0) AS idauditoria,a.abreviado,b.categoria,c.linea, comprador=(select nombre from sys_usuarios where codigo_usuario = a.usuario_comprador) " &
                                 " FROM familia_sublineas a LEFT JOIN m_familia_categorias b ON a.idcategoria=b.idcategoria LEFT JOIN m_familia_lineas c ON a.idcategoria=c.idcategoria AND a.idlinea=c.idlinea "
        ' Filtering happens only when both ids are non-empty: a call with "01" and "" drops the
        ' WHERE clause and returns sub-lines of every category. Nothing compares equal to "" in
        ' VB, so a Nothing argument also turns filtering off.
        Dim filtrar As Boolean = idcategoria <> "" And idlinea <> ""
        If filtrar Then
            ' The FROM text already ends in a space, so the clause can be appended without a
            ' separator.
            strQuery += "WHERE a.idcategoria=@idcategoria AND a.idlinea=@idlinea"

        End If

        Dim cmd As DbCommand = db.GetSqlStringCommand(strQuery)
        Try
            cmd.CommandTimeout = 100000000
            ' Parameters are added under the same condition as the WHERE clause, so the command
            ' only carries names its text uses.
            If filtrar Then
                cmd.Parameters.Add(New SqlParameter("@idcategoria", SqlDbType.VarChar))
                cmd.Parameters("@idcategoria").Value = idcategoria
                cmd.Parameters.Add(New SqlParameter("@idlinea", SqlDbType.VarChar))
                cmd.Parameters("@idlinea").Value = idlinea
            End If
            ' The query yields a single result set, so only Tables(0) of the loaded DataSet is
            ' returned.
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Wider listing over familia_categorias and familia_lineas: each sub-line also gets its five
    ''' accounts from FAMILIA_SUBLINEAS_PLANCONTABLE (empty string when absent), the sequence
    ''' numbers of sub-line, category and line, and the SUNAT segment, family and class, with the
    ''' class name exposed under the column alias SUNAT. The SUNAT tables are read WITH (NOLOCK), so
    ''' their columns can include changes not yet committed by other transactions.
    ''' </summary>
    Public Shared Function ListarTodosNuevo(ByVal idcategoria As Integer, ByVal idlinea As Integer, Flag_SC As Boolean) As DataTable
        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings.Item("conexion_central"), General.Conexion))
        ' The SUNAT segment is reached through the category's idsegmento_sunat, the family through
        ' that segment plus the line's idfamilia_sunat, and the class through the sub-line's own
        ' idclase_sunat.
        Dim strQuery As String = "SELECT a.idcategoria,a.idlinea,a.idsublinea,a.sublinea,a.codigo_estado,ISNULL(a.idauditoria,0) AS idauditoria,a.abreviado,b.categoria,c.linea, comprador=(select nombre from sys_usuarios where codigo_usuario = a.usuario_comprador) " &
                                 " ,isnull(d.cuenta_venta,'') as cuenta_venta,isnull(d.cuenta_compra,'') as cuenta_compra,isnull(d.cuenta_activo,'') as cuenta_activo" &
                                 " ,isnull(d.cuenta_gasto,'') as cuenta_gasto,isnull(d.cuenta_costo,'') as cuenta_costo" &
                                 " ,a.secuencia_sublinea,b.secuencia_categoria,c.secuencia_linea" &
                                 ",f.idsegmento_sunat,f.segmento_sunat,c.idfamilia_sunat,g.familia_sunat,e.idclase_sunat,e.clase_sunat as SUNAT" &
                                 " FROM familia_sublineas a LEFT JOIN familia_categorias b ON a.idcategoria=b.idcategoria LEFT JOIN familia_lineas c ON a.idcategoria=c.idcategoria AND a.idlinea=c.idlinea" &
                                 " left join FAMILIA_SUBLINEAS_PLANCONTABLE d on  a.idcategoria=d.idcategoria AND a.idlinea=d.idlinea  AND a.idsublinea=d.idsublinea" &
                                 " left join familia_segmento_sunat f with(nolock) on f.idsegmento_sunat = b.idsegmento_sunat" &
                                 " left join familia_familia_sunat g with(nolock) on g.idsegmento_sunat = b.idsegmento_sunat and g.idfamilia_sunat = c.IDFAMILIA_SUNAT" &
                                 " left join familia_clase_sunat e with(nolock) on e.idclase_sunat = a.idclase_sunat "
        ' Here 0 plays the role the empty string plays in Listar_Todos: both ids must be non-zero
        ' to filter, so (3, 0) lists every sub-line. The integers are written into quoted
        ' literals, so (3, 7) appends WHERE a.idcategoria='3' AND a.idlinea='7'.
        If idcategoria <> 0 And idlinea <> 0 Then
            strQuery += "WHERE a.idcategoria='" & idcategoria & "' AND a.idlinea='" & idlinea & "'"

        End If

        Dim cmd As DbCommand = db.GetSqlStringCommand(strQuery)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public Shared Function buscaSecuencia(ByVal idcategoria As Integer, ByVal idlinea As Integer, ByVal secuencia As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim dvResultado As Boolean
        Dim strQuery As String = "select count(secuencia_sublinea) from familia_sublineas where idcategoria=@1 and idlinea=@2 and secuencia_sublinea=@3"
        Dim cmd As DbCommand = db.GetSqlStringCommand(strQuery)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idcategoria
            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
            cmd.Parameters("@2").Value = idlinea
            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
            cmd.Parameters("@3").Value = secuencia
            Dim dato As Object = db.ExecuteScalar(cmd)

            ' ExecuteScalar hands back the COUNT boxed as Object; the comparison with 0 relies on
            ' late-bound conversion of that value.
            If dato > 0 Then
                dvResultado = True
            Else
                dvResultado = False
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        ' dvResultado is only True when the count exceeded zero.
        Return dvResultado
    End Function

    Public Shared Function Contar_Registro(ByVal idcategoria As Integer, ByVal idlinea As Integer, ByVal idsublinea As Integer) As Integer
        Dim strQuery As String = "SELECT COUNT(idsubLinea)" & _
                                 " FROM familia_sublineas WHERE idcategoria='" & idcategoria & "' AND idlinea='" & idlinea & "' "

        ' Zero means no sub-line filter. The added text starts with AND because the base query
        ' already holds a WHERE clause and ends in a space.
        If idsublinea <> 0 Then
            strQuery = strQuery & "AND idsublinea='" & idsublinea & "'"
        End If

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(strQuery)
        Try
            cmd.CommandTimeout = 100000000
            ' The scalar count is converted to the declared Integer return type on the way out.
            Return db.ExecuteScalar(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a sub-line inside one transaction and returns the id it was stored under, or "" when
    ''' the audit step or the insert reports nothing done. With Cod_Def True the caller's
    ''' BE.IdsubLinea is kept; otherwise the id is one more than the highest idsublinea in the whole
    ''' table, regardless of category and line.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Familia_SubLinea_BE, ByVal Cod_Def As Boolean) As String
        Dim cmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim strQuery As String = ""
        Dim Codigo As String = ""


        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Using ts As DbTransaction = cn.BeginTransaction
                    Try
                        ' An entity without an audit id gets one created through the same
                        ' transaction before anything else is written.
                        If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("familia_sublineas", ts)
                        ' A non-positive audit id skips all work and falls through to the rollback
                        ' below.
                        If BE.IdAuditoria > 0 Then
                            ' Movement type 1 is logged here, while Actualiza logs type 2; the
                            ' sub-line's name is passed as the movement text.
                            If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.SubLinea, ts) Then
                                If Cod_Def Then
                                    Codigo = BE.IdsubLinea
                                Else
                                    ' UPDLOCK with HOLDLOCK keeps the row and range read here
                                    ' locked until the transaction ends, so a concurrent Nuevo
                                    ' waits at this read instead of getting the same maximum and
                                    ' producing the same id.
                                    strQuery = "SELECT TOP 1 idsublinea FROM familia_sublineas WITH (UPDLOCK, HOLDLOCK) ORDER BY idsublinea DESC"
                                    cmd = db.GetSqlStringCommand(strQuery)
                                    cmd.CommandTimeout = 100000000
                                    Using dr As DbDataReader = db.ExecuteReader(cmd, ts)
                                        If dr.HasRows Then
                                            Do While dr.Read
                                                ' TOP 1 makes this loop run once. Val turns the
                                                ' stored id into a number before adding 1, so a
                                                ' highest id of "41" gives 42, held as the string
                                                ' "42" in Codigo.
                                                Codigo = Val(dr.Item("idsublinea")) + 1
                                            Loop
                                        Else
                                            ' An empty table starts numbering at 1.
                                            Codigo = 1
                                        End If
                                    End Using
                                    ' Disposed before cmd is reassigned to the insert command.
                                    cmd.Dispose()
                                End If
                                strQuery = "INSERT INTO familia_sublineas (idcategoria,idlinea,idsublinea,sublinea,codigo_estado,abreviado,idauditoria,usuario_comprador,secuencia_sublinea,idclase_sunat) " & _
                                           "VALUES (@idcategoria,@idlinea,@idsublinea,@sublinea,@codigo_estado,@abreviado,@idauditoria,@usuario_comprador,@secuencia_sublinea,@idclase_sunat);"

                                cmd = db.GetSqlStringCommand(strQuery)
                                cmd.CommandTimeout = 100000000
                                cmd.Parameters.Add(New SqlParameter("@idcategoria", SqlDbType.VarChar))
                                ' Nothing string properties are sent as empty strings, not as
                                ' database NULL; ActualizaCuentaSubLinea does the opposite for its
                                ' account fields.
                                cmd.Parameters("@idcategoria").Value = If(BE.Idcategoria, "")
                                cmd.Parameters.Add(New SqlParameter("@idlinea", SqlDbType.VarChar))
                                cmd.Parameters("@idlinea").Value = If(BE.Idlinea, "")
                                cmd.Parameters.Add(New SqlParameter("@idsublinea", SqlDbType.VarChar))
                                cmd.Parameters("@idsublinea").Value = If(Codigo, "")
                                cmd.Parameters.Add(New SqlParameter("@sublinea", SqlDbType.VarChar))
                                cmd.Parameters("@sublinea").Value = If(BE.SubLinea, "")
                                cmd.Parameters.Add(New SqlParameter("@codigo_estado", SqlDbType.VarChar))
                                cmd.Parameters("@codigo_estado").Value = If(BE.Codigo_Estado, "")
                                cmd.Parameters.Add(New SqlParameter("@abreviado", SqlDbType.VarChar))
                                cmd.Parameters("@abreviado").Value = If(BE.Abreviado, "")
                                cmd.Parameters.Add(New SqlParameter("@idauditoria", SqlDbType.Int))
                                cmd.Parameters("@idauditoria").Value = BE.IdAuditoria
                                cmd.Parameters.Add(New SqlParameter("@usuario_comprador", SqlDbType.VarChar))
                                cmd.Parameters("@usuario_comprador").Value = If(BE.Usuario_comprador, "")
                                cmd.Parameters.Add(New SqlParameter("@secuencia_sublinea", SqlDbType.Int))
                                cmd.Parameters("@secuencia_sublinea").Value = BE.Secuencia_sublinea
                                cmd.Parameters.Add(New SqlParameter("@idclase_sunat", SqlDbType.VarChar))
                                cmd.Parameters("@idclase_sunat").Value = If(BE.IdClase_SUNAT, "")
                                ' Commits only when at least one row was inserted; Exit Function
                                ' leaves with Codigo already set as the result, skipping the
                                ' rollback path.
                                If db.ExecuteNonQuery(cmd, ts) >= 1 Then
                                    ts.Commit()
                                    Nuevo = Codigo
                                    Exit Function
                                End If

                            End If
                        End If
                        ' Reached when the audit id, the movement log or the insert reported
                        ' failure: everything done through ts is undone and "" tells the caller
                        ' nothing was stored.
                        ts.Rollback()
                        Nuevo = ""

                    Catch ex As Exception
                        ' Any error rolls back all work done through ts, audit steps included,
                        ' before the exception is passed up.
                        ts.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one sub-line by its three-part key, replacing each database NULL with a default: ""
    ''' for text, 0 for idauditoria and secuencia_sublinea, and "01" for codigo_estado. When no row
    ''' matches, the returned entity has IdsubLinea set to "", which marks the miss.
    ''' </summary>
    Public Shared Function Obtener(ByVal idcategoria As String, ByVal idlinea As String, ByVal idsublinea As String, ByVal Flag_SC As Boolean) As Familia_SubLinea_BE
        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings.Item("conexion_central"), General.Conexion))
        Dim strQuery As String = "SELECT idcategoria,idlinea,idsublinea,sublinea,abreviado,codigo_estado,idauditoria,usuario_comprador " & _
                                 ",secuencia_sublinea,idclase_sunat" &
                                 " FROM familia_sublineas a WHERE idcategoria=@idcategoria AND idlinea=@idlinea AND idsublinea=@idsublinea"
        Dim cmd As DbCommand = db.GetSqlStringCommand(strQuery)
        Dim BE As New Familia_SubLinea_BE
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@idcategoria", SqlDbType.VarChar))
            cmd.Parameters("@idcategoria").Value = If(idcategoria, "")
            cmd.Parameters.Add(New SqlParameter("@idlinea", SqlDbType.VarChar))
            cmd.Parameters("@idlinea").Value = If(idlinea, "")
            cmd.Parameters.Add(New SqlParameter("@idsublinea", SqlDbType.VarChar))
            cmd.Parameters("@idsublinea").Value = If(idsublinea, "")
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    ' If several rows matched, each pass overwrites the fields and the last row
                    ' read wins.
                    Do While dr.Read
                        BE.Idcategoria = IIf(IsDBNull(dr.Item("idcategoria")) = True, "", dr.Item("idcategoria"))
                        BE.Idlinea = IIf(IsDBNull(dr.Item("idlinea")) = True, "", dr.Item("idlinea"))
                        BE.IdsubLinea = IIf(IsDBNull(dr.Item("idsublinea")) = True, "", dr.Item("idsublinea"))
                        BE.SubLinea = IIf(IsDBNull(dr.Item("sublinea")) = True, "", dr.Item("sublinea"))
                        BE.Abreviado = IIf(IsDBNull(dr.Item("abreviado")) = True, "", dr.Item("abreviado"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr.Item("codigo_estado")) = True, "01", dr.Item("codigo_estado"))
                        BE.IdAuditoria = IIf(IsDBNull(dr.Item("idauditoria")) = True, 0, dr.Item("idauditoria"))
                        BE.Usuario_comprador = IIf(IsDBNull(dr.Item("usuario_comprador")) = True, "", dr.Item("usuario_comprador"))
                        BE.Secuencia_sublinea = IIf(IsDBNull(dr.Item("secuencia_sublinea")) = True, 0, dr.Item("secuencia_sublinea"))
                        BE.IdClase_SUNAT = IIf(IsDBNull(dr.Item("idclase_sunat")) = True, "", dr.Item("idclase_sunat"))
                    Loop
                    Return BE
                End If
            End Using
            ' A fresh entity is returned on a miss, so only IdsubLinea is set explicitly; other
            ' fields keep whatever the entity's constructor gives them.
            BE.IdsubLinea = ""
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates the editable columns of one sub-line inside a transaction that first creates an
    ''' audit id if BE has none and logs movement type 2 with the sub-line name. Returns True only
    ''' when exactly one row changed; zero rows (unknown key) or more than one roll back all work
    ''' done through the transaction and return False.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Familia_SubLinea_BE) As Boolean
        Dim strQuery As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Using ts As DbTransaction = cn.BeginTransaction
                    Try
                        If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("familia_sublineas", ts)
                        If BE.IdAuditoria > 0 Then
                            If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.SubLinea, ts) Then
                                ' The key columns appear only in the WHERE clause, so category,
                                ' line and sub-line id cannot be changed through this method.
                                strQuery = "UPDATE familia_sublineas SET sublinea=@sublinea,abreviado=@abreviado,codigo_estado=@codigo_estado,usuario_comprador=@usuario_comprador,idauditoria=@idauditoria" & _
                                           ", secuencia_sublinea=@secuencia_sublinea, idclase_sunat=@idclase_sunat WHERE idcategoria=@idcategoria AND idlinea=@idlinea AND idsublinea=@idsublinea "
                                Dim cmd As DbCommand = db.GetSqlStringCommand(strQuery)
                                cmd.CommandTimeout = 100000000
                                cmd.Parameters.Add(New SqlParameter("@sublinea", SqlDbType.VarChar))
                                cmd.Parameters("@sublinea").Value = If(BE.SubLinea, "")
                                cmd.Parameters.Add(New SqlParameter("@abreviado", SqlDbType.VarChar))
                                cmd.Parameters("@abreviado").Value = If(BE.Abreviado, "")
                                cmd.Parameters.Add(New SqlParameter("@codigo_estado", SqlDbType.VarChar))
                                cmd.Parameters("@codigo_estado").Value = If(BE.Codigo_Estado, "")
                                cmd.Parameters.Add(New SqlParameter("@usuario_comprador", SqlDbType.VarChar))
                                cmd.Parameters("@usuario_comprador").Value = If(BE.Usuario_comprador, "")
                                cmd.Parameters.Add(New SqlParameter("@idauditoria", SqlDbType.Int))
                                cmd.Parameters("@idauditoria").Value = BE.IdAuditoria
                                cmd.Parameters.Add(New SqlParameter("@secuencia_sublinea", SqlDbType.Int))
                                cmd.Parameters("@secuencia_sublinea").Value = BE.Secuencia_sublinea
                                cmd.Parameters.Add(New SqlParameter("@idclase_sunat", SqlDbType.VarChar))
                                cmd.Parameters("@idclase_sunat").Value = If(BE.IdClase_SUNAT, "")
                                cmd.Parameters.Add(New SqlParameter("@idcategoria", SqlDbType.VarChar))
                                cmd.Parameters("@idcategoria").Value = If(BE.Idcategoria, "")
                                cmd.Parameters.Add(New SqlParameter("@idlinea", SqlDbType.VarChar))
                                cmd.Parameters("@idlinea").Value = If(BE.Idlinea, "")
                                cmd.Parameters.Add(New SqlParameter("@idsublinea", SqlDbType.VarChar))
                                cmd.Parameters("@idsublinea").Value = If(BE.IdsubLinea, "")
                                ' Unlike Nuevo, which accepts one or more rows, this requires
                                ' exactly one affected row before committing.
                                If db.ExecuteNonQuery(cmd, ts) = 1 Then
                                    ts.Commit()
                                    Actualiza = True
                                    Exit Function
                                End If
                            End If
                        End If
                        ' Reached when the audit id, the movement log or the row count failed the
                        ' checks above.
                        ts.Rollback()
                        Actualiza = False
                    Catch ex As Exception
                        ts.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns active sub-lines, meaning codigo_estado "01" with NULL counted as "01", ordered by
    ''' name. As in Listar_Todos, both ids must be non-empty to restrict the list to one category
    ''' and line. No return type is declared, so the DataTable comes back typed as Object.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal idcategoria As String, ByVal idlinea As String)
        Dim strQuery As String = "SELECT idsublinea,sublinea,ISNULL(abreviado,'') AS abreviado,secuencia_sublinea FROM familia_sublineas WHERE ISNULL(codigo_estado,'01')='01' "
        Dim filtrar As Boolean = idcategoria <> "" And idlinea <> ""
        If filtrar Then
            strQuery += " and idcategoria=@idcategoria AND idlinea=@idlinea "
        End If
        ' The base text and the optional filter both end in a space, so ORDER BY joins correctly
        ' whichever path was taken.
        strQuery += "ORDER BY sublinea"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(strQuery)
        Try
            cmd.CommandTimeout = 100000000
            If filtrar Then
                cmd.Parameters.Add(New SqlParameter("@idcategoria", SqlDbType.VarChar))
                cmd.Parameters("@idcategoria").Value = idcategoria
                cmd.Parameters.Add(New SqlParameter("@idlinea", SqlDbType.VarChar))
                cmd.Parameters("@idlinea").Value = idlinea
            End If
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a sub-line and its accounting row as one batch of two DELETE statements sharing the
    ''' same three parameters, with no explicit transaction and no audit movement.
    ''' </summary>
    Public Shared Function Elimina(ByVal idcategoria As String, ByVal idlinea As String, ByVal idsublinea As String) As Boolean
        Dim strQuery As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        Try
            strQuery = "DELETE FROM familia_sublineas WHERE idcategoria=@idcategoria AND idlinea=@idlinea AND idsublinea=@idsublinea; " +
                       "delete from FAMILIA_SUBLINEAS_PLANCONTABLE where idsublinea=@idsublinea and idcategoria=@idcategoria AND idlinea=@idlinea"
            Dim cmd As DbCommand = db.GetSqlStringCommand(strQuery)
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@idcategoria", SqlDbType.VarChar))
            cmd.Parameters("@idcategoria").Value = If(idcategoria, "")
            cmd.Parameters.Add(New SqlParameter("@idlinea", SqlDbType.VarChar))
            cmd.Parameters("@idlinea").Value = If(idlinea, "")
            cmd.Parameters.Add(New SqlParameter("@idsublinea", SqlDbType.VarChar))
            cmd.Parameters("@idsublinea").Value = If(idsublinea, "")
            ' The count ExecuteNonQuery reports covers both statements, so True means at least one
            ' row was removed from either table.
            Dim i As Integer = db.ExecuteNonQuery(cmd)
            Return i >= 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function



    ''' <summary>
    ''' Updates the five account columns and idplancontable of an existing
    ''' FAMILIA_SUBLINEAS_PLANCONTABLE row, logging movement type 2 with a fixed description.
    ''' Nothing account strings are written as database NULL, which traerCuentaSublinea and
    ''' ListarTodosNuevo read back as "". It never inserts: when no accounting row exists for the
    ''' key, zero rows change, the transaction is rolled back and False is returned.
    ''' </summary>
    Public Shared Function ActualizaCuentaSubLinea(ByVal BE As Familia_SubLinea_BE) As Boolean
        Dim strQuery As String = ""
        Dim db As New SqlDatabase(General.Conexion)

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Using ts As DbTransaction = cn.BeginTransaction
                    Try
                        ' A new audit id is registered against the accounting table rather than
                        ' familia_sublineas.
                        If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("FAMILIA_SUBLINEAS_PLANCONTABLE", ts)
                        ' If the audit id or the movement log fails, neither Commit nor Rollback
                        ' runs here: the function ends returning the default False and disposing
                        ' the transaction in its Using block rolls it back.
                        If BE.IdAuditoria > 0 Then
                            If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, "ACTUALIZACION DE CUENTA CONTABLE", ts) Then
                                ' Parameter numbers do not follow column order: @4 is
                                ' idplancontable, @5 the sub-line id, @6 and @7 gasto and costo,
                                ' @8 and @9 category and line.
                                strQuery = "UPDATE FAMILIA_SUBLINEAS_PLANCONTABLE SET cuenta_venta=@1,cuenta_compra=@2,cuenta_activo=@3,cuenta_gasto=@6,cuenta_costo=@7,idplancontable=@4 WHERE idsublinea=@5 AND idcategoria=@8 AND idlinea=@9 "
                                Dim cmd As DbCommand = db.GetSqlStringCommand(strQuery)
                                cmd.CommandTimeout = 100000000
                                cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                                cmd.Parameters("@1").Value = IIf(IsNothing(BE.Cuenta_venta), DBNull.Value, BE.Cuenta_venta)
                                cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                                cmd.Parameters("@2").Value = IIf(IsNothing(BE.Cuenta_compra), DBNull.Value, BE.Cuenta_compra)
                                cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                                cmd.Parameters("@3").Value = IIf(IsNothing(BE.Cuenta_activo), DBNull.Value, BE.Cuenta_activo)
                                cmd.Parameters.Add(New SqlParameter("@4", SqlDbType.Int))
                                cmd.Parameters("@4").Value = BE.Idplancontable
                                ' The sub-line id is bound as Int here while Nuevo, Actualiza and
                                ' Elimina bind it as VarChar, so BE.IdsubLinea must hold a numeric
                                ' string for the command to run.
                                cmd.Parameters.Add(New SqlParameter("@5", SqlDbType.Int))
                                cmd.Parameters("@5").Value = BE.IdsubLinea
                                cmd.Parameters.Add(New SqlParameter("@6", SqlDbType.VarChar))
                                cmd.Parameters("@6").Value = IIf(IsNothing(BE.Cuenta_gasto), DBNull.Value, BE.Cuenta_gasto)
                                cmd.Parameters.Add(New SqlParameter("@7", SqlDbType.VarChar))
                                cmd.Parameters("@7").Value = IIf(IsNothing(BE.Cuenta_costo), DBNull.Value, BE.Cuenta_costo)
                                cmd.Parameters.Add(New SqlParameter("@8", SqlDbType.VarChar))
                                cmd.Parameters("@8").Value = If(BE.Idcategoria, "")
                                cmd.Parameters.Add(New SqlParameter("@9", SqlDbType.VarChar))
                                cmd.Parameters("@9").Value = If(BE.Idlinea, "")
                                If db.ExecuteNonQuery(cmd, ts) >= 1 Then
                                    ts.Commit()
                                    Return True
                                Else
                                    ts.Rollback()
                                    Return False
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ts.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the accounting row for one sub-line key, with NULL accounts shown as "" and
    ''' idplancontable as stored; the table is empty when the key has no accounting row. The ids are
    ''' bound as Int, matching ActualizaCuentaSubLinea's sub-line parameter.
    ''' </summary>
    Public Shared Function traerCuentaSublinea(ByVal idcategoria As Integer, ByVal idlinea As Integer, ByVal idsublinea As Integer) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim strQuery As String = "SELECT isnull(cuenta_venta,'') as cuenta_venta,isnull(cuenta_compra,'') as cuenta_compra ,isnull(cuenta_activo,'') as cuenta_activo ,isnull(cuenta_gasto,'') as cuenta_gasto ,isnull(cuenta_costo,'') as cuenta_costo ,idplancontable from FAMILIA_SUBLINEAS_PLANCONTABLE where idcategoria=@1 and idlinea=@2 and idsublinea=@3"
        Dim cmd As DbCommand = db.GetSqlStringCommand(strQuery)
        Dim dtbol As New DataTable
        Dim col As New DataColumn
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idcategoria
            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
            cmd.Parameters("@2").Value = idlinea
            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
            cmd.Parameters("@3").Value = idsublinea
            dtbol = db.ExecuteDataSet(cmd).Tables(0)
            Return dtbol
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
