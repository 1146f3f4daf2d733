Imports TelviZo.BusinessEntities

''' <summary>
''' Data access for cost centres across four tables: centrocosto_cabecera holds headers,
''' centrocosto_empresa links a header to a company, centrocosto holds coded detail rows under a
''' header, and centrocosto_destino_contable holds detail-per-account rows. Every method builds its
''' own SqlDatabase from General.Conexion. Company-scoped queries read the company id from
''' AppSettings("idempresa"), so one configured company applies to the whole process. Errors reach
''' callers as a plain Exception that carries only the original message.
''' </summary>
Public Class Centro_Costo_DAO

#Region "Select"

    ''' <summary>
    ''' Returns every header row with no state filter. A null idauditoria comes back as 0, which is
    ''' the value the insert and update methods read as "no audit record yet, create one".
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera() As DataTable
        Dim Sql As String = "SELECT idcc,descripcion,codigo_estado,ISNULL(idauditoria,0) AS idauditoria FROM centrocosto_cabecera"

        Dim DB As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim DBC As System.Data.Common.DbCommand

        DB = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        DBC = DB.GetSqlStringCommand(Sql)

        Try
            ' Each method in this class applies the same CommandTimeout value. ADO.NET reads it in
            ' seconds.
            DBC.CommandTimeout = 100000000
            ' ExecuteDataSet fills a DataSet with a single result set; Tables(0) is that result.
            ' An empty table is returned when nothing matches, never Nothing.
            Return DB.ExecuteDataSet(DBC).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists the headers linked to the configured company. The LEFT JOIN keeps a link row even when
    ''' its header row is missing, and in that case descripcion comes back null.
    ''' </summary>
    Public Shared Function Listar_Todos_Empresa() As DataTable
        Dim Sql As String = "SELECT a.idcc,b.descripcion,ISNULL(a.idauditoria,0) AS idauditoria " & _
                            "FROM centrocosto_empresa a LEFT JOIN centrocosto_cabecera b ON a.idcc=b.idcc " & _
                            "WHERE a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'"

        Dim DB As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim DBC As System.Data.Common.DbCommand

        DB = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        DBC = DB.GetSqlStringCommand(Sql)

        Try
            DBC.CommandTimeout = 100000000
            Return DB.ExecuteDataSet(DBC).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns all detail rows of one header. The centro_costo value appears three times, under
    ''' niveles, centro_costo and centro_costo_codigo. nivel is the code length minus one: code "1"
    ''' gives 0 and code "101" gives 2. This only reads as a depth when codes are built by appending
    ''' one character per level.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(ByVal IdCC As Integer) As DataTable
        Dim Sql As String = "SELECT idcc,centro_costo AS niveles,centro_costo,descripcion,ISNULL(idauditoria,0) AS idauditoria,codigo_alterno,centro_costo AS centro_costo_codigo,centro_costo_padre,len(centro_costo)-1 AS nivel " & _
                            "FROM centrocosto WHERE idcc='" & IdCC & "' "

        Dim DB As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim DBC As System.Data.Common.DbCommand

        DB = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        DBC = DB.GetSqlStringCommand(Sql)

        Try
            DBC.CommandTimeout = 100000000
            Return DB.ExecuteDataSet(DBC).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts the link rows between this header and the configured company. COUNT always yields one
    ''' row, so the scalar is never null. 0 means no link exists, and Nuevo_Empresa itself does not
    ''' check this.
    ''' </summary>
    Public Shared Function Contar_Registro_Enpresa(ByVal IdCC As Integer) As Integer
        Dim Sql As String = "SELECT COUNT(idcc) FROM centrocosto_empresa WHERE idcc='" & IdCC & "' AND idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'"

        Dim DB As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim DBC As System.Data.Common.DbCommand

        DB = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        DBC = DB.GetSqlStringCommand(Sql)

        Try
            DBC.CommandTimeout = 100000000
            ' ExecuteScalar returns Object. The Integer return relies on VB's implicit conversion.
            Return DB.ExecuteScalar(DBC)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts the detail rows with this code under the given header. A Nothing code is sent as "".
    ''' A result above 0 means an insert with the same idcc and code would duplicate it.
    ''' </summary>
    Public Shared Function Contar_Registro_Detalles(ByVal Centro_Costo As String, ByVal IdCC As Integer) As Integer
        Dim Sql As String = "SELECT COUNT(idcc) FROM centrocosto WHERE idcc='" & IdCC & "' AND centro_costo=@centro_costo"

        Dim DB As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim DBC As System.Data.Common.DbCommand

        DB = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        DBC = DB.GetSqlStringCommand(Sql)
        DB.AddInParameter(DBC, "@centro_costo", DbType.String, If(Centro_Costo, ""))

        Try
            DBC.CommandTimeout = 100000000
            Return DB.ExecuteScalar(DBC)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Insert"

    ''' <summary>
    ''' Inserts a header inside one transaction: create the audit record if needed, log a type-1
    ''' movement, compute the next idcc, then insert. A False result or an exception rolls back
    ''' everything, including the audit rows written in this transaction.
    ''' </summary>
    Public Shared Function Nuevo_Cabecera(ByVal BE As Centro_Costo_BE) As Boolean
        Dim DB As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim iCodigo As Integer = 0
        Dim Sql As String
        Dim DBC As System.Data.Common.DbCommand
        Dim Connection As System.Data.Common.DbConnection
        Dim Transaccion As System.Data.Common.DbTransaction
        Dim dr As System.Data.Common.DbDataReader

        Try
            Connection = DB.CreateConnection()

            Using Connection
                Connection.Open()

                ' The audit calls receive this transaction, so their rows commit or roll back
                ' together with the header insert.
                Transaccion = Connection.BeginTransaction()
                Try

                    'verificar y generar Auditoria
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("CENTROCOSTO_CABECERA", Transaccion)
                    ' Auditoria_DAO.Nuevo may return a non-positive id. That case skips the insert
                    ' and falls through to the rollback.
                    If BE.IdAuditoria > 0 Then
                        'Registra el Movimiento
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Descripcion, Transaccion) Then


                            ' UPDLOCK with HOLDLOCK keeps a range lock on the table's highest idcc
                            ' until commit. A second concurrent Nuevo_Cabecera then waits here
                            ' instead of reading the same maximum and computing the same id.
                            Sql = "SELECT TOP 1 idcc FROM centrocosto_cabecera WITH (UPDLOCK, HOLDLOCK) ORDER BY idcc DESC"


                            DBC = DB.GetSqlStringCommand(Sql)
                            DBC.CommandTimeout = 100000000

                            dr = DB.ExecuteReader(DBC, Transaccion)
                            Using dr
                                ' Next id is the highest existing idcc plus one. With headers 1, 2
                                ' and 7 the query returns 7, so iCodigo is 8. An empty table gives
                                ' 1.
                                If dr.HasRows Then
                                    While dr.Read
                                        iCodigo = dr("idcc") + 1
                                    End While
                                Else
                                    iCodigo = 1
                                End If
                            End Using
                            ' The reader is already closed by its Using block. Disposing the
                            ' command here lets the variable be reused for the insert.
                            DBC.Dispose()

                            ' The computed id is not copied back into BE. A caller that needs the
                            ' new idcc must read it again, for example through
                            ' Listar_Todos_Cabecera.
                            Sql = "INSERT INTO centrocosto_cabecera (idcc,descripcion,codigo_estado,idauditoria) " & _
                                  "VALUES ('" & iCodigo & "',@descripcion,@codigo_estado,'" & BE.IdAuditoria & "')"

                            DBC = DB.GetSqlStringCommand(Sql)
                            DBC.CommandTimeout = 100000000
                            DB.AddInParameter(DBC, "@descripcion", DbType.String, If(BE.Descripcion, ""))
                            DB.AddInParameter(DBC, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))

                            ' Commit only when exactly one row was inserted. Any other count leads
                            ' to the rollback below.
                            If DB.ExecuteNonQuery(DBC, Transaccion) = 1 Then

                                Transaccion.Commit()
                                Return True

                            End If

                        End If

                    End If

                    ' Reached when the audit id is not positive, the movement call returns False,
                    ' or the insert affects a count other than one.
                    Transaccion.Rollback()
                    Return False

                Catch ex As Exception
                    ' The rollback runs before rethrowing, so a failed insert also undoes the
                    ' audit record and movement created earlier in this transaction.
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            End Using

        Catch ex As Exception
            ' The outer handler also catches exceptions from CreateConnection, Open and
            ' BeginTransaction, which occur before any transaction exists.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Links an existing header, BE.IdCC, to the configured company under the same
    ''' audit-then-insert transaction pattern. The movement text is the fixed "NUEVO C.C." rather
    ''' than a description from the entity.
    ''' </summary>
    Public Shared Function Nuevo_Empresa(ByVal BE As Centro_Costo_BE.EmpresaBE) As Boolean
        Dim DB As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim Sql As String
        Dim DBC As System.Data.Common.DbCommand
        Dim Connection As System.Data.Common.DbConnection
        Dim Transaccion As System.Data.Common.DbTransaction

        Try
            Connection = DB.CreateConnection()

            Using Connection
                Connection.Open()

                Transaccion = Connection.BeginTransaction()
                Try

                    'verificar y generar Auditoria
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("CENTROCOSTO_EMPRESA", Transaccion)
                    If BE.IdAuditoria > 0 Then
                        'Registra el Movimiento
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, "NUEVO C.C.", Transaccion) Then

                            ' The company id comes from configuration, not from BE, so a link can
                            ' only be created for the company this process is configured with.
                            Sql = "INSERT INTO centrocosto_empresa (idcc,idauditoria,idempresa) VALUES ('" & BE.IdCC & "','" & BE.IdAuditoria & "','" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "')"

                            DBC = DB.GetSqlStringCommand(Sql)
                            DBC.CommandTimeout = 100000000

                            ' A single inserted row commits both the link and its audit rows.
                            ' Otherwise they are rolled back together.
                            If DB.ExecuteNonQuery(DBC, Transaccion) = 1 Then

                                Transaccion.Commit()
                                Return True

                            End If

                        End If

                    End If

                    Transaccion.Rollback()
                    Return False

                Catch ex As Exception
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one detail code under a header, with audit record and type-1 movement in the same
    ''' transaction. Whether centro_costo_padre is empty decides if the row is stored with a parent
    ''' or as a top-level code.
    ''' </summary>
    Public Shared Function Nuevo_Detalles(ByVal BE As Centro_Costo_BE.DetalleBE) As Boolean
        Dim DB As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim Sql As String
        Dim DBC As System.Data.Common.DbCommand
        Dim Connection As System.Data.Common.DbConnection
        Dim Transaccion As System.Data.Common.DbTransaction

        Try
            Connection = DB.CreateConnection()

            Using Connection
                Connection.Open()

                Transaccion = Connection.BeginTransaction()
                Try

                    'verificar y generar Auditoria
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("CENTROCOSTO", Transaccion)
                    If BE.IdAuditoria > 0 Then
                        'Registra el Movimiento
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Descripcion, Transaccion) Then

                            ' An empty parent writes a literal NULL into the statement. VB treats
                            ' Nothing = "" as True, so a Nothing parent is stored as NULL too.
                            Sql = "INSERT INTO centrocosto (idcc,centro_costo,descripcion,codigo_alterno,codigo_estado,idauditoria,centro_costo_padre) " & _
                                  "VALUES ('" & BE.IdCC & "',@centro_costo," & _
                                          "@descripcion,@codigo_alterno," & _
                                          "@codigo_estado,'" & BE.IdAuditoria & "'," & _
                                          "" & IIf(BE.Centro_Costo_Padre = "", "NULL", "@centro_costo_padre") & ")"

                            DBC = DB.GetSqlStringCommand(Sql)
                            DBC.CommandTimeout = 100000000
                            DB.AddInParameter(DBC, "@centro_costo", DbType.String, If(BE.Centro_Costo, ""))
                            DB.AddInParameter(DBC, "@descripcion", DbType.String, If(BE.Descripcion, ""))
                            DB.AddInParameter(DBC, "@codigo_alterno", DbType.String, If(BE.Codigo_Alterno, ""))
                            DB.AddInParameter(DBC, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            ' This parameter is added even when the statement above used NULL and
                            ' has no @centro_costo_padre placeholder. In that case the value is
                            ' simply not referenced.
                            DB.AddInParameter(DBC, "@centro_costo_padre", DbType.String, If(BE.Centro_Costo_Padre, ""))

                            ' Exactly one inserted row commits. Any other result rolls back the
                            ' audit rows as well.
                            If DB.ExecuteNonQuery(DBC, Transaccion) = 1 Then

                                Transaccion.Commit()
                                Return True

                            End If

                        End If

                    End If

                    Transaccion.Rollback()
                    Return False

                Catch ex As Exception
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts the row tying a detail code and a chart-of-accounts id, IdPlanContable, to its
    ''' debe_auto and haber_auto values. It uses the same audit-then-insert transaction with the
    ''' fixed movement text "DESTINO CONTABLE".
    ''' </summary>
    Public Shared Function Nuevo_Detalles_Destino_Contable(ByVal BE As Centro_Costo_BE.DetalleBE.DetalleDestinoContableBE) As Boolean
        Dim DB As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim Sql As String
        Dim DBC As System.Data.Common.DbCommand
        Dim Connection As System.Data.Common.DbConnection
        Dim Transaccion As System.Data.Common.DbTransaction

        Try
            Connection = DB.CreateConnection()

            Using Connection
                Connection.Open()

                Transaccion = Connection.BeginTransaction()
                Try

                    'verificar y generar Auditoria
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("CENTROCOSTO_DESTINO_CONTABLE", Transaccion)
                    If BE.IdAuditoria > 0 Then
                        'Registra el Movimiento
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, "DESTINO CONTABLE", Transaccion) Then

                            ' idcc, idplancontable and idauditoria are placed in the statement as
                            ' quoted text, while the string columns travel as parameters. A
                            ' Nothing string is sent as "", not NULL.
                            Sql = "INSERT INTO centrocosto_destino_contable (idcc,centro_costo,debe_auto,haber_auto,idplancontable,idauditoria,codigo_estado) " & _
                                  "VALUES ('" & BE.IdCC & "',@centro_costo," & _
                                          "@debe_auto,@haber_auto," & _
                                          "'" & BE.IdPlanContable & "','" & BE.IdAuditoria & "'," & _
                                          "@codigo_estado)"

                            DBC = DB.GetSqlStringCommand(Sql)
                            DBC.CommandTimeout = 100000000
                            DB.AddInParameter(DBC, "@centro_costo", DbType.String, If(BE.Centro_Costo, ""))
                            DB.AddInParameter(DBC, "@debe_auto", DbType.String, If(BE.Debe_Auto, ""))
                            DB.AddInParameter(DBC, "@haber_auto", DbType.String, If(BE.Haber_Auto, ""))
                            DB.AddInParameter(DBC, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))

                            ' Commit on exactly one inserted row, otherwise fall through to the
                            ' rollback.
                            If DB.ExecuteNonQuery(DBC, Transaccion) = 1 Then

                                Transaccion.Commit()
                                Return True

                            End If

                        End If

                    End If

                    Transaccion.Rollback()
                    Return False

                Catch ex As Exception
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Select x ID"

    ''' <summary>
    ''' Loads one header by id. A miss returns a new entity with IdCC forced to 0, so callers can
    ''' test IdCC = 0 rather than Nothing.
    ''' </summary>
    Public Shared Function Obtener_Cabecera(ByVal IdCC As Integer) As Centro_Costo_BE
        Dim SQL As String = "SELECT idcc,descripcion,idauditoria,codigo_estado FROM centrocosto_cabecera WHERE idcc='" & IdCC & "' "

        Dim DB As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim DBC As System.Data.Common.DbCommand
        DB = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        DBC = DB.GetSqlStringCommand(SQL)
        Dim BE As New Centro_Costo_BE

        Try
            DBC.CommandTimeout = 100000000
            ' This read runs outside any transaction, on a connection the Enterprise Library
            ' command opens for the reader.
            Dim dr As System.Data.Common.DbDataReader = DB.ExecuteReader(DBC)
            Using dr
                If dr.HasRows Then
                    ' If more than one row matched, the loop leaves the values of the last row
                    ' read.
                    While dr.Read
                        ' IIf evaluates both branches, so dr(...) is read even for DBNull. The
                        ' DBNull test picks the fallback: 0 for ids, "" for text.
                        BE.IdCC = IIf(IsDBNull(dr("idcc")), 0, dr("idcc"))
                        BE.Descripcion = IIf(IsDBNull(dr("descripcion")), "", dr("descripcion"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        ' A null state is read as "01", the same value the combo queries treat as
                        ' active through ISNULL(codigo_estado,'01').
                        BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado"))
                    End While
                    ' Returning inside Using still disposes the reader, which closes the
                    ' connection behind it.
                    Return BE
                End If
            End Using
            BE.IdCC = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one detail row by header id and code. Null columns fall back to 0, "" or "01", as in
    ''' Obtener_Cabecera.
    ''' </summary>
    Public Shared Function Obtener_Detalles(ByVal IdCC As Integer, ByVal Centro_Costo As String) As Centro_Costo_BE.DetalleBE
        Dim SQL As String = "SELECT idcc,centro_costo,descripcion,codigo_alterno,centro_costo_padre,idauditoria,codigo_estado " & _
                            "FROM centrocosto WHERE idcc='" & IdCC & "' AND centro_costo=@centro_costo"

        Dim DB As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim DBC As System.Data.Common.DbCommand
        DB = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        DBC = DB.GetSqlStringCommand(SQL)
        DB.AddInParameter(DBC, "@centro_costo", DbType.String, If(Centro_Costo, ""))
        Dim BE As New Centro_Costo_BE.DetalleBE

        Try
            DBC.CommandTimeout = 100000000
            Dim dr As System.Data.Common.DbDataReader = DB.ExecuteReader(DBC)
            Using dr
                If dr.HasRows Then
                    While dr.Read
                        BE.IdCC = IIf(IsDBNull(dr("idcc")), 0, dr("idcc"))
                        BE.Centro_Costo = IIf(IsDBNull(dr("centro_costo")), "", dr("centro_costo"))
                        BE.Descripcion = IIf(IsDBNull(dr("descripcion")), "", dr("descripcion"))
                        BE.Codigo_Alterno = IIf(IsDBNull(dr("codigo_alterno")), "", dr("codigo_alterno"))
                        ' A null parent becomes "". Passing this entity back to Actualiza_Detalles
                        ' therefore keeps the column NULL, since that method writes NULL for an
                        ' empty parent.
                        BE.Centro_Costo_Padre = IIf(IsDBNull(dr("centro_costo_padre")), "", dr("centro_costo_padre"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado"))
                    End While
                    Return BE
                End If
            End Using
            ' On a miss Centro_Costo is assigned from 0 through implicit conversion, and the other
            ' fields are left as the constructor set them.
            BE.Centro_Costo = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads the destination row identified by header id, detail code and plan-account id together.
    ''' Null columns map to 0, "" or "01".
    ''' </summary>
    Public Shared Function Obtener_Detalles_Destino_Contable(ByVal IdCC As Integer, ByVal Centro_Costo As String, IdPlancontable As Integer) As Centro_Costo_BE.DetalleBE.DetalleDestinoContableBE
        Dim SQL As String = "SELECT idcc,centro_costo,idplancontable,debe_auto,haber_auto,idauditoria,codigo_estado " & _
                            "FROM centrocosto_destino_contable WHERE idcc='" & IdCC & "' AND centro_costo=@centro_costo AND idplancontable='" & IdPlancontable & "'"

        Dim DB As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim DBC As System.Data.Common.DbCommand
        DB = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        DBC = DB.GetSqlStringCommand(SQL)
        DB.AddInParameter(DBC, "@centro_costo", DbType.String, If(Centro_Costo, ""))
        Dim BE As New Centro_Costo_BE.DetalleBE.DetalleDestinoContableBE

        Try
            DBC.CommandTimeout = 100000000
            Dim dr As System.Data.Common.DbDataReader = DB.ExecuteReader(DBC)
            Using dr
                If dr.HasRows Then
                    While dr.Read
                        BE.IdCC = IIf(IsDBNull(dr("idcc")), 0, dr("idcc"))
                        BE.Centro_Costo = IIf(IsDBNull(dr("centro_costo")), "", dr("centro_costo"))
                        BE.IdPlanContable = IIf(IsDBNull(dr("idplancontable")), 0, dr("idplancontable"))
                        BE.Debe_Auto = IIf(IsDBNull(dr("debe_auto")), "", dr("debe_auto"))
                        BE.Haber_Auto = IIf(IsDBNull(dr("haber_auto")), "", dr("haber_auto"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado"))
                    End While
                    Return BE
                End If
            End Using
            ' A miss returns the entity with Centro_Costo assigned from 0 and the other fields as
            ' constructed.
            BE.Centro_Costo = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Proposes the next detail code as the highest numeric code plus one, searched across every
    ''' header's details rather than a single one. With codes "1", "12" and "101" the maximum is 101
    ''' and the result is 102. An empty table gives 1.
    ''' </summary>
    Public Shared Function Obtener_Top_Detalles() As Integer
        ' CAST(... AS INT) makes SQL Server raise an error if any stored centro_costo is not an
        ' integer string. That error surfaces here as an exception.
        Dim SQL As String = "SELECT TOP 1 CAST(centro_costo AS INT) AS centro_costo FROM centrocosto ORDER BY CAST(centro_costo AS INT) DESC"
        Dim iCodigo As Integer = 0

        Dim DB As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim DBC As System.Data.Common.DbCommand
        DB = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        DBC = DB.GetSqlStringCommand(SQL)

        Try
            DBC.CommandTimeout = 100000000
            Dim dr As System.Data.Common.DbDataReader = DB.ExecuteReader(DBC)
            Using dr
                If dr.HasRows Then
                    While dr.Read
                        ' Adding 1 to the reader value relies on late-bound arithmetic on the
                        ' Object that dr returns.
                        iCodigo = dr("centro_costo") + 1
                    End While
                Else
                    iCodigo = 1
                End If
            End Using
            Return iCodigo
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Updates a header's description, state and audit link by idcc, logging a type-2 movement in
    ''' the same transaction. A header that had no audit record gets one created and written into
    ''' idauditoria by this update.
    ''' </summary>
    Public Shared Function Actualiza_Cabecera(ByVal BE As Centro_Costo_BE) As Boolean
        Dim SQL As String = ""
        Dim DB As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim DBC As System.Data.Common.DbCommand

        DB = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim Connection As System.Data.Common.DbConnection
        Dim Transaccion As System.Data.Common.DbTransaction

        Try
            Connection = DB.CreateConnection()

            Using Connection
                Connection.Open()

                Transaccion = Connection.BeginTransaction()

                Try
                    'verificar y generar Identificador Auditoria
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("CENTROCOSTO_CABECERA", Transaccion)
                    If BE.IdAuditoria > 0 Then
                        'Registra el Movimiento
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Descripcion, Transaccion) Then

                            SQL = "UPDATE centrocosto_cabecera SET " & _
                                  "descripcion=@descripcion," & _
                                  "idauditoria='" & BE.IdAuditoria & "'," & _
                                  "codigo_estado=@codigo_estado " & _
                                  "WHERE idcc='" & BE.IdCC & "' "

                            DBC = DB.GetSqlStringCommand(SQL)
                            DBC.CommandTimeout = 100000000
                            DB.AddInParameter(DBC, "@descripcion", DbType.String, If(BE.Descripcion, ""))
                            DB.AddInParameter(DBC, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))

                            ' Commit only when exactly one header matched. An unknown idcc updates
                            ' zero rows, so the audit record and movement logged for it are rolled
                            ' back too.
                            If DB.ExecuteNonQuery(DBC, Transaccion) = 1 Then

                                Transaccion.Commit()
                                Return True

                            End If
                        End If
                    End If
                    Transaccion.Rollback()
                    Return False

                Catch ex As Exception
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)

                End Try

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates a detail row identified by idcc and its code. The code itself is not changed here;
    ''' only descripcion, codigo_alterno, parent, audit link and state are rewritten.
    ''' </summary>
    Public Shared Function Actualiza_Detalles(ByVal BE As Centro_Costo_BE.DetalleBE) As Boolean
        Dim SQL As String = ""
        Dim DB As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim DBC As System.Data.Common.DbCommand

        DB = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim Connection As System.Data.Common.DbConnection
        Dim Transaccion As System.Data.Common.DbTransaction

        Try
            Connection = DB.CreateConnection()

            Using Connection
                Connection.Open()

                Transaccion = Connection.BeginTransaction()

                Try
                    'verificar y generar Identificador Auditoria
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("CENTROCOSTO", Transaccion)
                    If BE.IdAuditoria > 0 Then
                        'Registra el Movimiento
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Descripcion, Transaccion) Then

                            SQL = "UPDATE centrocosto SET " & _
                                  "descripcion=@descripcion," & _
                                  "codigo_alterno=@codigo_alterno," & _
                                  "centro_costo_padre=" & IIf(BE.Centro_Costo_Padre = "", "NULL", "@centro_costo_padre") & "," & _
                                  "idauditoria='" & BE.IdAuditoria & "'," & _
                                  "codigo_estado=@codigo_estado " & _
                                  "WHERE idcc='" & BE.IdCC & "' AND centro_costo=@centro_costo"

                            DBC = DB.GetSqlStringCommand(SQL)
                            DBC.CommandTimeout = 100000000
                            DB.AddInParameter(DBC, "@descripcion", DbType.String, If(BE.Descripcion, ""))
                            DB.AddInParameter(DBC, "@codigo_alterno", DbType.String, If(BE.Codigo_Alterno, ""))
                            DB.AddInParameter(DBC, "@centro_costo_padre", DbType.String, If(BE.Centro_Costo_Padre, ""))
                            DB.AddInParameter(DBC, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            DB.AddInParameter(DBC, "@centro_costo", DbType.String, If(BE.Centro_Costo, ""))

                            ' Exactly one matched row commits. Zero matches roll back the audit
                            ' rows created in this call.
                            If DB.ExecuteNonQuery(DBC, Transaccion) = 1 Then

                                Transaccion.Commit()
                                Return True

                            End If
                        End If
                    End If
                    Transaccion.Rollback()
                    Return False

                Catch ex As Exception
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)

                End Try

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates debe_auto, haber_auto, state and audit link of one destination row, keyed by idcc,
    ''' centro_costo and idplancontable. It uses the same audit transaction pattern with movement
    ''' text "DESTINO CONTABLE".
    ''' </summary>
    Public Shared Function Actualiza_Detalles_Destino_Contable(ByVal BE As Centro_Costo_BE.DetalleBE.DetalleDestinoContableBE) As Boolean
        Dim SQL As String = ""
        Dim DB As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim DBC As System.Data.Common.DbCommand

        DB = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim Connection As System.Data.Common.DbConnection
        Dim Transaccion As System.Data.Common.DbTransaction

        Try
            Connection = DB.CreateConnection()

            Using Connection
                Connection.Open()

                Transaccion = Connection.BeginTransaction()

                Try
                    'verificar y generar Identificador Auditoria
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("CENTROCOSTO_DESTINO_CONTABLE", Transaccion)
                    If BE.IdAuditoria > 0 Then
                        'Registra el Movimiento
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, "DESTINO CONTABLE", Transaccion) Then

                            SQL = "UPDATE centrocosto_destino_contable SET " & _
                                  "debe_auto=@debe_auto," & _
                                  "haber_auto=@haber_auto," & _
                                  "codigo_estado=@codigo_estado," & _
                                  "idauditoria='" & BE.IdAuditoria & "' " & _
                                  "WHERE idcc='" & BE.IdCC & "' AND centro_costo=@centro_costo AND idplancontable='" & BE.IdPlanContable & "'"

                            DBC = DB.GetSqlStringCommand(SQL)
                            DBC.CommandTimeout = 100000000
                            DB.AddInParameter(DBC, "@debe_auto", DbType.String, If(BE.Debe_Auto, ""))
                            DB.AddInParameter(DBC, "@haber_auto", DbType.String, If(BE.Haber_Auto, ""))
                            DB.AddInParameter(DBC, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            DB.AddInParameter(DBC, "@centro_costo", DbType.String, If(BE.Centro_Costo, ""))

                            ' Commit only on a single matched row. A key that matches nothing
                            ' rolls back the audit record and movement.
                            If DB.ExecuteNonQuery(DBC, Transaccion) = 1 Then

                                Transaccion.Commit()
                                Return True

                            End If
                        End If
                    End If
                    Transaccion.Rollback()
                    Return False

                Catch ex As Exception
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)

                End Try

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Removes the link between a header and the configured company, with no transaction and no
    ''' audit movement.
    ''' </summary>
    Public Shared Function Elimina_Empresa(ByVal IdCC As Integer) As Boolean
        Dim SQL As String = "DELETE FROM centrocosto_empresa WHERE idcc='" & IdCC & "' AND idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'"
        Dim DB As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim DBC As System.Data.Common.DbCommand

        DB = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        DBC = DB.GetSqlStringCommand(SQL)

        Try
            DBC.CommandTimeout = 100000000
            ' True only for exactly one deleted row. If duplicate links existed, all of them are
            ' deleted and the result is False.
            Return DB.ExecuteNonQuery(DBC) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes one detail code under a header, with no transaction and no audit entry. Nothing here
    ''' touches child rows that name this code as their parent, or destination rows that use it.
    ''' </summary>
    Public Shared Function Elimina_Detalles(ByVal IdCC As Integer, ByVal Centro_Costo As String) As Boolean
        Dim SQL As String = "DELETE FROM centrocosto WHERE idcc='" & IdCC & "' AND centro_costo=@centro_costo"
        Dim DB As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim DBC As System.Data.Common.DbCommand

        DB = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        DBC = DB.GetSqlStringCommand(SQL)
        DB.AddInParameter(DBC, "@centro_costo", DbType.String, If(Centro_Costo, ""))

        Try
            DBC.CommandTimeout = 100000000
            ' True only when exactly one row was removed. A missing code returns False without
            ' error.
            Return DB.ExecuteNonQuery(DBC) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Combos"

    ''' <summary>
    ''' Feeds a header selector with idcc and descripcion of active headers. A null state counts as
    ''' active through ISNULL. With no As clause the return type is Object, holding a DataTable at
    ''' run time.
    ''' </summary>
    Public Shared Function Lista_CB_Cabecera()
        Dim Sql As String = "SELECT idcc,descripcion FROM centrocosto_cabecera WHERE ISNULL(codigo_estado,'01')='01'"

        Dim DB As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim DBC As System.Data.Common.DbCommand
        DB = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        DBC = DB.GetSqlStringCommand(Sql)

        Try
            DBC.CommandTimeout = 100000000
            Return DB.ExecuteDataSet(DBC).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Selector source of the headers linked to the configured company, with no state filter. The
    ''' LEFT JOIN can yield a null description for a link whose header row is absent.
    ''' </summary>
    Public Shared Function Lista_CB_Empresa()
        Dim Sql As String = "SELECT a.idcc,b.descripcion FROM centrocosto_empresa a LEFT JOIN centrocosto_cabecera b ON a.idcc=b.idcc " & _
                            "WHERE a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'"

        Dim DB As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim DBC As System.Data.Common.DbCommand
        DB = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        DBC = DB.GetSqlStringCommand(Sql)

        Try
            DBC.CommandTimeout = 100000000
            Return DB.ExecuteDataSet(DBC).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists active detail codes of the header that centrocosto_empresa_anio assigns to the
    ''' configured company for the current year, by the database server's clock. Unlike the other
    ''' selectors, codigo_estado must equal '01' exactly, so rows with a null state are excluded.
    ''' </summary>
    Public Shared Function Lista_CB_Detalles(ByVal IdCC As Integer)
        ' The subquery must return at most one row. If several rows exist for the company and
        ' year, SQL Server raises an error. If none exist, idcc = NULL matches nothing and the
        ' table is empty.
        Dim Sql As String = "SELECT a.centro_costo,a.descripcion FROM centrocosto a WHERE codigo_estado='01' and idcc = (select idcentrocosto from centrocosto_empresa_anio where idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' and anio=year(getdate())) "
        ' IdCC only narrows the result further. A positive IdCC returns rows only when it equals
        ' the year's assigned header, and 0 or a negative value leaves the yearly filter alone.
        If IdCC > 0 Then Sql += "AND a.idcc='" & IdCC & "'"

        Dim DB As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim DBC As System.Data.Common.DbCommand
        DB = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        DBC = DB.GetSqlStringCommand(Sql)

        Try
            DBC.CommandTimeout = 100000000
            Return DB.ExecuteDataSet(DBC).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns active distribution factors, idfactor and factor, for a selector. A null state
    ''' counts as active.
    ''' </summary>
    Public Shared Function Lista_CB_Factor()
        Dim Sql As String = "SELECT idfactor,factor FROM centrocosto_distribucion_factor WHERE ISNULL(codigo_estado,'01')='01' "

        Dim DB As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim DBC As System.Data.Common.DbCommand
        DB = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        DBC = DB.GetSqlStringCommand(Sql)

        Try
            DBC.CommandTimeout = 100000000
            Return DB.ExecuteDataSet(DBC).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the distribution weights per branch and detail code for the configured company.
    ''' importe and no_afecto are constant 0.0 columns, giving callers numeric columns to fill in
    ''' later.
    ''' </summary>
    Public Shared Function Lista_CB_Peso(ByVal Filtro As String)
        ' The WHERE condition on b.idempresa drops any weight row without a matching
        ' centrocosto_empresa_anio row, so the LEFT JOIN returns the same rows an inner join
        ' would.
        Dim Sql As String = "SELECT a.idsucursal,a.centro_costo,a.peso,0.0 AS importe,0.0 AS no_afecto FROM centrocosto_distribucion_peso a LEFT JOIN centrocosto_empresa_anio b ON a.idcc=b.idcentrocosto WHERE ISNULL(codigo_estado,'01')='01' AND b.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' "
        ' Filtro is appended verbatim after AND, so it must be a complete SQL condition written
        ' against the aliases a and b. An empty string adds nothing.
        If Filtro <> "" Then Sql += "AND " & Filtro & " "

        Dim DB As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim DBC As System.Data.Common.DbCommand
        DB = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        DBC = DB.GetSqlStringCommand(Sql)

        Try
            DBC.CommandTimeout = 100000000
            Return DB.ExecuteDataSet(DBC).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

End Class
