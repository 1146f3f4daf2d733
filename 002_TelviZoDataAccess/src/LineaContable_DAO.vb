' Reads and writes product types in m_tipo_producto and their per-plan account rows in
' M_TIPO_PRODUCTO_CUENTA_ANIO on SQL Server, through Enterprise Library's SqlDatabase. nuevo,
' actualizar and anular each open their own connection and transaction. Each gets or reuses an
' audit id from Auditoria_DAO inside that same transaction and logs a movement before it touches
' the product tables, so the audit rows and the data changes commit or roll back together. Detail
' rows are written as one batch of INSERT statements, and their account codes are bound through
' ValorCuenta. The public methods rethrow any failure as a plain Exception that carries only the
' original message.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Configuration

''' <summary>
''' Holds no state: every public method builds a fresh SqlDatabase from
''' BusinessEntities.General.Conexion, so calls are independent of each other.
''' </summary>
Public Class LineaContable_DAO

        ''' <summary>
        ''' Registers one account code as a numbered VarChar parameter in the caller's list and
        ''' returns the placeholder to paste into the SQL text. It returns the literal NULL when
        ''' there is no value. The list is shared across a whole batch, so each name is unique
        ''' within the final command.
        ''' </summary>
        Private Shared Function ValorCuenta(ByVal parametros As List(Of SqlParameter), ByVal valor As String) As String
            ' In VB, comparing a String to Nothing with = also matches the empty string, so both
            ' Nothing and "" become a SQL NULL here and add no parameter.
            If valor = Nothing Then
                Return "NULL"
            End If
            ' The name comes from the current list size. With an empty list the first call yields
            ' @p0, and the next yields @p1. Two details with all eight accounts filled use @p0
            ' through @p15.
            Dim nombre As String = "@p" & parametros.Count
            parametros.Add(New SqlParameter(nombre, SqlDbType.VarChar) With {.Value = valor})
            Return nombre
        End Function

        ''' <summary>
        ''' Inserts a new product type with a generated code, then inserts its detail account rows,
        ''' all in one transaction with an audit record. It returns True only after a commit. It
        ''' returns False after a rollback, or when the audit steps do not succeed.
        ''' </summary>
        Public Function nuevo(ByVal BE As BusinessEntities.LineaContable_BE) As Boolean
        Dim local As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim sqlcmd As Common.DbCommand
          Dim instruccion As New String("")

        Try
            Dim result As Boolean
            Using cn As Common.DbConnection = local.CreateConnection
                cn.Open()
                Dim tx As Common.DbTransaction = cn.BeginTransaction()
                Try
                    ' Clears any incoming audit id, so the following check always asks
                    ' Auditoria_DAO for a new audit id for an insert.
                    BE.idauditoria = 0
                    If BE.idauditoria = 0 Then
                        ' The audit id is written back into BE, so after the call the caller's
                        ' entity carries the id that was stored on the new row.
                        BE.idauditoria = Auditoria_DAO.Nuevo("m_tipo_producto", tx)
                    End If
                    ' When no positive audit id comes back, or the movement cannot be logged, none
                    ' of the branches below run. The function then returns its default value of
                    ' False, and the transaction is neither committed nor rolled back here.
                    If BE.idauditoria > 0 Then
                        ' Movement type 1 is passed for inserts. actualizar and anular pass 2.
                        result = Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 1, "", tx)
                        If result Then
                            ' Computes the next code as the current maximum plus one. An empty
                            ' table gives isnull(NULL,0)+1 = 1, and a maximum of 7 gives 8.
                            ' UPDLOCK with HOLDLOCK keeps the range locked until this transaction
                            ' ends, so another transaction running the same statement waits and
                            ' cannot read the same maximum.
                            instruccion = "SELECT isnull(max(tipo_producto),0) +1 FROM m_tipo_producto WITH (UPDLOCK, HOLDLOCK) "
                            sqlcmd = local.GetSqlStringCommand(instruccion)
                            sqlcmd.CommandTimeout = 100000000
                            ' ExecuteScalar returns an Object that VB converts implicitly to
                            ' Integer. This code is used both for the master row and for every
                            ' detail row below.
                            Dim codigo As Integer = local.ExecuteScalar(sqlcmd, tx)
                            sqlcmd.Dispose()
                            instruccion = ""
                            ' The master row is inserted with the generated code, not with
                            ' BE.tipo_producto.
                            instruccion = "insert into m_tipo_producto(tipo_producto,descripcion,flag_requiere_proveedor,codigo_estado,flag_predeterminado,abreviado,flag_contable,codigo_tributario,idauditoria) " & _
                                          "values(@1,@2,@3,@4,@5,@6,@7,@8,@9);"
            
                            sqlcmd = local.GetSqlStringCommand(instruccion)
                            sqlcmd.CommandTimeout = 100000000
                            sqlcmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                            sqlcmd.Parameters("@1").Value = codigo
                            sqlcmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                            sqlcmd.Parameters("@2").Value = BE.descripcion
                            sqlcmd.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                            ' A blank or Nothing flag is stored as a database NULL. Blank
                            ' abreviado and codigo_tributario values are instead stored as empty
                            ' strings.
                            sqlcmd.Parameters("@3").Value = IIf(BE.flag_requiere_proveedor = "", DBNull.Value, BE.flag_requiere_proveedor)
                            sqlcmd.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
                            sqlcmd.Parameters("@4").Value = BE.codigo_estado
                            sqlcmd.Parameters.Add(New SqlParameter("@5", SqlDbType.VarChar))
                            sqlcmd.Parameters("@5").Value = BE.flag_predeterminado
                            sqlcmd.Parameters.Add(New SqlParameter("@6", SqlDbType.VarChar))
                            sqlcmd.Parameters("@6").Value = IIf(BE.abreviado = Nothing, "", BE.abreviado)
                            sqlcmd.Parameters.Add(New SqlParameter("@7", SqlDbType.VarChar))
                            sqlcmd.Parameters("@7").Value = BE.flag_contable
                            sqlcmd.Parameters.Add(New SqlParameter("@8", SqlDbType.VarChar))
                            sqlcmd.Parameters("@8").Value = IIf(BE.codigo_tributario = Nothing, "", BE.codigo_tributario)
                            sqlcmd.Parameters.Add(New SqlParameter("@9", SqlDbType.Int))
                            sqlcmd.Parameters("@9").Value = BE.idauditoria
                            ' Success means exactly one row was inserted. Any other count rolls
                            ' back, which also discards the audit rows written in this
                            ' transaction.
                            result = local.ExecuteNonQuery(sqlcmd, tx) = 1
                            If result = False Then
                                nuevo = False
                                tx.Rollback()
                            Else

                                instruccion = ""
                                ' One parameter list collects the account values for every detail
                                ' row. This is why ValorCuenta numbers its names from the list's
                                ' running count.
                                Dim parametros As New List(Of SqlParameter)
                                For Each det As BusinessEntities.LineaContable_BE.DetalleBE In BE.detalles
                                    ' Appends one INSERT per detail. The code is pasted in as a
                                    ' number. An idplancontable of 0 becomes NULL, and any other
                                    ' value becomes a quoted literal: 5 becomes '5'. Each account
                                    ' column becomes a @pN placeholder or NULL.
                                    instruccion = instruccion & "insert into M_TIPO_PRODUCTO_CUENTA_ANIO(" & _
                                        "tipo_producto" & _
                                        ",idplancontable" & _
                                        ",cuenta_vta" & _
                                        ",cuenta_dvta" & _
                                        ",cuenta_dscto" & _
                                        ",cuenta_compra" & _
                                        ",cuenta_activo" & _
                                        ",cuenta_gasto" & _
                                        ",cuenta_costo" & _
                                        ",cuenta_consumo" & _
                                        ") values(" & _
                                        codigo & _
                                        "" & _
                                        "," & IIf(det.idplancontable = 0, "NULL", "'" & det.idplancontable & "'") & _
                                        "," & ValorCuenta(parametros, det.cuenta_vta) & _
                                        "," & ValorCuenta(parametros, det.cuenta_dvta) & _
                                        "," & ValorCuenta(parametros, det.cuenta_dscto) & _
                                        "," & ValorCuenta(parametros, det.cuenta_compra) & _
                                        "," & ValorCuenta(parametros, det.cuenta_activo) & _
                                        "," & ValorCuenta(parametros, det.cuenta_gasto) & _
                                        "," & ValorCuenta(parametros, det.cuenta_costo) & _
                                        "," & ValorCuenta(parametros, det.cuenta_consumo) & _
                                        "); "

                                Next
                                ' An empty batch means BE.detalles had no items. The master insert
                                ' is then committed by itself, and the call counts as successful.
                                result = instruccion = ""
                                If result Then
                                    tx.Commit()
                                    nuevo = True
                                Else
                                    ' All detail INSERTs run as a single command that carries
                                    ' every collected parameter.
                                    sqlcmd = local.GetSqlStringCommand(instruccion)
                                    sqlcmd.CommandTimeout = 10000000
                                    For Each parametro As SqlParameter In parametros
                                        sqlcmd.Parameters.Add(parametro)
                                    Next
                                    ' The affected-row count is converted to Boolean, so any
                                    ' non-zero total commits and a total of 0 rolls back.
                                    result = local.ExecuteNonQuery(sqlcmd, tx)
                                    If result Then
                                        tx.Commit()
                                        nuevo = True
                                    Else
                                        tx.Rollback()
                                        nuevo = False
                                    End If
                                End If

                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Rolls back everything done in this transaction, including the audit rows,
                    ' before rethrowing the message.
                    nuevo = False
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Catches failures outside the inner block, such as opening the connection, and
            ' rethrows them the same way.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates an existing product type and replaces its whole set of detail account rows in one
    ''' audited transaction. It returns True only after a commit.
    ''' </summary>
    Public Function actualizar(ByVal BE As BusinessEntities.LineaContable_BE) As Boolean
        Dim sqlcmd As Common.DbCommand
        Dim instruccion As New String("")
        Dim local As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Try
            Using cn As Common.DbConnection = local.CreateConnection
                cn.Open()
                Dim tx As Common.DbTransaction = cn.BeginTransaction()
                Try
                    ' Unlike nuevo, an audit id that BE already carries is reused. A new one is
                    ' requested only when BE.idauditoria is 0.
                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("m_tipo_producto", tx)
                    End If
                    If BE.idauditoria > 0 Then
                        Dim result As Boolean
                        ' If the movement cannot be logged, nothing is updated and the function
                        ' returns its default value of False.
                        result = Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 2, "", tx)
                        If result Then
                            ' flag_requiere_proveedor is not among the updated columns, so this
                            ' method leaves its stored value unchanged.
                            instruccion = "update m_tipo_producto set descripcion=@2,abreviado=@3,codigo_estado=@4,flag_predeterminado=@5 " & _
                                          ",flag_contable=@6,codigo_tributario=@7,idauditoria=@8 where tipo_producto=@1"
                            sqlcmd = local.GetSqlStringCommand(instruccion)
                            sqlcmd.CommandTimeout = 100000000
                            sqlcmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                            sqlcmd.Parameters("@1").Value = BE.tipo_producto
                            sqlcmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                            sqlcmd.Parameters("@2").Value = BE.descripcion
                            sqlcmd.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                            sqlcmd.Parameters("@3").Value = IIf(BE.abreviado = Nothing, "", BE.abreviado)
                            sqlcmd.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
                            sqlcmd.Parameters("@4").Value = BE.codigo_estado
                            sqlcmd.Parameters.Add(New SqlParameter("@5", SqlDbType.VarChar))
                            sqlcmd.Parameters("@5").Value = BE.flag_predeterminado
                            sqlcmd.Parameters.Add(New SqlParameter("@6", SqlDbType.VarChar))
                            sqlcmd.Parameters("@6").Value = BE.flag_contable
                            sqlcmd.Parameters.Add(New SqlParameter("@7", SqlDbType.VarChar))
                            sqlcmd.Parameters("@7").Value = IIf(BE.codigo_tributario = Nothing, "", BE.codigo_tributario)
                            sqlcmd.Parameters.Add(New SqlParameter("@8", SqlDbType.Int))
                            sqlcmd.Parameters("@8").Value = BE.idauditoria
                            ' The update must match exactly one row. If BE.tipo_producto does not
                            ' exist, the method rolls back at the Else below.
                            result = local.ExecuteNonQuery(sqlcmd, tx) = 1
                            If result Then
                                Dim det As New BusinessEntities.LineaContable_BE.DetalleBE
                                instruccion = ""
                                ' All existing detail rows for this code are removed before the
                                ' current list is inserted, so the table ends up holding exactly
                                ' BE.detalles. The integer code is concatenated straight into the
                                ' statement text.
                                instruccion = "delete from M_TIPO_PRODUCTO_CUENTA_ANIO where tipo_producto=" & BE.tipo_producto & ";"
                                sqlcmd = local.GetSqlStringCommand(instruccion)
                                sqlcmd.CommandTimeout = 10000000
                                ' The delete count is not checked, so a product type that had no
                                ' detail rows is still updated normally.
                                local.ExecuteNonQuery(sqlcmd, tx)
                                sqlcmd.Dispose()
                                instruccion = ""
                                Dim parametros As New List(Of SqlParameter)
                                ' Rebuilds the INSERT batch the same way as nuevo, but keyed on
                                ' BE.tipo_producto. The det instance created above is replaced by
                                ' each list item.
                                For Each det In BE.detalles
                                    instruccion = instruccion & "insert into M_TIPO_PRODUCTO_CUENTA_ANIO(" & _
                                                           "tipo_producto" & _
                                                           ",idplancontable" & _
                                                           ",cuenta_vta" & _
                                                           ",cuenta_dvta" & _
                                                           ",cuenta_dscto" & _
                                                           ",cuenta_compra" & _
                                                           ",cuenta_activo" & _
                                                           ",cuenta_gasto" & _
                                                           ",cuenta_costo" & _
                                                           ",cuenta_consumo" & _
                                                           ") values(" & _
                                                           BE.tipo_producto & _
                                                           "" & _
                                                           "," & IIf(det.idplancontable = 0, "NULL", "'" & det.idplancontable & "'") & _
                                                           "," & ValorCuenta(parametros, det.cuenta_vta) & _
                                                           "," & ValorCuenta(parametros, det.cuenta_dvta) & _
                                                           "," & ValorCuenta(parametros, det.cuenta_dscto) & _
                                                           "," & ValorCuenta(parametros, det.cuenta_compra) & _
                                                           "," & ValorCuenta(parametros, det.cuenta_activo) & _
                                                           "," & ValorCuenta(parametros, det.cuenta_gasto) & _
                                                           "," & ValorCuenta(parametros, det.cuenta_costo) & _
                                                           "," & ValorCuenta(parametros, det.cuenta_consumo) & _
                                                           "); "
                                Next
                                ' An empty detail list commits with the master updated and every
                                ' detail row deleted.
                                If instruccion <> "" Then
                                    sqlcmd = local.GetSqlStringCommand(instruccion)
                                    sqlcmd.CommandTimeout = 10000000
                                    For Each parametro As SqlParameter In parametros
                                        sqlcmd.Parameters.Add(parametro)
                                    Next
                                    ' At least one inserted row across the batch counts as
                                    ' success. Otherwise the update, the delete and the audit rows
                                    ' are all rolled back.
                                    result = local.ExecuteNonQuery(sqlcmd, tx) >= 1
                                    If result Then
                                        tx.Commit()
                                        actualizar = True
                                    Else
                                        tx.Rollback()
                                        actualizar = False
                                    End If
                                Else
                                    tx.Commit()
                                    actualizar = True
                                End If
                            Else
                                ' This Else is reached when the master update did not affect
                                ' exactly one row.
                                tx.Rollback()
                                actualizar = False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Any exception in the sequence undoes the audit rows, the update and the
                    ' delete before rethrowing.
                    tx.Rollback()
                    actualizar = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns every row of m_tipo_producto as a DataTable. The query has no WHERE clause and binds
    ''' no parameters.
    ''' </summary>
    Public Function traerLineasContables(ByVal desde As Date, ByVal hasta As Date) As DataTable
        Dim local As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        ' A NULL flag_contable is reported as 'N'. The other columns are returned as stored, NULLs
        ' included.
        Dim instruccion As String = "select tipo_producto,descripcion,flag_requiere_proveedor,codigo_estado,flag_predeterminado,abreviado,codigo_tributario,idauditoria" & _
                        " ,flag_contable=isnull(flag_contable,'N') from m_tipo_producto "
        Dim cmd As Common.DbCommand = local.GetSqlStringCommand(instruccion)
        Try

            cmd.CommandTimeout = 100000000
            ' ExecuteDataSet opens and closes its own connection, and only the first result table
            ' is returned.
            Return local.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Loads one product type, joined with its detail account rows, into a new LineaContable_BE by
    ''' passing the result table to Util.llenaEntidad.
    ''' </summary>
    Public Function traerLineaContablePoriD(ByVal id As Integer) As BusinessEntities.LineaContable_BE
        Dim local As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        ' The LEFT JOIN returns one row per detail row. A product type with no details still
        ' returns one row, with empty account codes and idplancontable 0. Each isnull supplies a
        ' default, such as '01' for codigo_estado and 'N' for the flags. An unknown id returns an
        ' empty table.
        Dim instruccion As String = "select a.tipo_producto,descripcion,flag_requiere_proveedor=isnull(flag_requiere_proveedor,''),codigo_estado=isnull(a.codigo_estado,'01')" & _
                                    " ,flag_predeterminado=isnull(flag_predeterminado,'N'),abreviado=isnull(abreviado,''),flag_contable=isnull(flag_contable,'N')" & _
                                    ",codigo_tributario=isnull(codigo_tributario,''),idauditoria=isnull(a.idauditoria,0)" & _
                                    " ,cuenta_vta=isnull(b.cuenta_vta,'')" & _
                                    " ,cuenta_dvta=isnull(b.cuenta_dvta,'')" & _
                                    " ,cuenta_dscto=isnull(b.cuenta_dscto,'')" & _
                                    " ,cuenta_compra=isnull(b.cuenta_compra,'')" & _
                                    " ,cuenta_activo=isnull(b.cuenta_activo,'')" & _
                                    " ,cuenta_gasto=isnull(b.cuenta_gasto,'')" & _
                                    " ,cuenta_costo=isnull(b.cuenta_costo,'')" & _
                                    " ,cuenta_consumo=isnull(b.cuenta_consumo,'')" & _
                                    " ,idplancontable=isnull(b.idplancontable,0) " & _
                                    "from m_tipo_producto a left join m_tipo_producto_cuenta_anio b" & _
                                    " on a.tipo_producto=b.tipo_producto where a.tipo_producto = @1"
        Dim cmd As Common.DbCommand = local.GetSqlStringCommand(instruccion)
        Dim nuevo As New BusinessEntities.LineaContable_BE
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = id
            ' The empty entity and the query's first table are handed to Util.llenaEntidad, and
            ' its result is returned.
            nuevo = Util.llenaEntidad(nuevo, local.ExecuteDataSet(cmd).Tables(0))
            Return nuevo
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the detail account rows of one product type whose plan belongs to the configured
    ''' company and the given year.
    ''' </summary>
    Public Function traerDetalleCuentasPorID(ByVal id As Integer, ByVal anio As Integer) As DataTable
        Dim local As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        ' Although written as a LEFT JOIN, the WHERE conditions on b.idempresa and b.anio drop
        ' every row that has no matching plan row. The join therefore returns only detail rows
        ' whose idplancontable exists in PLAN_CONTABLE_EMPRESA_ANIO for that company and year.
        Dim instruccion As String = "select tipo_producto," & _
                                    "cuenta_vta," & _
                                    "cuenta_dvta," & _
                                    "cuenta_dscto," & _
                                    "cuenta_compra," & _
                                    "cuenta_activo," & _
                                    "cuenta_gasto," & _
                                    "cuenta_costo," & _
                                    "cuenta_consumo," & _
                                    "a.idplancontable ," & _
                                    "b.anio " & _
                                    "from M_TIPO_PRODUCTO_CUENTA_ANIO a left join PLAN_CONTABLE_EMPRESA_ANIO b" & _
                                    " on a.idplancontable=b.idplancontable where tipo_producto = @1 and b.idempresa=@2 and b.anio=@3"
        Dim cmd As Common.DbCommand = local.GetSqlStringCommand(instruccion)
        Dim nuevo As New BusinessEntities.LineaContable_BE
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = id
            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
            ' The company comes from the idempresa application setting. It is read as a string and
            ' bound to an Int parameter, so it must hold an integer.
            cmd.Parameters("@2").Value = System.Configuration.ConfigurationManager.AppSettings("idempresa")
            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
            cmd.Parameters("@3").Value = anio
            Return local.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the detail row for one product type and one accounting plan id. If no row matches
    ''' both values, the table is empty.
    ''' </summary>
    Public Function traerCuentasPorID(ByVal id As Integer, ByVal idplancontable As Integer) As DataTable
        Dim local As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        ' idplancontable is matched by equality, so rows stored with a NULL plan id, from an
        ' idplancontable of 0 when saved, are never returned here.
        Dim instruccion As String = "select tipo_producto," & _
                                    "cuenta_vta," & _
                                    "cuenta_dvta," & _
                                    "cuenta_dscto," & _
                                    "cuenta_compra," & _
                                    "cuenta_activo," & _
                                    "cuenta_gasto," & _
                                    "cuenta_costo," & _
                                    "cuenta_consumo," & _
                                    "idplancontable from M_TIPO_PRODUCTO_CUENTA_ANIO where tipo_producto = @1 and idplancontable=@2"
        Dim cmd As Common.DbCommand = local.GetSqlStringCommand(instruccion)
        Dim nuevo As New BusinessEntities.LineaContable_BE
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = id
            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
            cmd.Parameters("@2").Value = idplancontable
            Return local.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Permanently deletes a product type and its detail rows in one transaction. Unlike nuevo and
    ''' actualizar, it records no audit movement.
    ''' </summary>
    Public Function eliminar(ByVal id As Integer) As Boolean
            Dim local As Database = New SqlDatabase(BusinessEntities.General.Conexion)
            Dim instruccion As String
            Dim sqlcmd As Common.DbCommand
            Try
                Using cn As Common.DbConnection = local.CreateConnection
                    cn.Open()
                    Dim tx As Common.DbTransaction = cn.BeginTransaction()
                    Try
                    ' Both deletes run as one batch that reuses @1. The detail rows go first, and
                    ' then the master row.
                    instruccion = " delete from m_tipo_producto_cuenta_anio where tipo_producto=@1;delete from m_tipo_producto where tipo_producto=@1"
                    sqlcmd = local.GetSqlStringCommand(instruccion)
                    sqlcmd.CommandTimeout = 100000000
                    sqlcmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    sqlcmd.Parameters("@1").Value = id
                    Dim result As Boolean
                    ' The count is the total across both statements. A product type with 2 detail
                    ' rows gives 3, which commits. An id that matches nothing gives 0, which rolls
                    ' back and returns False.
                    result = local.ExecuteNonQuery(sqlcmd, tx) >= 1
                    If result Then
                        tx.Commit()
                        eliminar = True
                    Else
                        tx.Rollback()
                        eliminar = False
                    End If

                Catch ex As Exception
                    ' Rolls back both deletes before rethrowing the message.
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                End Using
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

    ''' <summary>
    ''' Marks a product type as annulled by setting its status code instead of deleting it, with an
    ''' audit movement in the same transaction.
    ''' </summary>
    Public Function anular(ByVal id As Integer, ByVal idauditoria As Integer) As Boolean
        Dim local As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim instruccion As String = ""
        Dim sqlcmd As Common.DbCommand
        Try
            Using cn As Common.DbConnection = local.CreateConnection
                cn.Open()

                Dim tx As Common.DbTransaction = cn.BeginTransaction()
                Try
                    ' idauditoria is passed ByVal, so any audit id created here is stored on the
                    ' row but not returned to the caller.
                    If idauditoria = 0 Then
                        idauditoria = Auditoria_DAO.Nuevo("m_tipo_producto", tx)
                    End If
                    If idauditoria > 0 Then
                        Dim result As Boolean
                        ' Logs movement type 2, the same type actualizar uses. If logging fails,
                        ' the function returns its default value of False without touching the
                        ' row.
                        result = Auditoria_DAO.Nuevo_Movimientos(idauditoria, 2, "", tx)
                        If result Then
                            ' Status '02' is hard-coded. traerLineaContablePoriD reports a NULL
                            ' status as '01'.
                            instruccion = "update m_tipo_producto set codigo_estado='02',idauditoria=@2 where tipo_producto=@1"
                            sqlcmd = local.GetSqlStringCommand(instruccion)
                            sqlcmd.CommandTimeout = 100000000
                            sqlcmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                            sqlcmd.Parameters("@1").Value = id
                            sqlcmd.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
                            sqlcmd.Parameters("@2").Value = idauditoria
                            ' Exactly one row must change. An unknown id rolls back the audit rows
                            ' as well.
                            result = local.ExecuteNonQuery(sqlcmd, tx) = 1
                            If result Then
                                tx.Commit()
                                anular = True
                            Else
                                anular = False
                                tx.Rollback()
                            End If
                        End If
                    End If
                Catch ex As Exception
                    anular = False
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
