' Stores and reads packing lists kept in four tables: a header row in
' compras_packing_list_cabecera and child rows in compras_packing_list_orden,
' compras_packing_list_detalle and compras_packing_list_bultos. The writing methods (nuevo,
' actualizar, eliminar, cambiarEstado) each open their own connection and transaction and first
' record an audit entry through Auditoria_DAO on that same transaction, so the audit rows and the
' packing changes commit or roll back together. Child rows come from the caller as DataTables; the
' writer stamps every row with the packing id and, where needed, a sequence number, then pushes
' them with SqlBulkCopy on the open transaction. The reading methods run one query each outside
' any transaction and return either a DataTable or a filled PackingList_BE. Failures are rethrown
' as a new Exception that carries the original message.
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
''' <summary>
''' Stateless data access class: every method builds its own SqlDatabase from General.Conexion, so
''' instances share nothing and can be created per call.
''' </summary>
Public Class PackingList_DAO

    ''' <summary>
    ''' Inserts a header plus its order, detail and package rows in one transaction and returns the
    ''' new idpacking. If the audit record or audit movement cannot be created, or the header insert
    ''' affects no rows, the function ends without a Return and the caller gets 0 with nothing
    ''' committed. The three DataTables passed in are modified: their idpacking and secuencia
    ''' columns are overwritten and their changes accepted.
    ''' </summary>
    Public Function nuevo(BE As PackingList_BE, TBPackingOrden As DataTable, TBPackingDetalle As DataTable, TBPackingBultos As DataTable) As Integer
        Dim db As New SqlDatabase(General.Conexion)
        Dim cm As Common.DbCommand
        Dim sql As String
        sql = ""

        Try
            Dim empresa As Integer
            Dim valor As Boolean
            Dim idPacking As Integer

            Using CONN As Data.Common.DbConnection = db.CreateConnection()
                CONN.Open()
                Dim transaction As Data.Common.DbTransaction = CONN.BeginTransaction()

                Try

                    ' Cleared so that a new packing list always gets a fresh audit record,
                    ' whatever value the caller left in the entity.
                    BE.IdAuditoria = 0
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("compras_packing_list_cabecera", transaction)
                    End If

                    If BE.IdAuditoria > 0 Then
                        ' Movement type 1 is logged with at most the first 100 characters of the
                        ' glosa.
                        Dim MOV As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, Left(BE.glosa, 100), transaction)
                        If MOV = True Then

                            ' The next id is max+1, read under UPDLOCK and HOLDLOCK inside the
                            ' transaction, so a concurrent nuevo blocks here until this
                            ' transaction ends instead of reading the same maximum. Example: an
                            ' empty table gives isnull(NULL,0)+1 = 1, and a table whose highest id
                            ' is 41 gives 42.
                            sql = "SELECT isnull(max(idpacking),0)+1 FROM compras_packing_list_cabecera WITH (UPDLOCK, HOLDLOCK)"
                            cm = db.GetSqlStringCommand(sql)
                            cm.CommandTimeout = 100000000
                            ' ExecuteScalar returns an Object; it is converted implicitly to
                            ' Integer here.
                            idPacking = db.ExecuteScalar(cm, transaction)
                            cm.Dispose()

                            sql = "INSERT INTO compras_packing_list_cabecera ( idpacking, idempresa, fecha_emision, glosa, codigo_estado , idauditoria, idpersona) VALUES (@1,@2,@3,@4, @5,@6,@7)"

                            cm = db.GetSqlStringCommand(sql)
                            cm.CommandTimeout = 100000000

                            cm.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                            cm.Parameters("@1").Value = idPacking
                            cm.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
                            ' The company comes from the idempresa application setting, not from
                            ' BE.IdEmpresa. actualizar writes BE.IdEmpresa instead, so the two
                            ' paths can store different companies for the same entity.
                            cm.Parameters("@2").Value = ConfigurationManager.AppSettings("idempresa")
                            cm.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                            ' The stored value is the first 8 characters of the string
                            ' Definiciones.MiFecha builds from the emission date.
                            cm.Parameters("@3").Value = Left(Definiciones.MiFecha(BE.Fecha_Emision), 8)
                            cm.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
                            cm.Parameters("@4").Value = BE.glosa
                            cm.Parameters.Add(New SqlParameter("@5", SqlDbType.VarChar))
                            cm.Parameters("@5").Value = BE.Codigo_estado
                            cm.Parameters.Add(New SqlParameter("@6", SqlDbType.Int))
                            cm.Parameters("@6").Value = BE.IdAuditoria
                            cm.Parameters.Add(New SqlParameter("@7", SqlDbType.Int))
                            cm.Parameters("@7").Value = BE.IdPersona


                            ' Child tables are written only after the header row exists, because
                            ' every child row carries this idpacking.
                            If db.ExecuteNonQuery(cm, transaction) >= 1 Then
                                cm.Dispose()

                                ' Order rows are optional; an empty table skips the bulk copy.
                                ' Only the idpacking and idorden columns are mapped, so any other
                                ' columns in the caller's table are ignored.
                                If TBPackingOrden.Rows.Count > 0 Then
                                    Dim TablaOrdenesCompra As New Data.DataTable
                                    For Each row As DataRow In TBPackingOrden.Rows

                                        row("idpacking") = idPacking
                                    Next
                                    TBPackingOrden.AcceptChanges()
                                    TablaOrdenesCompra = TBPackingOrden.Copy()
                                    ' Passing the open connection and the transaction makes the
                                    ' bulk insert part of the same transaction, so a later failure
                                    ' rolls these rows back as well.
                                    Dim bulkCopy1 As New SqlBulkCopy(CONN, SqlBulkCopyOptions.Default, transaction)
                                    bulkCopy1.BatchSize = 200
                                    bulkCopy1.DestinationTableName = "compras_packing_list_orden"

                                    bulkCopy1.ColumnMappings.Add("idpacking", "IDPACKING")
                                    bulkCopy1.ColumnMappings.Add("idorden", "IDORDEN")

                                    bulkCopy1.WriteToServer(TablaOrdenesCompra)
                                End If

                                If TBPackingDetalle.Rows.Count > 0 Then
                                    Dim Tablas As New Data.DataTable

                                    ' Sequence for the detail rows: the current table-wide maximum
                                    ' plus one, read once. Every detail row of this packing gets
                                    ' that same value. Example: a maximum of 10 stamps all rows
                                    ' with 11.
                                    sql = "SELECT isnull(max(secuencia),0)+1 FROM compras_packing_list_detalle"
                                    cm = db.GetSqlStringCommand(sql)
                                    cm.CommandTimeout = 100000000
                                    Dim secuencia As Integer = db.ExecuteScalar(cm, transaction)

                                    cm.Dispose()

                                    For Each row As DataRow In TBPackingDetalle.Rows

                                        row("idpacking") = idPacking
                                        row("secuencia") = secuencia
                                    Next
                                    TBPackingDetalle.AcceptChanges()
                                    Tablas = TBPackingDetalle.Copy()
                                    ' KeepNulls makes null source values stay null in the
                                    ' destination instead of taking the column defaults.
                                    Dim bulkCopy2 As New SqlBulkCopy(CONN, SqlBulkCopyOptions.KeepNulls, transaction)
                                    bulkCopy2.BatchSize = 200
                                    bulkCopy2.DestinationTableName = "compras_packing_list_detalle"

                                    bulkCopy2.ColumnMappings.Add("idpacking", "IDPACKING")
                                    bulkCopy2.ColumnMappings.Add("idorden", "IDORDEN")
                                    bulkCopy2.ColumnMappings.Add("secuencia", "SECUENCIA")
                                    bulkCopy2.ColumnMappings.Add("codigo_producto", "CODIGO_PRODUCTO")
                                    bulkCopy2.ColumnMappings.Add("cantidad", "CANTIDAD")
                                    bulkCopy2.ColumnMappings.Add("codigo_unimed", "CODIGO_UNIMED")
                                    bulkCopy2.WriteToServer(Tablas)
                                End If

                                If TBPackingBultos.Rows.Count > 0 Then
                                    Dim Tablas As New Data.DataTable

                                    ' Unlike the detail table, the maximum is read without +1 and
                                    ' a counter adds 1, 2, 3 and so on per row. Example: a maximum
                                    ' of 57 with three packages gives sequences 58, 59 and 60; an
                                    ' empty table gives 1, 2 and 3.
                                    sql = "SELECT isnull(max(secuencia),0) FROM compras_packing_list_bultos"
                                    cm = db.GetSqlStringCommand(sql)
                                    cm.CommandTimeout = 100000000
                                    Dim secuencia As Integer = db.ExecuteScalar(cm, transaction)
                                    cm.Dispose()
                                    Dim cont As Integer = 0
                                    For Each row As DataRow In TBPackingBultos.Rows
                                        cont = cont + 1
                                        row("idpacking") = idPacking
                                        row("secuencia") = secuencia + cont
                                    Next
                                    TBPackingBultos.AcceptChanges()
                                    Tablas = TBPackingBultos.Copy()
                                    Dim bulkCopy3 As New SqlBulkCopy(CONN, SqlBulkCopyOptions.Default, transaction)
                                    bulkCopy3.BatchSize = 200
                                    bulkCopy3.DestinationTableName = "compras_packing_list_bultos"

                                    bulkCopy3.ColumnMappings.Add("idpacking", "IDPACKING")

                                    bulkCopy3.ColumnMappings.Add("idorden", "IDORDEN")
                                    bulkCopy3.ColumnMappings.Add("codigo_producto", "CODIGO_PRODUCTO")
                                    bulkCopy3.ColumnMappings.Add("secuencia", "SECUENCIA")
                                    bulkCopy3.ColumnMappings.Add("codigo_unimed", "CODIGO_UNIMED")
                                    bulkCopy3.ColumnMappings.Add("bulto", "BULTO")
                                    bulkCopy3.ColumnMappings.Add("secuencia_rollo", "SECUENCIA_ROLLO")
                                    bulkCopy3.ColumnMappings.Add("iditem_color", "IDITEM_COLOR")
                                    bulkCopy3.ColumnMappings.Add("cantidad", "CANTIDAD")
                                    bulkCopy3.ColumnMappings.Add("codigo_marca", "CODIGO_MARCA")
                                    bulkCopy3.ColumnMappings.Add("idsolicitante", "IDSOLICITANTE")

                                    bulkCopy3.ColumnMappings.Add("porcentaje", "PORCENTAJE")
                                    bulkCopy3.WriteToServer(Tablas)

                                End If
                                valor = True

                                ' Commit happens only after all three bulk copies have succeeded;
                                ' the id is returned only from this point.
                                transaction.Commit()
                                Return idPacking


                            Else
                                valor = False
                                ' The header insert affected no rows: everything, including the
                                ' audit entry, is undone and the function falls through, returning
                                ' 0.
                                transaction.Rollback()

                            End If

                        End If

                    End If


                Catch ex As Exception
                    valor = False
                    ' Rollback runs before the rethrow so the connection is not closed with an
                    ' open transaction. The new Exception keeps only the message, so the original
                    ' stack trace and inner exception are lost to callers.
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using


        Catch ex As Exception
            ' Also catches the exception rethrown by the inner block, so that error is wrapped a
            ' second time with the same message.
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Updates the header of BE.IdPacking and replaces its child rows, returning True after commit.
    ''' Each child set is deleted and rewritten only when the matching DataTable has rows; an empty
    ''' table leaves the stored rows of that kind unchanged. TBPackingCabecera holds order rows, not
    ''' header data: it is written to compras_packing_list_orden.
    ''' </summary>
    Public Function actualizar(BE As PackingList_BE, TBPackingCabecera As DataTable, TBPackingDetalle As DataTable, TBPackingBultos As DataTable) As Boolean
        Dim sql As String
        sql = ""
        Dim db As New SqlDatabase(General.Conexion)
        Dim cm As Common.DbCommand

        Try


            Using CONN As Data.Common.DbConnection = db.CreateConnection()
                CONN.Open()


                Dim transaction As Data.Common.DbTransaction = CONN.BeginTransaction()

                Try

                    ' An existing audit record is reused; a new one is created only when the
                    ' entity has none.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo(" ", transaction)
                    End If

                    If BE.IdAuditoria > 0 Then
                        ' Movement type 2 is logged with empty text.
                        Dim MOV As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, "", transaction)

                        If MOV = True Then
                            ' Parameters bind by name, so their order in the SQL does not need to
                            ' match the order they are added in below; the numbering matches the
                            ' one used in nuevo.
                            sql = "update compras_packing_list_cabecera   set idempresa=@2,idpersona=@7,fecha_emision=@3 ,glosa=@4,codigo_estado=@5,idauditoria=@6 where idpacking=@1 "
                            cm = db.GetSqlStringCommand(sql)
                            cm.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                            cm.Parameters("@1").Value = BE.IdPacking
                            cm.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
                            cm.Parameters("@2").Value = BE.IdEmpresa
                            cm.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                            cm.Parameters("@3").Value = Left(Definiciones.MiFecha(BE.Fecha_Emision), 8)
                            cm.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
                            cm.Parameters("@4").Value = BE.glosa
                            cm.Parameters.Add(New SqlParameter("@5", SqlDbType.VarChar))
                            cm.Parameters("@5").Value = BE.Codigo_estado
                            cm.Parameters.Add(New SqlParameter("@6", SqlDbType.Int))
                            cm.Parameters("@6").Value = BE.IdAuditoria
                            cm.Parameters.Add(New SqlParameter("@7", SqlDbType.Int))
                            cm.Parameters("@7").Value = BE.IdPersona
                            cm.CommandTimeout = 100000000
                            ' Exactly one header row must change. An unknown idpacking updates 0
                            ' rows, which leads to the rollback and the False result further down.
                            If db.ExecuteNonQuery(cm, transaction) = 1 Then

                                Dim Tablas As New Data.DataTable
                                ' Existing order rows for this packing are deleted first and then
                                ' rewritten from the table, so the table must hold the complete
                                ' set of orders, not only new ones.
                                If TBPackingCabecera.Rows.Count > 0 Then
                                    cm.Dispose()

                                    sql = "delete from compras_packing_list_orden where idpacking=" & BE.IdPacking

                                    cm = db.GetSqlStringCommand(sql)
                                    cm.CommandTimeout = 100000000
                                    db.ExecuteNonQuery(cm, transaction)

                                    Dim TablaOrdenesCompra As New Data.DataTable
                                    For Each row As DataRow In TBPackingCabecera.Rows
                                        row("idpacking") = BE.IdPacking
                                    Next
                                    ' AcceptChanges is called on the caller's table after its
                                    ' idpacking values are overwritten; the copy is what gets sent
                                    ' to the server.
                                    TBPackingCabecera.AcceptChanges()
                                    TablaOrdenesCompra = TBPackingCabecera.Copy()
                                    TablaOrdenesCompra.AcceptChanges()
                                    Dim bulkCopy1 As New SqlBulkCopy(CONN, SqlBulkCopyOptions.Default, transaction)
                                    bulkCopy1.BatchSize = 200
                                    bulkCopy1.DestinationTableName = "compras_packing_list_orden"

                                    bulkCopy1.ColumnMappings.Add("idpacking", "IDPACKING")
                                    bulkCopy1.ColumnMappings.Add("idorden", "IDORDEN")


                                    bulkCopy1.WriteToServer(TablaOrdenesCompra)
                                End If

                                ' Disposes whichever command was used last: the header update when
                                ' no order rows were given, otherwise the order delete.
                                cm.Dispose()

                                If TBPackingDetalle.Rows.Count > 0 Then

                                    Dim Tablas2 As New Data.DataTable


                                    ' The detail rows of this packing are removed before the
                                    ' maximum sequence is read, so that maximum comes only from
                                    ' other packing lists.
                                    sql = "delete from compras_packing_list_detalle where idpacking=" & BE.IdPacking

                                    cm = db.GetSqlStringCommand(sql)
                                    cm.CommandTimeout = 100000000
                                    db.ExecuteNonQuery(cm, transaction)
                                    cm.Dispose()


                                    ' Here each detail row gets its own number, max plus a
                                    ' counter, unlike nuevo where all detail rows share one value.
                                    ' Example: a maximum of 20 and two rows gives 21 and 22.
                                    sql = "SELECT isnull(max(secuencia),0) FROM compras_packing_list_detalle"
                                    cm = db.GetSqlStringCommand(sql)
                                    cm.CommandTimeout = 100000000
                                    Dim secuencia As Integer = db.ExecuteScalar(cm, transaction)

                                    cm.Dispose()
                                    Dim cont As Integer = 0
                                    For Each row As DataRow In TBPackingDetalle.Rows
                                        cont = cont + 1
                                        row("idpacking") = BE.IdPacking
                                        row("secuencia") = secuencia + cont
                                    Next
                                    TBPackingDetalle.AcceptChanges()
                                    Tablas2 = TBPackingDetalle.Copy()
                                    Tablas2.AcceptChanges()
                                    Dim bulkCopy2 As New SqlBulkCopy(CONN, SqlBulkCopyOptions.KeepNulls, transaction)
                                    bulkCopy2.BatchSize = 200
                                    bulkCopy2.DestinationTableName = "compras_packing_list_detalle"

                                    bulkCopy2.ColumnMappings.Add("idpacking", "IDPACKING")
                                    bulkCopy2.ColumnMappings.Add("idorden", "IDORDEN")
                                    bulkCopy2.ColumnMappings.Add("secuencia", "SECUENCIA")
                                    bulkCopy2.ColumnMappings.Add("codigo_producto", "CODIGO_PRODUCTO")
                                    bulkCopy2.ColumnMappings.Add("cantidad", "CANTIDAD")
                                    bulkCopy2.ColumnMappings.Add("codigo_unimed", "CODIGO_UNIMED")
                                    bulkCopy2.WriteToServer(Tablas2)
                                End If


                                If TBPackingBultos.Rows.Count > 0 Then
                                    Dim Tablas3 As New Data.DataTable

                                    ' Same pattern as the detail table: delete this packing's
                                    ' packages, read the remaining maximum sequence, then number
                                    ' the new rows from max+1.
                                    sql = "delete from compras_packing_list_bultos where IdPacking=" + BE.IdPacking.ToString
                                    cm = db.GetSqlStringCommand(sql)
                                    cm.CommandTimeout = 100000000
                                    db.ExecuteNonQuery(cm, transaction)
                                    cm.Dispose()


                                    sql = "SELECT isnull(max(secuencia),0) FROM compras_packing_list_bultos"
                                    cm = db.GetSqlStringCommand(sql)
                                    cm.CommandTimeout = 100000000
                                    Dim secuencia As Integer = db.ExecuteScalar(cm, transaction)

                                    cm.Dispose()
                                    Dim cont As Integer = 0
                                    ' Sequence is recomputed for every row, so any secuencia
                                    ' values the caller loaded into the table are discarded.
                                    For Each row As DataRow In TBPackingBultos.Rows
                                        cont = cont + 1
                                        row("idpacking") = BE.IdPacking
                                        row("secuencia") = secuencia + cont
                                    Next
                                    TBPackingBultos.AcceptChanges()
                                    Tablas3 = TBPackingBultos.Copy()
                                    Tablas3.AcceptChanges()
                                    cm.Dispose()
                                    Dim bulkCopy3 As New SqlBulkCopy(CONN, SqlBulkCopyOptions.Default, transaction)
                                    bulkCopy3.BatchSize = 200
                                    bulkCopy3.DestinationTableName = "compras_packing_list_bultos"

                                    bulkCopy3.ColumnMappings.Add("idpacking", "IDPACKING")
                                    bulkCopy3.ColumnMappings.Add("idorden", "IDORDEN")
                                    bulkCopy3.ColumnMappings.Add("codigo_producto", "CODIGO_PRODUCTO")
                                    bulkCopy3.ColumnMappings.Add("secuencia", "SECUENCIA")
                                    bulkCopy3.ColumnMappings.Add("codigo_unimed", "CODIGO_UNIMED")

                                    bulkCopy3.ColumnMappings.Add("bulto", "BULTO")
                                    bulkCopy3.ColumnMappings.Add("secuencia_rollo", "SECUENCIA_ROLLO")
                                    bulkCopy3.ColumnMappings.Add("iditem_color", "IDITEM_COLOR")
                                    bulkCopy3.ColumnMappings.Add("cantidad", "CANTIDAD")
                                    bulkCopy3.ColumnMappings.Add("codigo_marca", "CODIGO_MARCA")
                                    bulkCopy3.ColumnMappings.Add("idsolicitante", "IDSOLICITANTE")

                                    bulkCopy3.ColumnMappings.Add("porcentaje", "PORCENTAJE")
                                    bulkCopy3.WriteToServer(Tablas3)

                                End If
                                ' Commit covers the audit movement, the header update and every
                                ' child replacement together.
                                transaction.Commit()

                                Return True
                            End If
                        End If
                    End If

                    ' Reached when no audit id could be obtained, the audit movement failed, or
                    ' the header update did not affect exactly one row.
                    transaction.Rollback()
                    Return False
                Catch ex As Exception
                    ' Any failure, including one inside a bulk copy, undoes the deletes done
                    ' earlier in this transaction, so the old child rows come back.
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Lists the headers of the company set in the idempresa application setting whose emission
    ''' date falls between the two bounds, inclusive, as BETWEEN is. Left joins keep headers that
    ''' have no matching person or state; their persona and estado columns come back null.
    ''' </summary>
    Public Function traerPackingList(desde As Date, hasta As Date) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim cm As Common.DbCommand
        Dim sql As String
        ' The date bounds and the company id are joined into the SQL text as literals instead of
        ' being passed as parameters, so the bounds are compared in whatever form
        ' Definiciones.MiFecha produces.
        sql = "select  a.idpacking, a.idempresa, a.fecha_emision, a.glosa, a.codigo_estado , a.idauditoria, a.idpersona, e.estado , b.persona" _
            & " from compras_packing_list_cabecera a left join m_personas b on a.idpersona=b.idpersona" _
             & " left join m_estados e on a.codigo_estado = e.codigo_estado" _
             & " where a.idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") _
             & " and fecha_emision between '" & Left(Definiciones.MiFecha(desde), 8) & "' and '" & Definiciones.MiFecha(hasta) & "' "

        cm = db.GetSqlStringCommand(sql)

        Try
            cm.CommandTimeout = 100000000
            ' Runs without a transaction; only the first result table of the data set is returned.
            Return db.ExecuteDataSet(cm).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Loads one header into a new PackingList_BE. When no row matches, a fresh PackingList_BE is
    ''' returned instead of Nothing, so callers must check its fields to tell that nothing was
    ''' found. Null columns become 0, an empty string or Nothing.
    ''' </summary>
    Public Function traerPackingListId(idpacking As Integer) As PackingList_BE
        Dim db As New SqlDatabase(General.Conexion)
        Dim cm As Common.DbCommand
        Dim sql As String
        sql = "select  idpacking, idempresa, fecha_emision, glosa, codigo_estado , idauditoria, idpersona" _
            & " from compras_packing_list_cabecera where idpacking=@1"

        cm = db.GetSqlStringCommand(sql)
        Dim dr As Common.DbDataReader
        Dim be As New PackingList_BE
        Try
            cm.CommandTimeout = 100000000
            cm.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cm.Parameters("@1").Value = idpacking

            ' The reader is wrapped in Using so it is closed on every path, including the early
            ' Return inside the loop.
            dr = db.ExecuteReader(cm)

            Using dr

                If dr.HasRows Then
                    ' idpacking is matched with equality, so at most the loop sees the rows
                    ' sharing that id; if there are several, the last one read wins.
                    While dr.Read
                        be.IdPacking = IIf(IsDBNull(dr("idpacking")) = True, 0, dr("idpacking"))
                        be.IdEmpresa = IIf(IsDBNull(dr("idempresa")) = True, 0, dr("idempresa"))
                        be.glosa = IIf(IsDBNull(dr("glosa")) = True, "", dr("glosa"))
                        be.Fecha_Emision = IIf(IsDBNull(dr("fecha_emision")) = True, Nothing, dr("fecha_emision"))
                        be.Codigo_estado = IIf(IsDBNull(dr("codigo_estado")) = True, "", dr("codigo_estado"))
                        be.IdAuditoria = IIf(IsDBNull(dr("idauditoria")) = True, 0, dr("idauditoria"))
                        be.IdPersona = IIf(IsDBNull(dr("idpersona")) = True, 0, dr("idpersona"))


                        be.Codigo_estado = IIf(IsDBNull(dr("CODIGO_ESTADO")) = True, "", dr("CODIGO_ESTADO"))
                    End While
                    Return be
                End If
            End Using
            ' Reached only when the query returned no rows.
            Return be
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Deletes a packing list and all its child rows in one transaction after logging audit
    ''' movement type 5. Returns False with a rollback when no audit id or movement can be created;
    ''' otherwise returns True even if no row matched the id.
    ''' </summary>
    Public Function eliminar(idpacking As Integer, idauditoria As Integer) As Boolean

        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String

        Try

            Dim cm As Common.DbCommand

            Using CONN As Data.Common.DbConnection = db.CreateConnection()
                CONN.Open()
                Dim transaction As Data.Common.DbTransaction = CONN.BeginTransaction()

                Try

                    If idauditoria = 0 Then
                        ' When the caller has no audit id, a new audit record is created with a
                        ' blank table name, unlike nuevo and cambiarEstado, which pass the header
                        ' table name.
                        idauditoria = Auditoria_DAO.Nuevo(" ", transaction)
                    End If

                    If idauditoria > 0 Then
                        Dim MOV As Boolean = Auditoria_DAO.Nuevo_Movimientos(idauditoria, 5, " ", transaction)

                        If MOV = True Then


                            ' One batch removes packages, details and orders before the header,
                            ' the order a foreign key from the child tables to the header would
                            ' require.
                            sql = " delete from COMPRAS_PACKING_LIST_BULTOS where IDPACKING =" & CStr(idpacking) & "; " &
                            "delete from COMPRAS_PACKING_LIST_DETALLE where IDPACKING = " & CStr(idpacking) & "; " &
                            "delete from COMPRAS_PACKING_LIST_ORDEN where IDPACKING = " & CStr(idpacking) & "; " &
                            "delete from compras_packing_list_cabecera where IDPACKING = " & CStr(idpacking) & "; "

                            cm = db.GetSqlStringCommand(sql)
                            cm.CommandTimeout = 100000000

                            ' The affected-row count is not checked, so deleting an id that does
                            ' not exist still commits and returns True.
                            db.ExecuteNonQuery(cm, transaction)

                            transaction.Commit()


                            Return True
                        End If
                    End If

                    transaction.Rollback()
                    Return False

                Catch ex As Exception
                    ' Undoes both the audit movement and any partial deletes before rethrowing.
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the purchase orders linked to a packing, with the order number formatted by
    ''' dbo.FormatNum, the supplier person and the total. Inner joins drop links whose order header
    ''' or person is missing; the left join on importaciones_compras keeps orders without an import,
    ''' with a null idimportacion.
    ''' </summary>
    Public Function traerComprasPackingOrden(idpacking As Integer) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim cm As Common.DbCommand
        Dim sql As String
        ' idpacking is an Integer, so the value joined into the SQL text can only be a number.
        sql = " select idpacking ,a.idorden, (dbo.FormatNum(b.numero_orden,'000000')) AS numero_orden, b.fecha_emision, persona, local_exterior, importe_total ,idimportacion" &
            " from compras_packing_list_orden a " &
            " inner join compras_orden_cabecera b on a.idorden = b.idorden " &
            " inner join m_personas c on b.idpersona  = c.idpersona " &
            " left join importaciones_compras d on a.idorden = d.idorden " &
            " where a.idpacking= " & idpacking


        cm = db.GetSqlStringCommand(sql)

        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cm).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the detail lines of a packing with product name, unit abbreviation and formatted
    ''' order number. NOLOCK lets the read see uncommitted rows, and the inner joins drop any line
    ''' whose product, order or unit does not exist.
    ''' </summary>
    Public Function traerComprasPackingDetalle(idpacking As Integer) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim cm As Common.DbCommand
        Dim sql As String
        sql = "select a.idpacking , a.idorden, a.secuencia, a.codigo_producto, a.cantidad, a.codigo_unimed, b.producto, c.abreviado, (dbo.FormatNum(d.numero_orden,'000000')) AS numero_orden from compras_packing_list_detalle a with (nolock) " &
              "inner join productos b with (nolock) on b.codigo_producto = a.codigo_producto " &
              "inner join compras_orden_cabecera d with (nolock) on a.idorden = d.idorden " &
              "inner join m_unidadmedida c with (nolock) on c.codigo_unimed = a.codigo_unimed " &
              "where idpacking=@1 "

        cm = db.GetSqlStringCommand(sql)

        Try
            cm.CommandTimeout = 100000000
            cm.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cm.Parameters("@1").Value = idpacking

            Return db.ExecuteDataSet(cm).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the package rows of a packing joined to product, order, unit, item, brand and
    ''' requesting user. Every join is inner, so a package row missing any one of these references
    ''' is left out of the result.
    ''' </summary>
    Public Function traerComprasPackingBultos(idpacking As Integer) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim cm As Common.DbCommand
        Dim sql As String
        sql = "select  idpacking, a.idorden, a.codigo_producto, a.secuencia, a.codigo_unimed, bulto, secuencia_rollo," _
      & " iditem_color, cantidad, b.producto, c.abreviado, d.item, (dbo.FormatNum(e.numero_orden,'000000')) AS numero_orden, a.codigo_marca, f.marca," _
      & " idsolicitante, solicitante=g.nombre, porcentaje " _
      & " from compras_packing_list_bultos a with (nolock)" _
      & " inner join productos b with (nolock) on b.codigo_producto = a.codigo_producto" _
      & " inner join compras_orden_cabecera e with (nolock) on a.idorden = e.idorden" _
      & " inner join m_unidadmedida c with (nolock) on c.codigo_unimed = a.codigo_unimed" _
      & " inner join caracteristicas_items d with (nolock) on d.iditem = a.iditem_color " _
      & " inner join m_marcas f with (nolock) on f.codigo_marca = a.codigo_marca " _
      & " inner join sys_usuarios g with (nolock) on g.codigo_usuario=a.idsolicitante" _
      & " where idpacking=@1 "

        cm = db.GetSqlStringCommand(sql)


        Try
            cm.CommandTimeout = 100000000
            cm.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cm.Parameters("@1").Value = idpacking

            Return db.ExecuteDataSet(cm).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Returns the product lines, quantities, FOB prices and exchange rate of one import, selected
    ''' by idimportacion.
    ''' </summary>
    Public Function traerResultados(id As Integer) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim cm As Common.DbCommand
        Dim sql As String
        sql = "select codigo_producto,cantidad,precio_fob_unitario,valor_fob,tipo_Cambio from importaciones_detalles where idimportacion=@1 "

        cm = db.GetSqlStringCommand(sql)


        Try
            cm.CommandTimeout = 100000000
            cm.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cm.Parameters("@1").Value = id

            Return db.ExecuteDataSet(cm).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Changes only the state code of one header, logging audit movement type 2 with the given
    ''' glosa as its text. Returns True after commit when exactly one row was updated; an unknown id
    ''' or a failed audit step rolls back and returns False.
    ''' </summary>
    Public Function cambiarEstado(id As Integer, idauditoria As Integer, codigo_estado As String, glosa As String) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cm As Common.DbCommand
        Dim sql As String

        Try

            Using CONN As Data.Common.DbConnection = db.CreateConnection()
                CONN.Open()
                Dim transaction As Data.Common.DbTransaction = CONN.BeginTransaction()

                Try
                    If idauditoria = 0 Then
                        ' A missing audit id gets a new audit record tagged with the header table
                        ' name, the same way nuevo does.
                        idauditoria = Auditoria_DAO.Nuevo("compras_packing_list_cabecera", transaction)
                    End If
                    If idauditoria > 0 Then


                        Dim MOV As Boolean = Auditoria_DAO.Nuevo_Movimientos(idauditoria, 2, glosa, transaction)

                        If MOV = True Then

                            sql = "update compras_packing_list_cabecera set codigo_estado=@1 where idpacking=" & CStr(id)

                            cm = db.GetSqlStringCommand(sql)
                            cm.CommandTimeout = 100000000
                            cm.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                            ' A Nothing state code is stored as an empty string instead of NULL.
                            cm.Parameters("@1").Value = If(codigo_estado, "")

                            ' Requiring exactly one updated row keeps the audit movement from
                            ' being committed for an id that does not exist.
                            If db.ExecuteNonQuery(cm, transaction) = 1 Then

                                transaction.Commit()
                                Return True
                            End If
                        End If
                    End If
                    transaction.Rollback()
                    Return False
                Catch ex As Exception
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
