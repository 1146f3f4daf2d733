' Saves an edited promotion-engine record as one database transaction. It records an audit
' movement, updates the PROMOCION_MOTOR_CABECERA row and deletes every child row for that IDMOTOR
' in a single SQL batch. It then reloads each child table from the caller's DataTables with
' SqlBulkCopy. All of this runs on one connection and one transaction, so each child table is
' fully replaced or the whole call is undone. The caller's tables are changed along the way:
' IDMOTOR is stamped on every row, product rows get a flag, and row states are accepted.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient

Partial Public Class MotorPromociones_DAO
#Region "Metodos"
    ''' <summary>
    ''' Returns True only after a commit. Returns False when the header batch affects no rows, or
    ''' when the audit step fails. Any exception rolls back and is rethrown. Each DataTable must be
    ''' non-null, since each is looped over without a check, and must carry an IDMOTOR column.
    ''' </summary>
    Public Function Actualizar(ByVal BE As MotorPromociones_BE, _
                                ByVal TBParametros As DataTable, _
                                ByVal TBParametrosCaracteristicas As DataTable, _
                                ByVal TBSucursales As DataTable, _
                                ByVal TBCategoriasLineas As DataTable, _
                                ByVal TBDNI As DataTable, _
                                ByVal TBConvenio As DataTable, _
                                ByVal TBMarcas As DataTable, _
                                ByVal TBProductos As DataTable, _
                                ByVal TBProductosLN As DataTable, _
                                ByVal TBCombo As DataTable, _
                                ByVal TBGrupo As DataTable, _
                                ByVal TBCategoriasLineas2 As DataTable, _
                                ByVal TBProductos22 As DataTable, _
                                ByVal TBFormaPago As DataTable) As Boolean


        Dim mensaje As String = ""
        Dim objetoCommand As Common.DbCommand
        ' Each call builds a new SqlDatabase from General.Conexion. Everything below shares the
        ' single connection opened from it.
        Dim BaseDatos As New SqlDatabase(General.Conexion)


        Using cnx As Common.DbConnection = BaseDatos.CreateConnection()
            cnx.Open()
            ' Every statement, audit call and bulk copy below is enlisted in this transaction, so
            ' one Commit or Rollback covers the whole update.
            Dim oTransaction As Common.DbTransaction = cnx.BeginTransaction()
            Try
                ' A record with no audit id gets a new one created inside the same transaction.
                ' The id is stored back into BE, so the caller's object keeps it even if the save
                ' later rolls back.
                If BE.IDAUDITORIA = 0 Then
                    BE.IDAUDITORIA = Auditoria_DAO.Nuevo("PROMOCION_MOTOR_CABECERA", oTransaction)
                End If

                ' If no positive audit id is obtained, or the movement insert returns False,
                ' nothing else runs. The function then returns False, the Boolean default, without
                ' reaching Commit.
                If BE.IDAUDITORIA > 0 Then
                    If Auditoria_DAO.Nuevo_Movimientos(BE.IDAUDITORIA, Accion_BE.CONSULTA, "", oTransaction) Then
                        ' One batch updates the header and then clears all 13 child tables for
                        ' IDMOTOR, so the bulk copies below start from empty child sets. Only
                        ' DESCRIPCION and CODIGO_ESTADO are parameters; the dates, ids and audit
                        ' id are written into the text. IIf evaluates both branches, so
                        ' Definiciones.MiFecha is called even when a date equals Nothing, but only
                        ' the chosen text (NULL or the quoted date) goes into the SQL.
                        mensaje = "UPDATE PROMOCION_MOTOR_CABECERA" & vbCrLf & _
                                     " SET DESCRIPCION=@DESCRIPCION" & vbCrLf & _
                                     " , FECHA_INICIO = " & IIf(BE.FECHA_INICIO = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.FECHA_INICIO) & "'") & vbCrLf & _
                                     " , FECHA_FIN = " & IIf(BE.FECHA_FIN = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.FECHA_FIN) & "'") & vbCrLf & _
                                     " , IDTIPO_PROMOCION = " & BE.IDTIPO_PROMOCION & vbCrLf & _
                                     " , CODIGO_ESTADO = @CODIGO_ESTADO" & vbCrLf & _
                                     " , IDAUDITORIA = " & BE.IDAUDITORIA & vbCrLf & _
                                     " WHERE IDMOTOR = " & BE.IDMOTOR & ";" & vbCrLf & _
                                     " DELETE PROMOCION_MOTOR_PARAMETROS_CARACTERISTICAS WHERE IDMOTOR = " & BE.IDMOTOR & ";" & vbCrLf & _
                                     " DELETE PROMOCION_MOTOR_PARAMETROS WHERE IDMOTOR = " & BE.IDMOTOR & ";" & vbCrLf & _
                                     " DELETE PROMOCION_MOTOR_SUCURSALES WHERE IDMOTOR = " & BE.IDMOTOR & ";" & vbCrLf & _
                                     " DELETE PROMOCION_MOTOR_CATEGORIAS_LINEAS WHERE IDMOTOR = " & BE.IDMOTOR & ";" & vbCrLf & _
                                     " DELETE PROMOCION_MOTOR_CATEGORIAS_LINEAS_2 WHERE IDMOTOR = " & BE.IDMOTOR & ";" & vbCrLf & _
                                     " DELETE PROMOCION_MOTOR_DNI WHERE IDMOTOR = " & BE.IDMOTOR & ";" & vbCrLf & _
                                     " DELETE PROMOCION_MOTOR_CONVENIO WHERE IDMOTOR = " & BE.IDMOTOR & ";" & vbCrLf & _
                                     " DELETE PROMOCION_MOTOR_MARCAS WHERE IDMOTOR = " & BE.IDMOTOR & ";" & vbCrLf & _
                                     " DELETE PROMOCION_MOTOR_PRODUCTOS WHERE IDMOTOR = " & BE.IDMOTOR & ";" & vbCrLf & _
                                     " DELETE PROMOCION_MOTOR_PRODUCTOS_2 WHERE IDMOTOR = " & BE.IDMOTOR & ";" & vbCrLf & _
                                     " DELETE PROMOCION_MOTOR_COMBO WHERE IDMOTOR = " & BE.IDMOTOR & ";" & vbCrLf & _
                                     " DELETE PROMOCION_MOTOR_FORMA_PAGO WHERE IDMOTOR = " & BE.IDMOTOR & ";" & vbCrLf & _
                                     " DELETE PROMOCION_MOTOR_GRUPO WHERE IDMOTOR = " & BE.IDMOTOR & ";"
                        ' The command text runs as plain SQL, not as a stored procedure, and
                        ' carries the two named parameters declared in it.
                        objetoCommand = BaseDatos.GetSqlStringCommand(mensaje)
                        BaseDatos.AddInParameter(objetoCommand, "@DESCRIPCION", DbType.String, BE.DESCRIPCION)
                        BaseDatos.AddInParameter(objetoCommand, "@CODIGO_ESTADO", DbType.String, BE.CODIGO_ESTADO)
                        ' CommandTimeout is in seconds, so this large value keeps the batch from
                        ' timing out in practice.
                        objetoCommand.CommandTimeout = 100000000

                        ' The count is the sum of rows affected by every statement in the batch.
                        ' For example, updating 1 header and deleting 3 parameter rows gives 4. A
                        ' total of 0, as when IDMOTOR matches nothing in any of the tables, takes
                        ' the rollback branch.
                        If BaseDatos.ExecuteNonQuery(objetoCommand, oTransaction) >= 1 Then

                            ' Every row in each incoming table gets the header's IDMOTOR, so the
                            ' reinserted child rows link to the record just updated whatever id
                            ' they carried before. These loops write into the caller's own tables.
                            For Each Fila As DataRow In TBParametros.Rows
                                Fila("IDMOTOR") = BE.IDMOTOR
                            Next

                            For Each Fila As DataRow In TBParametrosCaracteristicas.Rows
                                Fila("IDMOTOR") = BE.IDMOTOR
                            Next

                            For Each Fila As DataRow In TBSucursales.Rows
                                Fila("IDMOTOR") = BE.IDMOTOR
                            Next

                            For Each Fila As DataRow In TBCategoriasLineas.Rows
                                Fila("IDMOTOR") = BE.IDMOTOR
                            Next

                            For Each Fila As DataRow In TBCategoriasLineas2.Rows
                                Fila("IDMOTOR") = BE.IDMOTOR
                            Next

                            For Each Fila As DataRow In TBDNI.Rows
                                Fila("IDMOTOR") = BE.IDMOTOR
                            Next

                            For Each Fila As DataRow In TBConvenio.Rows
                                Fila("IDMOTOR") = BE.IDMOTOR
                            Next

                            For Each Fila As DataRow In TBMarcas.Rows
                                Fila("IDMOTOR") = BE.IDMOTOR
                            Next

                            For Each Fila As DataRow In TBFormaPago.Rows
                                Fila("IDMOTOR") = BE.IDMOTOR
                            Next

                            ' Rows from TBProductos and TBProductos22 get FLAG_LISTA_NEGRA "0".
                            ' TBProductosLN gets "1" below. TBProductos and TBProductosLN both end
                            ' up in PROMOCION_MOTOR_PRODUCTOS, told apart only by this flag.
                            For Each Fila As DataRow In TBProductos.Rows
                                Fila("IDMOTOR") = BE.IDMOTOR
                                Fila("FLAG_LISTA_NEGRA") = "0"
                            Next

                            For Each Fila As DataRow In TBProductos22.Rows
                                Fila("IDMOTOR") = BE.IDMOTOR
                                Fila("FLAG_LISTA_NEGRA") = "0"
                            Next

                            ' These rows go into the same destination as TBProductos. The flag set
                            ' here is the only column value this method uses to set them apart.
                            For Each Fila As DataRow In TBProductosLN.Rows
                                Fila("IDMOTOR") = BE.IDMOTOR
                                Fila("FLAG_LISTA_NEGRA") = "1"
                            Next

                            For Each Fila As DataRow In TBCombo.Rows
                                Fila("IDMOTOR") = BE.IDMOTOR
                            Next

                            For Each Fila As DataRow In TBGrupo.Rows
                                Fila("IDMOTOR") = BE.IDMOTOR
                            Next

                            ' AcceptChanges on the caller's table marks the stamped rows Unchanged
                            ' and drops any rows flagged Deleted. Deleted rows would not be copied
                            ' by WriteToServer in any case.
                            TBParametros.AcceptChanges()
                            ' The bulk copy is built on the open connection and the transaction,
                            ' so its rows commit or roll back with the header batch. This depends
                            ' on SqlDatabase having created a SqlConnection and a matching
                            ' SqlTransaction. No ColumnMappings are set, so source columns map to
                            ' destination columns by position: the DataTable's columns must match
                            ' the table's columns in count and order.
                            Using bk As New SqlBulkCopy(cnx, SqlBulkCopyOptions.Default, oTransaction)
                                ' Rows go to the server in batches of 1000. Because an external
                                ' transaction is supplied, an error in a later batch still rolls
                                ' back the earlier batches.
                                bk.BatchSize = 1000
                                ' BulkCopyTimeout is in seconds. This value effectively removes
                                ' the limit for large tables.
                                bk.BulkCopyTimeout = 999999999
                                bk.DestinationTableName = "PROMOCION_MOTOR_PARAMETROS"
                                bk.WriteToServer(TBParametros)
                            End Using

                            TBParametrosCaracteristicas.AcceptChanges()
                            Using bk As New SqlBulkCopy(cnx, SqlBulkCopyOptions.Default, oTransaction)
                                bk.BatchSize = 1000
                                bk.BulkCopyTimeout = 999999999
                                bk.DestinationTableName = "PROMOCION_MOTOR_PARAMETROS_CARACTERISTICAS"
                                bk.WriteToServer(TBParametrosCaracteristicas)
                            End Using

                            TBSucursales.AcceptChanges()
                            Using bk As New SqlBulkCopy(cnx, SqlBulkCopyOptions.Default, oTransaction)
                                bk.BatchSize = 1000
                                bk.BulkCopyTimeout = 999999999
                                bk.DestinationTableName = "PROMOCION_MOTOR_SUCURSALES"
                                bk.WriteToServer(TBSucursales)
                            End Using

                            TBCategoriasLineas.AcceptChanges()
                            Using bk As New SqlBulkCopy(cnx, SqlBulkCopyOptions.Default, oTransaction)
                                bk.BatchSize = 1000
                                bk.BulkCopyTimeout = 999999999
                                bk.DestinationTableName = "PROMOCION_MOTOR_CATEGORIAS_LINEAS"
                                bk.WriteToServer(TBCategoriasLineas)
                            End Using

                            TBCategoriasLineas2.AcceptChanges()
                            Using bk As New SqlBulkCopy(cnx, SqlBulkCopyOptions.Default, oTransaction)
                                bk.BatchSize = 1000
                                bk.BulkCopyTimeout = 999999999
                                bk.DestinationTableName = "PROMOCION_MOTOR_CATEGORIAS_LINEAS_2"
                                bk.WriteToServer(TBCategoriasLineas2)
                            End Using

                            TBDNI.AcceptChanges()
                            'Ini [20180213] Quitar campos adicionales
                            Dim TablaDNI = TBDNI.Copy
                            ' Positional mapping means extra columns would shift every later
                            ' ordinal. ACTIVO and PERSONA are therefore removed from a copy before
                            ' the insert, so the caller's TBDNI keeps them. IDMOTOR was stamped
                            ' before Copy, so the copy carries it.
                            TablaDNI.Columns.Remove("ACTIVO")
                            TablaDNI.Columns.Remove("PERSONA")
                            TablaDNI.AcceptChanges()
                            'Fin [20180213]
                            Using bk As New SqlBulkCopy(cnx, SqlBulkCopyOptions.Default, oTransaction)
                                bk.BatchSize = 1000
                                bk.BulkCopyTimeout = 999999999
                                bk.DestinationTableName = "PROMOCION_MOTOR_DNI"
                                bk.WriteToServer(TablaDNI)
                            End Using

                            TBConvenio.AcceptChanges()
                            'Ini [20180213] Quitar campos adicionales
                            Dim TablaConvenio = TBConvenio.Copy
                            ' TBConvenio has one extra column, ACTIVO, which is dropped from a
                            ' copy for the same positional-mapping reason.
                            TablaConvenio.Columns.Remove("ACTIVO")
                            TablaConvenio.AcceptChanges()
                            'Fin [20180213]
                            Using bk As New SqlBulkCopy(cnx, SqlBulkCopyOptions.Default, oTransaction)
                                bk.BatchSize = 1000
                                bk.BulkCopyTimeout = 999999999
                                bk.DestinationTableName = "PROMOCION_MOTOR_CONVENIO"
                                bk.WriteToServer(TablaConvenio)
                            End Using

                            TBMarcas.AcceptChanges()
                            Using bk As New SqlBulkCopy(cnx, SqlBulkCopyOptions.Default, oTransaction)
                                bk.BatchSize = 1000
                                bk.BulkCopyTimeout = 999999999
                                bk.DestinationTableName = "PROMOCION_MOTOR_MARCAS"
                                bk.WriteToServer(TBMarcas)
                            End Using

                            TBProductos.AcceptChanges()
                            'Ini [20180213] Quitar campos adicionales
                            Dim TablaProducto = TBProductos.Copy
                            ' TBProductos has three extra columns. Removing ACTIVO, PRODUCTO and
                            ' COLECCION from the copy leaves the remaining columns to line up with
                            ' PROMOCION_MOTOR_PRODUCTOS by position.
                            TablaProducto.Columns.Remove("ACTIVO")
                            TablaProducto.Columns.Remove("PRODUCTO")
                            TablaProducto.Columns.Remove("COLECCION")
                            TablaProducto.AcceptChanges()
                            'Fin [20180213]
                            Using bk As New SqlBulkCopy(cnx, SqlBulkCopyOptions.Default, oTransaction)
                                bk.BatchSize = 1000
                                bk.BulkCopyTimeout = 999999999
                                bk.DestinationTableName = "PROMOCION_MOTOR_PRODUCTOS"
                                bk.WriteToServer(TablaProducto)
                            End Using

                            TBProductos22.AcceptChanges()
                            'Ini [20180213] Quitar campos adicionales
                            Dim TablaProducto2 = TBProductos22.Copy
                            ' TBProductos22 drops only ACTIVO and PRODUCTO before loading
                            ' PROMOCION_MOTOR_PRODUCTOS_2. Any COLECCION column it carries would
                            ' stay in the copy.
                            TablaProducto2.Columns.Remove("ACTIVO")
                            TablaProducto2.Columns.Remove("PRODUCTO")
                            TablaProducto2.AcceptChanges()
                            'Fin [20180213]
                            Using bk As New SqlBulkCopy(cnx, SqlBulkCopyOptions.Default, oTransaction)
                                bk.BatchSize = 1000
                                bk.BulkCopyTimeout = 999999999
                                bk.DestinationTableName = "PROMOCION_MOTOR_PRODUCTOS_2"
                                bk.WriteToServer(TablaProducto2)
                            End Using

                            TBProductosLN.AcceptChanges()
                            'Ini [20180213] Quitar campos adicionales
                            Dim TablaProductoNegra = TBProductosLN.Copy
                            ' TBProductosLN drops the same two columns as TBProductos22. After
                            ' that it must match PROMOCION_MOTOR_PRODUCTOS column for column, as
                            ' TablaProducto does.
                            TablaProductoNegra.Columns.Remove("ACTIVO")
                            TablaProductoNegra.Columns.Remove("PRODUCTO")
                            TablaProductoNegra.AcceptChanges()
                            'Fin [20180213]
                            Using bk As New SqlBulkCopy(cnx, SqlBulkCopyOptions.Default, oTransaction)
                                bk.BatchSize = 1000
                                bk.BulkCopyTimeout = 999999999
                                ' This is a second insert into PROMOCION_MOTOR_PRODUCTOS. The
                                ' table was emptied for IDMOTOR by the header batch, so it now
                                ' holds the rows flagged "0" from TBProductos plus the rows
                                ' flagged "1" from this table.
                                bk.DestinationTableName = "PROMOCION_MOTOR_PRODUCTOS"
                                bk.WriteToServer(TablaProductoNegra)
                            End Using

                            TBCombo.AcceptChanges()
                            'Ini [20180213] Quitar campos adicionales
                            Dim TablaCombo = TBCombo.Copy
                            ' TBCombo loses only ACTIVO before the copy. The caller's table keeps
                            ' all of its columns.
                            TablaCombo.Columns.Remove("ACTIVO")
                            TablaCombo.AcceptChanges()
                            'Fin [20180213]
                            Using bk As New SqlBulkCopy(cnx, SqlBulkCopyOptions.Default, oTransaction)
                                bk.BatchSize = 1000
                                bk.BulkCopyTimeout = 999999999
                                bk.DestinationTableName = "PROMOCION_MOTOR_COMBO"
                                bk.WriteToServer(TablaCombo)
                            End Using

                            TBGrupo.AcceptChanges()
                            'Ini [20180213] Quitar campos adicionales
                            Dim TablaGrupo = TBGrupo.Copy
                            ' TBGrupo is treated like TBCombo: ACTIVO is removed from a copy, and
                            ' the rest must line up with PROMOCION_MOTOR_GRUPO by position.
                            TablaGrupo.Columns.Remove("ACTIVO")
                            TablaGrupo.AcceptChanges()
                            'Fin [20180213]
                            Using bk As New SqlBulkCopy(cnx, SqlBulkCopyOptions.Default, oTransaction)
                                bk.BatchSize = 1000
                                bk.BulkCopyTimeout = 999999999
                                bk.DestinationTableName = "PROMOCION_MOTOR_GRUPO"
                                bk.WriteToServer(TablaGrupo)
                            End Using

                            ' TBFormaPago keeps all of its columns. AcceptChanges is applied only
                            ' to a copy, so the caller's table keeps its row states, though its
                            ' IDMOTOR values were already overwritten.
                            Dim TBFormaPagoAux As DataTable = TBFormaPago.Copy
                            TBFormaPagoAux.AcceptChanges()
                            Using bk As New SqlBulkCopy(cnx, SqlBulkCopyOptions.Default, oTransaction)
                                bk.BatchSize = 1000
                                bk.BulkCopyTimeout = 999999999
                                bk.DestinationTableName = "PROMOCION_MOTOR_FORMA_PAGO"
                                bk.WriteToServer(TBFormaPagoAux)
                            End Using

                            ' Commit is reached only after all 14 bulk copies succeed, making the
                            ' header update, the deletes and the reinserts visible together.
                            oTransaction.Commit()
                            Return True
                        Else
                            ' A zero row count ends the call here. The audit rows written earlier
                            ' in this transaction are undone along with everything else.
                            oTransaction.Rollback()
                            Return False
                        End If

                    End If
                End If

            Catch ex As Exception
                ' Any failure in the audit calls, the batch or any bulk copy lands here, and the
                ' whole transaction is rolled back.
                oTransaction.Rollback()
                ' Callers get a plain Exception holding only the message text. The original
                ' exception type and stack trace are not passed on.
                Throw New Exception(ex.Message)
            End Try
        End Using
    End Function

#End Region


End Class
