' Reads and writes transformation documents: a header row in TRANSFORMACIONES_KARDEX and its
' product lines in TRANSFORMACIONES_PRODUCTOS, all through an Enterprise Library SqlDatabase built
' from General.Conexion(). Each write method opens its own connection and transaction. All writers
' except confirmaMovimiento first get an audit id from Auditoria_DAO and log a movement inside
' that transaction before they touch the tables. nuevo and actualizar both send line inserts
' through insertarDetalle, so the lines join the header's transaction. The read methods run single
' parameterized queries outside any transaction and return a DataTable or a filled
' TransformacionesBE.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data.SqlClient
''' <summary>
''' Holds no state: every method builds its own SqlDatabase and connection, so an instance can be
''' created for each call and shared freely between calls.
''' </summary>
Public Class Transformaciones_DAO
    ''' <summary>
    ''' Inserts a new header and its lines in one transaction and returns the number given to the
    ''' header. It commits only when the header insert affects exactly one row and the lines
    ''' together affect at least one, so a document with an empty Detalles list is rolled back. Any
    ''' exception rolls back, resets BE.Idauditoria to 0 and is rethrown as a plain Exception that
    ''' carries only the message.
    ''' </summary>
    Public Function nuevo(ByVal BE As TransformacionesBE) As Integer
        Dim numeracion As Integer
        Dim oDatabase As Sql.SqlDatabase
        ' The connection string comes from General.Conexion(); CreateConnection below opens a
        ' separate connection, and that connection carries the transaction.
        oDatabase = New Sql.SqlDatabase(General.Conexion())
        Dim cmd As System.Data.Common.DbCommand
        Dim sSql As String = ""
        Try
            Using cn As System.Data.Common.DbConnection = oDatabase.CreateConnection()
                cn.Open()
                ' Every statement below passes tran so that it runs on this connection; leaving
                ' the Using block disposes the connection.
                Dim tran As System.Data.Common.DbTransaction = cn.BeginTransaction()
                Try
                    ' An audit id of 0 means no audit record exists yet, so a new one is requested
                    ' and given the same transaction.
                    If BE.Idauditoria = 0 Then
                        BE.Idauditoria = Auditoria_DAO.Nuevo("TRANSFORMACIONES_KARDEX", tran)
                    End If
                    ' A non-positive audit id skips all writes, and the method then returns 0
                    ' because numeracion is never assigned.
                    If BE.Idauditoria > 0 Then
                        ' Movement type 1 is logged with the observation cut to its first 100
                        ' characters; Left returns the whole string when it is shorter.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, 1, Microsoft.VisualBasic.Left(BE.Obs, 100), tran) = True Then
                            ' UPDLOCK with HOLDLOCK holds the lock until the transaction ends, so
                            ' two concurrent calls cannot read the same maximum and insert the
                            ' same number.
                            sSql = "SELECT max(idtransformacion) FROM TRANSFORMACIONES_KARDEX WITH (UPDLOCK, HOLDLOCK) "
                            cmd = oDatabase.GetSqlStringCommand(sSql)
                            ' &H5F5E100 is 100,000,000 seconds, so in practice the command does
                            ' not time out.
                            cmd.CommandTimeout = &H5F5E100
                            Dim maximo As Object = oDatabase.ExecuteScalar(cmd, tran)
                            ' An empty table makes MAX return DBNull, which is mapped to 0.
                            numeracion = IIf(IsDBNull(maximo), 0, maximo)
                            ' Numbering starts at 1000 on an empty table; otherwise it is the
                            ' maximum plus one, so a maximum of 1000 gives 1001.
                            If numeracion = 0 Then
                                numeracion = 1000
                            Else
                                numeracion = numeracion + 1
                            End If
                            cmd.Dispose()

                            ' State code '06' and flag_aprobacion 'N' are fixed for every new
                            ' header; aprobar later overwrites both.
                            sSql = "insert into TRANSFORMACIONES_KARDEX (idtransformacion,fecha,glosa,idauditoria,idalmacen,codigo_estado,flag_aprobacion,tipo_cambio) values (@1,@2,@3,@4,@5,'06','N',@6)"
                            cmd = oDatabase.GetSqlStringCommand(sSql)
                            cmd.CommandTimeout = &H5F5E100
                            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                            cmd.Parameters("@1").Value = numeracion
                            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                            ' Header dates keep only the first eight characters of the text that
                            ' MiFecha returns.
                            cmd.Parameters("@2").Value = Microsoft.VisualBasic.Left(BusinessEntities.Definiciones.MiFecha(BE.Fecha_emision), 8)
                            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                            ' In VB, comparing a String to Nothing with = is also true for an
                            ' empty string, so both a null Obs and an empty Obs are stored as
                            ' NULL.
                            cmd.Parameters("@3").Value = IIf(BE.Obs = Nothing, DBNull.Value, BE.Obs)
                            cmd.Parameters.Add(New SqlParameter("@4", SqlDbType.Int))
                            cmd.Parameters("@4").Value = BE.Idauditoria
                            cmd.Parameters.Add(New SqlParameter("@5", SqlDbType.Int))
                            cmd.Parameters("@5").Value = BE.Idalmacen
                            cmd.Parameters.Add(New SqlParameter("@6", SqlDbType.Decimal))
                            cmd.Parameters("@6").Value = BE.Tipo_cambio

                            ' The insert must affect exactly one row; any other count rolls the
                            ' whole document back.
                            If oDatabase.ExecuteNonQuery(cmd, tran) = 1 Then
                                Dim filas As Integer = 0
                                cmd.Dispose()
                                ' Each line is inserted under the new number on the same
                                ' transaction, and filas adds up the rows affected.
                                For Each item As TransformacionesBE.DetalleBE In BE.Detalles
                                    filas += insertarDetalle(oDatabase, numeracion, item, tran)
                                Next

                                ' At least one inserted line row is needed to commit.
                                If filas >= 1 Then
                                    tran.Commit()
                                Else
                                    tran.Rollback()
                                End If
                            Else
                                tran.Rollback()
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Cleared so that the caller's entity does not keep an audit id obtained in
                    ' the failed transaction.
                    BE.Idauditoria = 0
                    tran.Rollback()
                    ' Only the message survives; the original exception type and stack trace are
                    ' dropped.
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return numeracion
    End Function
    ''' <summary>
    ''' Rewrites an existing document identified by BE.Idtransformacion in one transaction: it
    ''' updates the header, deletes all of its lines and reinserts BE.Detalles. It returns True only
    ''' after the commit, and False when the audit steps fail, when the header update does not
    ''' affect exactly one row, or when nothing was deleted or inserted.
    ''' </summary>
    Public Function actualizar(ByVal BE As TransformacionesBE) As Boolean
        Dim bResultado As Boolean
        Dim oDatabase As Sql.SqlDatabase
        Dim cmd As System.Data.Common.DbCommand
        Dim sSql As String = ""
        oDatabase = New Sql.SqlDatabase(General.Conexion())

        Try
            Using cn As System.Data.Common.DbConnection = oDatabase.CreateConnection()
                cn.Open()
                Dim tran As System.Data.Common.DbTransaction = cn.BeginTransaction()
                Try
                    If BE.Idauditoria = 0 Then
                        BE.Idauditoria = Auditoria_DAO.Nuevo("TRANSFORMACIONES_KARDEX", tran)
                    End If
                    If BE.Idauditoria > 0 Then
                        ' Movement type 2 marks an edit. Only fecha, glosa and idauditoria change on the
                        ' header; almacen and tipo_cambio keep their stored values.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, 2, "", tran) = True Then
                            sSql = "update TRANSFORMACIONES_KARDEX set fecha=@1,glosa=@2,idauditoria=@4 where idtransformacion=@3"
                            cmd = oDatabase.GetSqlStringCommand(sSql)
                            cmd.CommandTimeout = &H5F5E100
                            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                            cmd.Parameters("@1").Value = Microsoft.VisualBasic.Left(BusinessEntities.Definiciones.MiFecha(BE.Fecha_emision), 8)
                            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                            cmd.Parameters("@2").Value = IIf(BE.Obs = Nothing, DBNull.Value, BE.Obs)
                            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
                            cmd.Parameters("@3").Value = BE.Idtransformacion
                            cmd.Parameters.Add(New SqlParameter("@4", SqlDbType.Int))
                            cmd.Parameters("@4").Value = BE.Idauditoria

                            ' A count other than one, for example when no header has this id,
                            ' rolls back before the lines are touched.
                            If oDatabase.ExecuteNonQuery(cmd, tran) = 1 Then
                                Dim filas As Integer = 0
                                ' Lines are replaced as a whole rather than compared, and the
                                ' delete count also adds to filas. An update that clears every
                                ' line therefore still commits when old lines existed.
                                sSql = "delete from TRANSFORMACIONES_PRODUCTOS where idtransformacion=@1;"
                                cmd.Dispose()
                                cmd = oDatabase.GetSqlStringCommand(sSql)
                                cmd.CommandTimeout = &H5F5E100
                                cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                                cmd.Parameters("@1").Value = BE.Idtransformacion
                                filas += oDatabase.ExecuteNonQuery(cmd, tran)
                                For Each item As TransformacionesBE.DetalleBE In BE.Detalles
                                    ' Reinserted lines keep the existing transformation number
                                    ' rather than getting a new one.
                                    filas += insertarDetalle(oDatabase, BE.Idtransformacion, item, tran)
                                Next
                                If filas >= 1 Then
                                    tran.Commit()
                                    bResultado = True
                                Else
                                    bResultado = False
                                    tran.Rollback()
                                End If
                            Else
                                bResultado = False
                                tran.Rollback()
                            End If
                        End If
                    End If
                Catch ex As Exception
                    tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return bResultado
    End Function
    ''' <summary>
    ''' Inserts one line for the given header on the caller's transaction and returns the affected
    ''' row count, which nuevo and actualizar add up. It disposes its own command but never commits
    ''' or rolls back, because the caller owns the transaction.
    ''' </summary>
    Private Function insertarDetalle(ByVal oDatabase As Sql.SqlDatabase, ByVal idtransformacion As Integer, ByVal item As TransformacionesBE.DetalleBE, ByVal tran As System.Data.Common.DbTransaction) As Integer
        Dim sSql As String = "insert into TRANSFORMACIONES_PRODUCTOS (IDTRANSFORMACION,CODIGO_PRODUCTO,ENTRADA_SALIDA,SECUENCIA,CANTIDAD,COSTO_UNITARIO,FECHA_ENTRADA,IDORDEN,FLAG_SERVICIO) " & _
            "values(@1,@2,@3,@4,@5,@6,@7,@8,@9)"
        Using cmd As System.Data.Common.DbCommand = oDatabase.GetSqlStringCommand(sSql)
            cmd.CommandTimeout = &H5F5E100
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idtransformacion
            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
            ' Appending an empty string turns a Nothing code into "", so the column receives an
            ' empty string rather than NULL.
            cmd.Parameters("@2").Value = item.Codigo_producto & ""
            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
            cmd.Parameters("@3").Value = item.Entrada_salida & ""
            ' Parameters 4 to 6 set no SqlDbType, so the provider infers the type from the .NET
            ' value.
            cmd.Parameters.Add(New SqlParameter With {.ParameterName = "@4", .Value = item.Secuencia})
            cmd.Parameters.Add(New SqlParameter With {.ParameterName = "@5", .Value = item.Cantidad})
            cmd.Parameters.Add(New SqlParameter With {.ParameterName = "@6", .Value = item.Costo_unitario})
            cmd.Parameters.Add(New SqlParameter("@7", SqlDbType.VarChar))
            ' Unlike header dates, the entry date is passed as MiFecha's full text, without
            ' cutting it to eight characters.
            cmd.Parameters("@7").Value = BusinessEntities.Definiciones.MiFecha(item.Fecha_entrada)
            ' An Idorden equal to Nothing, which is the default value of its type, is sent as
            ' NULL, so a line without an order stores no order id.
            cmd.Parameters.Add(New SqlParameter With {.ParameterName = "@8", .Value = IIf(item.Idorden = Nothing, DBNull.Value, item.Idorden)})
            cmd.Parameters.Add(New SqlParameter("@9", SqlDbType.VarChar))
            cmd.Parameters("@9").Value = item.Flag_servicio & ""
            Return oDatabase.ExecuteNonQuery(cmd, tran)
        End Using
    End Function
    ''' <summary>
    ''' Lists the headers whose fecha falls between the two bounds, both included, with the state
    ''' text and the approving user's name from left joins. Headers with no matching state or user
    ''' still appear, with NULLs in those columns. Both bounds use the same eight-character date
    ''' form that the writers store.
    ''' </summary>
    Public Function traerTransformaciones(desde As Date, hasta As Date) As System.Data.DataTable
        Dim oDatabase As New Sql.SqlDatabase(General.Conexion())
        Dim sSql As String = "select idtransformacion,fecha,glosa,flag_aprobacion,c.nombre " & _
            ",estado ,a.codigo_estado ,a.idauditoria ,fecha_aprobacion " & _
            ",a.idalmacen from TRANSFORMACIONES_KARDEX a left join m_estados b on a.codigo_estado=b.codigo_estado " & _
            "left join sys_usuarios c on a.usuario_aprobacion=c.codigo_usuario where fecha between @1 and @2 "

        Dim cmd As System.Data.Common.DbCommand = oDatabase.GetSqlStringCommand(sSql)
        Try
            cmd.CommandTimeout = &H5F5E100
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            cmd.Parameters("@1").Value = Microsoft.VisualBasic.Left(BusinessEntities.Definiciones.MiFecha(desde), 8)
            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
            cmd.Parameters("@2").Value = Microsoft.VisualBasic.Left(BusinessEntities.Definiciones.MiFecha(hasta), 8)
            ' Returns the first table of the DataSet; a range with no headers gives a table with
            ' its columns and no rows.
            Return oDatabase.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Loads one header by id into a new TransformacionesBE, without its lines. When no row
    ''' matches, the entity comes back with its default values rather than Nothing.
    ''' </summary>
    Public Function traerTransformacionPoriD(ByVal id As Integer) As TransformacionesBE
        Dim oDatabase As New Sql.SqlDatabase(General.Conexion())
        Dim sSql As String = "select idtransformacion,fecha,glosa,idauditoria,codigo_estado,idalmacen,flag_aprobacion,tipo_cambio from TRANSFORMACIONES_KARDEX where idtransformacion=@1"

        Dim cmd As System.Data.Common.DbCommand = oDatabase.GetSqlStringCommand(sSql)
        Dim DBE As New TransformacionesBE
        Try
            cmd.CommandTimeout = &H5F5E100
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = id

            Using dr As System.Data.Common.DbDataReader = oDatabase.ExecuteReader(cmd)
                If dr.HasRows Then
                    ' The filter is on idtransformacion, so one row is expected; if several came
                    ' back, the last row read would set the values.
                    While dr.Read
                        DBE.Idtransformacion = IIf(IsDBNull(dr("idtransformacion")), 0, dr("idtransformacion"))
                        DBE.Fecha_emision = IIf(IsDBNull(dr("fecha")), Nothing, dr("fecha"))
                        DBE.Obs = IIf(IsDBNull(dr("glosa")), "", dr("glosa"))
                        DBE.Idauditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        DBE.Codigo_estado = IIf(IsDBNull(dr("codigo_estado")), "", dr("codigo_estado"))
                        DBE.Idalmacen = IIf(IsDBNull(dr("idalmacen")), 0, dr("idalmacen"))
                        ' NULL columns map to 0 or an empty string. Stored flag values are the 'N'
                        ' written by nuevo or the 'S' written by aprobar.
                        DBE.Flag_aprobacion = IIf(IsDBNull(dr("flag_aprobacion")), 0, dr("flag_aprobacion"))
                        DBE.Tipo_cambio = IIf(IsDBNull(dr("tipo_cambio")), 0, dr("tipo_cambio"))
                    End While
                    Return DBE
                End If
            End Using
            Return DBE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sets state code '05' on the header and on the cabecera_kardex rows that carry the same
    ''' idtransformacion, after logging movement type 5, all in one transaction. It commits when the
    ''' two statements together affect at least one row; otherwise it rolls back and returns False.
    ''' </summary>
    Public Function anular(id As Integer, idauditoria As Integer) As Boolean
        Dim oDatabase As New Sql.SqlDatabase(General.Conexion())
        Dim cmd As System.Data.Common.DbCommand
        Dim sSql As String
        Try
            Using cn As System.Data.Common.DbConnection = oDatabase.CreateConnection()
                cn.Open()
                Dim tran As System.Data.Common.DbTransaction = cn.BeginTransaction()
                Try
                    If idauditoria = 0 Then
                        idauditoria = Auditoria_DAO.Nuevo("TRANSFORMACIONES_PRODUCTOS", tran)
                    End If
                    If idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 5, "ANULACIÓN", tran) = True Then
                            ' Both statements run as one batch, and ExecuteNonQuery reports the
                            ' rows affected across the batch. A header with no cabecera_kardex
                            ' rows therefore still counts as success.
                            sSql = "update TRANSFORMACIONES_KARDEX set codigo_estado='05' where idtransformacion=@1;" & _
                                   "update cabecera_kardex set codigo_estado='05' where idtransformacion=@1;"
                            cmd = oDatabase.GetSqlStringCommand(sSql)
                            cmd.CommandTimeout = &H5F5E100
                            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                            cmd.Parameters("@1").Value = id
                            'ACTUALIZAMOS
                            If oDatabase.ExecuteNonQuery(cmd, tran) >= 1 Then

                                tran.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached when no audit id is obtained, when the movement log returns False,
                    ' or when no row was updated.
                    tran.Rollback()
                    Return False
                Catch ex As Exception
                    tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the outgoing ('S') non-service lines of a transformation, with the product name and
    ''' unit abbreviation from left joins. importe_total is computed as cantidad times
    ''' costo_unitario, so 3 units at 2.50 give 7.50. The NOLOCK hints let the read go ahead without
    ''' waiting on writers' locks, so it can also see lines that are not yet committed.
    ''' </summary>
    Public Function TraerSalidas(idtransformacion As Integer, idalmacen As Integer) As System.Data.DataTable
        Dim oDatabase As New Sql.SqlDatabase(General.Conexion())
        Dim sSql As String = "select a.codigo_producto,cantidad,unidad_medida=c.abreviado,b.codigo_unimed,b.producto " & _
            ",costo=a.costo_unitario " & _
            ",importe_total=cantidad*a.costo_unitario  " & _
            "from TRANSFORMACIONES_PRODUCTOS a WITH (NOLOCK) left join productos b WITH (NOLOCK) on a.codigo_producto=b.codigo_producto " & _
            "left join m_unidadmedida c WITH (NOLOCK) on b.codigo_unimed=c.codigo_unimed where entrada_salida='S' and flag_servicio='N' and idtransformacion=@1  "
        Dim cmd As System.Data.Common.DbCommand = oDatabase.GetSqlStringCommand(sSql)
        Try
            cmd.CommandTimeout = &H5F5E100
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idtransformacion
            Return oDatabase.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Same columns as TraerSalidas but for incoming ('E') non-service lines, and without NOLOCK,
    ''' so it reads under the default locking and waits on open write transactions.
    ''' </summary>
    Public Function TraerEntradas(idtransformacion As Integer, idalmacen As Integer) As System.Data.DataTable
        Dim oDatabase As New Sql.SqlDatabase(General.Conexion())
        Dim sSql As String = "select a.codigo_producto,cantidad,unidad_medida=c.abreviado,b.codigo_unimed,b.producto " & _
            ",costo=a.costo_unitario " & _
            ",importe_total=cantidad*a.costo_unitario  " & _
            "from TRANSFORMACIONES_PRODUCTOS a left join productos b on a.codigo_producto=b.codigo_producto " & _
            "left join m_unidadmedida c on b.codigo_unimed=c.codigo_unimed where entrada_salida='E' and flag_servicio='N' and idtransformacion=@1  "
        Dim cmd As System.Data.Common.DbCommand = oDatabase.GetSqlStringCommand(sSql)
        Try
            cmd.CommandTimeout = &H5F5E100
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idtransformacion
            Return oDatabase.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the service lines (flag_servicio 'S') in either direction, joined to the purchase
    ''' order header for its number and date and to the currency table for its symbol. Because every
    ''' join is a left join, a line with a NULL idorden comes back with NULL order columns.
    ''' </summary>
    Public Function TraerServicios(idtransformacion As Integer) As System.Data.DataTable
        Dim oDatabase As New Sql.SqlDatabase(General.Conexion())
        Dim sSql As String = "select a.idorden,d.numero_orden,simbolo_moneda=e.abreviado,d.fecha_emision,a.codigo_producto,cantidad,unidad_medida=c.abreviado" & _
            ",b.codigo_unimed,b.producto,costo_unitario,importe_total=cantidad*costo_unitario from TRANSFORMACIONES_PRODUCTOS a " & _
            "left join productos b on a.codigo_producto=b.codigo_producto " & _
            "left join m_unidadmedida c on b.codigo_unimed=c.codigo_unimed " & _
            "left join compras_orden_cabecera d on a.idorden=d.idorden " & _
            "left join m_moneda e on d.codigo_moneda=e.codigo_moneda where flag_servicio='S' and idtransformacion=@1  "
        Dim cmd As System.Data.Common.DbCommand = oDatabase.GetSqlStringCommand(sSql)
        Try
            cmd.CommandTimeout = &H5F5E100
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idtransformacion
            Return oDatabase.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Stamps a kardex id on every non-service line of one direction of a transformation and
    ''' returns True when at least one line was updated. Unlike the other writers, it logs no audit
    ''' movement.
    ''' </summary>
    Public Function confirmaMovimiento(idtransformacion As Integer, idkardex As Integer, entrada_salida As String) As Boolean
        Dim oDatabase As New Sql.SqlDatabase(General.Conexion())
        Dim sSql As String
        Dim bResultado As Boolean
        Dim cmd As System.Data.Common.DbCommand
        Try
            Using cn As System.Data.Common.DbConnection = oDatabase.CreateConnection()
                cn.Open()
                Dim tran As System.Data.Common.DbTransaction = cn.BeginTransaction()
                Try
                    ' Only the column name is built into the SQL, and it is chosen from two fixed
                    ' strings: 'E' writes idkardex_entrada and any other value writes
                    ' idkardex_salida. The @2 filter uses the raw argument, so a value that
                    ' matches no stored entrada_salida updates nothing and returns False.
                    sSql = "update TRANSFORMACIONES_PRODUCTOS set " & IIf(entrada_salida = "E", "idkardex_entrada=@1", "idkardex_salida=@1") & " where entrada_salida=@2 and flag_servicio='N' and idtransformacion=@3 "
                    cmd = oDatabase.GetSqlStringCommand(sSql)
                    cmd.CommandTimeout = &H5F5E100
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    cmd.Parameters("@1").Value = idkardex
                    cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                    cmd.Parameters("@2").Value = entrada_salida
                    cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
                    cmd.Parameters("@3").Value = idtransformacion

                    ' Several lines can share a direction, so any positive count is accepted.
                    If oDatabase.ExecuteNonQuery(cmd, tran) >= 1 Then
                        tran.Commit()
                        bResultado = True
                    Else
                        tran.Rollback()
                        bResultado = False
                    End If
                Catch ex As Exception
                    tran.Rollback()
                    bResultado = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return bResultado
    End Function
    ''' <summary>
    ''' Marks a header approved, after logging movement type 7. It sets state '25', flag_aprobacion
    ''' 'S', today's date cut to eight characters and the approving user taken from the usuario_id
    ''' application setting. It commits only when exactly one header row changes.
    ''' </summary>
    Public Function aprobar(idtransformacion As Integer, idauditoria As Integer) As Boolean
        Dim oDatabase As New Sql.SqlDatabase(General.Conexion())
        Dim sSql As String
        Dim bResultado As Boolean
        Dim cmd As System.Data.Common.DbCommand
        Try
            Using cn As System.Data.Common.DbConnection = oDatabase.CreateConnection()
                cn.Open()
                Dim tran As System.Data.Common.DbTransaction = cn.BeginTransaction()
                Try
                    If idauditoria = 0 Then
                        idauditoria = Auditoria_DAO.Nuevo("TRANSFORMACIONES_PRODUCTOS", tran)
                    End If
                    If idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 7, "APROBACIÓN", tran) = True Then
                            sSql = "update TRANSFORMACIONES_KARDEX set codigo_estado='25' , flag_aprobacion='S',fecha_aprobacion=@2,usuario_aprobacion=@3 where idtransformacion=@1 "
                            cmd = oDatabase.GetSqlStringCommand(sSql)
                            cmd.CommandTimeout = &H5F5E100
                            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                            cmd.Parameters("@1").Value = idtransformacion
                            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                            ' Approval uses the current local time and stores it in the same
                            ' eight-character form as the other header dates.
                            cmd.Parameters("@2").Value = Microsoft.VisualBasic.Left(BusinessEntities.Definiciones.MiFecha(Now), 8)
                            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                            ' A missing usuario_id setting returns Nothing, which & "" turns into
                            ' an empty string.
                            cmd.Parameters("@3").Value = System.Configuration.ConfigurationManager.AppSettings("usuario_id") & ""
                            ' When no header has this id, nothing changes and the logged movement
                            ' is rolled back along with the transaction.
                            If oDatabase.ExecuteNonQuery(cmd, tran) = 1 Then
                                tran.Commit()
                                bResultado = True
                            Else
                                'rollback
                                tran.Rollback()
                                bResultado = False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    tran.Rollback()
                    bResultado = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return bResultado
    End Function
End Class
