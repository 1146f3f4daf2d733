' Reads and writes promotion-engine headers and their detail lists in SQL Server through
' Enterprise Library's SqlDatabase, using the connection string in General.Conexion. The two read
' methods build the same header-plus-type query and append optional date-range filters; the second
' also keeps only headers with an end date. Nuevo writes a new header with its audit record and
' then all of its detail lists on one connection and one transaction. The header's identity value
' is copied into every detail row before those rows are bulk-copied, so the header insert must run
' first.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Partial Public Class MotorPromociones_DAO
    ''' <summary>
    ''' Returns one row per promotion header joined to its promotion type, optionally limited to
    ''' headers that start on or after fechaInicio and end within the day of fechaFin.
    ''' </summary>
    Public Function TraerTodos(ByVal fechaInicio As Date, ByVal fechaFin As Date) As DataTable
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand
        Dim Sql As String

        ' The JOIN is an inner join, so headers whose IDTIPO_PROMOCION has no row in the type
        ' table are left out. NOLOCK reads without shared locks and can return rows from
        ' transactions that have not yet committed. "WHERE 1 = 1" lets each optional filter below
        ' start with AND, whether or not the other filter was added.
        Sql = "SELECT PMC.IDMOTOR" & vbNewLine &
                 ", PMC.DESCRIPCION" & vbNewLine &
                 ", PMC.FECHA_INICIO" & vbNewLine &
                 ", PMC.FECHA_FIN" & vbNewLine &
                 ", LTRIM(PMC.CODIGO_ESTADO) as CODIGO_ESTADO" & vbNewLine &
                 ", PMC.IDAUDITORIA" & vbNewLine &
                 ", PMC.IDTIPO_PROMOCION" & vbNewLine &
                 ", TP.GLOSA + ' ' + TP.TIPO_PROMOCION AS TIPO_PROMOCION" & vbNewLine &
                 " FROM PROMOCION_MOTOR_CABECERA PMC (NOLOCK) " & vbNewLine &
                 " JOIN PROMOCION_MOTOR_TIPO_PROMOCION TP  (NOLOCK) ON PMC.IDTIPO_PROMOCION = TP.IDTIPO_PROMOCION" & vbNewLine &
                 " WHERE 1 = 1"
        ' Date is a value type, so IsNothing is False for it and the real test is the comparison
        ' with Nothing. That comparison skips the filter when the argument is the default Date.
        If IsNothing(fechaInicio) = False AndAlso fechaInicio <> Nothing Then
            Sql += vbNewLine & " AND PMC.FECHA_INICIO >= '" & Definiciones.MiFecha(fechaInicio) & "'"
        End If
        ' The end bound is exclusive and set to midnight of the next day, so the whole day of
        ' fechaFin is included. For example, day D at 14:00 becomes D+1 at 00:00, and a header
        ' ending at D 23:59 still matches.
        If IsNothing(fechaFin) = False AndAlso fechaFin <> Nothing Then
            Sql += vbNewLine & " AND PMC.FECHA_FIN < '" & Definiciones.MiFecha(fechaFin.Date.AddDays(1)) & "'"
        End If

        ' The dates are written into the SQL text as literals formatted by Definiciones.MiFecha,
        ' so the database must read that format as a date. The query has no parameters.
        dbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbCommand.CommandTimeout = 100000000
            ' ExecuteDataSet returns a DataSet with a single result set, and only its first table
            ' is returned.
            Return db.ExecuteDataSet(dbCommand).Tables(0)

        Catch ex As Exception
            ' Any failure reaches the caller as a plain Exception carrying only the original
            ' message, not the original exception type.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Same query and date filters as TraerTodos, with a fixed condition that drops headers whose
    ''' FECHA_FIN is NULL.
    ''' </summary>
    Public Function TraerTodosQueTienenFechaFin(ByVal fechaInicio As Date, ByVal fechaFin As Date) As DataTable
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand
        Dim Sql As String

        Sql = "SELECT PMC.IDMOTOR" & vbNewLine &
              ", PMC.DESCRIPCION" & vbNewLine &
              ", PMC.FECHA_INICIO" & vbNewLine &
              ", PMC.FECHA_FIN" & vbNewLine &
              ", LTRIM(PMC.CODIGO_ESTADO) as CODIGO_ESTADO" & vbNewLine &
              ", PMC.IDAUDITORIA" & vbNewLine &
              ", PMC.IDTIPO_PROMOCION" & vbNewLine &
              ", TP.GLOSA + ' ' + TP.TIPO_PROMOCION AS TIPO_PROMOCION" & vbNewLine &
              " FROM PROMOCION_MOTOR_CABECERA PMC (NOLOCK) " & vbNewLine &
              " JOIN PROMOCION_MOTOR_TIPO_PROMOCION TP  (NOLOCK) ON PMC.IDTIPO_PROMOCION = TP.IDTIPO_PROMOCION" & vbNewLine &
              " WHERE 1 = 1 AND  PMC.FECHA_FIN IS NOT NULL "
        ' As in TraerTodos, only the default Date value skips this filter, because a Date is never
        ' Nothing.
        If IsNothing(fechaInicio) = False AndAlso fechaInicio <> Nothing Then
            Sql += vbNewLine & " AND PMC.FECHA_INICIO >= '" & Definiciones.MiFecha(fechaInicio) & "'"
        End If
        If IsNothing(fechaFin) = False AndAlso fechaFin <> Nothing Then
            ' The exclusive next-midnight bound includes every time on the day of fechaFin.
            Sql += vbNewLine & " AND PMC.FECHA_FIN < '" & Definiciones.MiFecha(fechaFin.Date.AddDays(1)) & "'"
        End If

        dbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Inserts one promotion header and then bulk-copies every detail DataTable into its own table,
    ''' all in a single transaction. Returns True only after a commit and False when the inserted
    ''' header id is not positive. Every table argument must be non-null and must have an IDMOTOR
    ''' column. Some tables must also have the columns that are removed or set below. Otherwise an
    ''' exception is raised inside the transaction, which is then rolled back.
    ''' </summary>
    Public Function Nuevo(ByVal BE As MotorPromociones_BE,
                              ByVal TBParametros As DataTable,
                              ByVal TBParametrosCaracteristicas As DataTable,
                              ByVal TBSucursales As DataTable,
                              ByVal TBCategoriasLineas As DataTable,
                              ByVal TBDNI As DataTable,
                              ByVal TBConvenio As DataTable,
                              ByVal TBMarcas As DataTable,
                              ByVal TBProductos As DataTable,
                              ByVal TBProductosLN As DataTable,
                              ByVal TBCombo As DataTable,
                              ByVal TBGrupo As DataTable,
                              ByVal TBCategoriasLineas2 As DataTable,
                              ByVal TBProductos22 As DataTable,
                              ByVal TBFormaPago As DataTable) As Boolean

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand
        Dim Sql As String = ""
        Dim res As Boolean
        ' One connection is opened explicitly so the audit calls, the header insert and every
        ' SqlBulkCopy can share the same DbTransaction.
        Dim cn As DbConnection = db.CreateConnection

        Try
            cn.Open()
            Dim tx As DbTransaction = cn.BeginTransaction()
            Try
                ' IDAUDITORIA is cleared first, so every call creates a new audit record through
                ' Auditoria_DAO.Nuevo inside the transaction. The caller's BE object keeps that
                ' new id afterwards.
                BE.IDAUDITORIA = 0
                If BE.IDAUDITORIA = 0 Then
                    BE.IDAUDITORIA = Auditoria_DAO.Nuevo("PROMOCION_MOTOR_CABECERA", tx)
                End If
                If BE.IDAUDITORIA > 0 Then
                    If Auditoria_DAO.Nuevo_Movimientos(BE.IDAUDITORIA, 1, "", tx) Then


                        ' The descriptive text and the status code go in as parameters. The dates,
                        ' the type id and the audit id are concatenated into the SQL text.
                        ' SCOPE_IDENTITY() in the same batch returns the identity generated by
                        ' this INSERT.
                        Sql = "INSERT INTO PROMOCION_MOTOR_CABECERA" & vbNewLine &
                              " (DESCRIPCION, FECHA_INICIO, FECHA_FIN, IDTIPO_PROMOCION, CODIGO_ESTADO, IDAUDITORIA)" & vbNewLine &
                              " VALUES (@DESCRIPCION" & vbNewLine &
                              " , " & IIf(BE.FECHA_INICIO = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.FECHA_INICIO) & "'") & vbNewLine &
                              " , " & IIf(BE.FECHA_FIN = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.FECHA_FIN).Replace("00:00", "23:59:59") & "'") & vbNewLine &
                              " , " & BE.IDTIPO_PROMOCION & vbNewLine &
                              " , @CODIGO_ESTADO" & vbNewLine &
                              " , " & BE.IDAUDITORIA & ");" & vbNewLine &
                              " SELECT SCOPE_IDENTITY();"
                        dbCommand = db.GetSqlStringCommand(Sql)
                        db.AddInParameter(dbCommand, "@DESCRIPCION", DbType.String, If(BE.DESCRIPCION, ""))
                        ' Concatenating with "" turns a Nothing status code into an empty string,
                        ' as If() does for DESCRIPCION above.
                        db.AddInParameter(dbCommand, "@CODIGO_ESTADO", DbType.String, "" & BE.CODIGO_ESTADO)
                        dbCommand.CommandTimeout = 100000000
                        Dim MaxIdMotor As Integer
                        ' ExecuteScalar returns the identity as an Object, and assigning it to an
                        ' Integer converts it implicitly.
                        MaxIdMotor = db.ExecuteScalar(dbCommand, tx)
                        ' Every detail row must carry the new header's id before the bulk copies
                        ' run, because the rows reference the header through IDMOTOR.
                        If MaxIdMotor > 0 Then

                            For Each row As DataRow In TBParametros.Rows
                                row("IDMOTOR") = MaxIdMotor
                            Next

                            For Each row As DataRow In TBParametrosCaracteristicas.Rows
                                row("IDMOTOR") = MaxIdMotor
                            Next
                            For Each row As DataRow In TBSucursales.Rows
                                row("IDMOTOR") = MaxIdMotor
                            Next

                            For Each row As DataRow In TBCategoriasLineas.Rows
                                row("IDMOTOR") = MaxIdMotor
                            Next

                            For Each row As DataRow In TBCategoriasLineas2.Rows
                                row("IDMOTOR") = MaxIdMotor
                            Next

                            For Each row As DataRow In TBDNI.Rows
                                row("IDMOTOR") = MaxIdMotor
                            Next

                            For Each row As DataRow In TBConvenio.Rows
                                row("IDMOTOR") = MaxIdMotor
                            Next

                            For Each row As DataRow In TBMarcas.Rows
                                row("IDMOTOR") = MaxIdMotor
                            Next

                            ' TBProductos and TBProductosLN are both written to
                            ' PROMOCION_MOTOR_PRODUCTOS, and FLAG_LISTA_NEGRA is what tells them
                            ' apart. Regular products get "0" here, TBProductosLN rows get "1"
                            ' below, and TBProductos22 rows also get "0".
                            For Each row As DataRow In TBProductos.Rows
                                row("IDMOTOR") = MaxIdMotor
                                row("FLAG_LISTA_NEGRA") = "0"
                            Next

                            For Each row As DataRow In TBProductos22.Rows
                                row("IDMOTOR") = MaxIdMotor
                                row("FLAG_LISTA_NEGRA") = "0"
                            Next

                            For Each row As DataRow In TBProductosLN.Rows
                                row("IDMOTOR") = MaxIdMotor
                                row("FLAG_LISTA_NEGRA") = "1"
                            Next
                            For Each row As DataRow In TBCombo.Rows
                                row("IDMOTOR") = MaxIdMotor
                            Next

                            For Each row As DataRow In TBGrupo.Rows
                                row("IDMOTOR") = MaxIdMotor
                            Next

                            For Each row As DataRow In TBFormaPago.Rows
                                row("IDMOTOR") = MaxIdMotor
                            Next


                            ' AcceptChanges removes rows marked as deleted and sets the rest to
                            ' Unchanged, so deleted rows are not copied. It acts on the caller's
                            ' own table.
                            TBParametros.AcceptChanges()
                            ' SqlBulkCopy is given the same connection and transaction, so its
                            ' rows are committed or rolled back together with the header. With no
                            ' ColumnMappings, source columns map to destination columns by
                            ' position, so column count and order must match the table.
                            Using bulkCopy As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tx)
                                bulkCopy.BatchSize = 1000
                                bulkCopy.BulkCopyTimeout = 999999999
                                bulkCopy.DestinationTableName = "PROMOCION_MOTOR_PARAMETROS"
                                bulkCopy.WriteToServer(TBParametros)
                            End Using


                            TBParametrosCaracteristicas.AcceptChanges()
                            Using bulkCopy As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tx)
                                bulkCopy.BatchSize = 1000
                                bulkCopy.BulkCopyTimeout = 999999999
                                bulkCopy.DestinationTableName = "PROMOCION_MOTOR_PARAMETROS_CARACTERISTICAS"
                                bulkCopy.WriteToServer(TBParametrosCaracteristicas)
                            End Using

                            TBSucursales.AcceptChanges()
                            Using bulkCopy As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tx)
                                bulkCopy.BatchSize = 1000
                                bulkCopy.BulkCopyTimeout = 999999999
                                bulkCopy.DestinationTableName = "PROMOCION_MOTOR_SUCURSALES"
                                bulkCopy.WriteToServer(TBSucursales)
                            End Using

                            TBCategoriasLineas.AcceptChanges()
                            Using bulkCopy As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tx)
                                bulkCopy.BatchSize = 1000
                                bulkCopy.BulkCopyTimeout = 999999999
                                bulkCopy.DestinationTableName = "PROMOCION_MOTOR_CATEGORIAS_LINEAS"
                                bulkCopy.WriteToServer(TBCategoriasLineas)
                            End Using


                            TBCategoriasLineas2.AcceptChanges()
                            Using bulkCopy As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tx)
                                bulkCopy.BatchSize = 1000
                                bulkCopy.BulkCopyTimeout = 999999999
                                bulkCopy.DestinationTableName = "PROMOCION_MOTOR_CATEGORIAS_LINEAS_2"
                                bulkCopy.WriteToServer(TBCategoriasLineas2)
                            End Using

                            ' The DNI table is copied so the display columns ACTIVO and PERSONA
                            ' can be removed without changing the caller's table. The remaining
                            ' columns then line up by position with PROMOCION_MOTOR_DNI. If either
                            ' column is missing, Columns.Remove throws.
                            TBDNI.AcceptChanges()
                            Dim dt_dni As DataTable
                            dt_dni = TBDNI.Copy
                            dt_dni.Columns.Remove("ACTIVO")
                            dt_dni.Columns.Remove("PERSONA")
                            dt_dni.AcceptChanges()
                            Using bulkCopy As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tx)
                                bulkCopy.BatchSize = 1000
                                bulkCopy.BulkCopyTimeout = 999999999
                                bulkCopy.DestinationTableName = "PROMOCION_MOTOR_DNI"
                                bulkCopy.WriteToServer(dt_dni)
                            End Using


                            ' ACTIVO is dropped from a copy of the convenio table so that its
                            ' columns match PROMOCION_MOTOR_CONVENIO by position.
                            TBConvenio.AcceptChanges()
                            Dim dt_COnvenio As DataTable
                            dt_COnvenio = TBConvenio.Copy
                            dt_COnvenio.Columns.Remove("ACTIVO")
                            dt_COnvenio.AcceptChanges()
                            Using bulkCopy As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tx)
                                bulkCopy.BatchSize = 1000
                                bulkCopy.BulkCopyTimeout = 999999999
                                bulkCopy.DestinationTableName = "PROMOCION_MOTOR_CONVENIO"
                                bulkCopy.WriteToServer(dt_COnvenio)
                            End Using

                            TBMarcas.AcceptChanges()
                            Using bulkCopy As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tx)
                                bulkCopy.BatchSize = 1000
                                bulkCopy.BulkCopyTimeout = 999999999
                                bulkCopy.DestinationTableName = "PROMOCION_MOTOR_MARCAS"
                                bulkCopy.WriteToServer(TBMarcas)
                            End Using


                            ' ACTIVO, PRODUCTO and COLECCION are removed from a copy of the
                            ' products table before the copy goes into PROMOCION_MOTOR_PRODUCTOS,
                            ' so TBProductos must contain all three columns.
                            TBProductos.AcceptChanges()
                            Dim Dt_Prod As DataTable
                            Dt_Prod = TBProductos.Copy
                            Dt_Prod.Columns.Remove("ACTIVO")
                            Dt_Prod.Columns.Remove("PRODUCTO")
                            Dt_Prod.Columns.Remove("COLECCION")
                            Dt_Prod.AcceptChanges()
                            Using bulkCopy As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tx)
                                bulkCopy.BatchSize = 1000
                                bulkCopy.BulkCopyTimeout = 999999999
                                bulkCopy.DestinationTableName = "PROMOCION_MOTOR_PRODUCTOS"
                                bulkCopy.WriteToServer(Dt_Prod)
                            End Using


                            ' TBProductos22 loses only ACTIVO and PRODUCTO, and its rows go to the
                            ' separate PROMOCION_MOTOR_PRODUCTOS_2 table.
                            TBProductos22.AcceptChanges()
                            Dim Dt_Prod_22 As DataTable
                            Dt_Prod_22 = TBProductos22.Copy
                            Dt_Prod_22.Columns.Remove("ACTIVO")
                            Dt_Prod_22.Columns.Remove("PRODUCTO")
                            Dt_Prod_22.AcceptChanges()
                            Using bulkCopy As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tx)
                                bulkCopy.BatchSize = 1000
                                bulkCopy.BulkCopyTimeout = 999999999
                                bulkCopy.DestinationTableName = "PROMOCION_MOTOR_PRODUCTOS_2"
                                bulkCopy.WriteToServer(Dt_Prod_22)
                            End Using

                            ' These rows go to the same table as TBProductos, with
                            ' FLAG_LISTA_NEGRA set to "1". Only ACTIVO and PRODUCTO are removed,
                            ' so the remaining columns must still line up with that table by
                            ' position.
                            TBProductosLN.AcceptChanges()
                            Dim Dt_ProdLN As DataTable
                            Dt_ProdLN = TBProductosLN.Copy
                            Dt_ProdLN.Columns.Remove("ACTIVO")
                            Dt_ProdLN.Columns.Remove("PRODUCTO")
                            Dt_ProdLN.AcceptChanges()
                            Using bulkCopy As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tx)
                                bulkCopy.BatchSize = 1000
                                bulkCopy.BulkCopyTimeout = 999999999
                                bulkCopy.DestinationTableName = "PROMOCION_MOTOR_PRODUCTOS"
                                bulkCopy.WriteToServer(Dt_ProdLN)
                            End Using

                            ' Here AcceptChanges is called only on the copy, so the caller's
                            ' TBFormaPago keeps its row states. No columns are removed, so the
                            ' table must already match PROMOCION_MOTOR_FORMA_PAGO column for
                            ' column.
                            Dim dt_Forma_pago As DataTable
                            dt_Forma_pago = TBFormaPago.Copy
                            dt_Forma_pago.AcceptChanges()
                            Using bulkCopy As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tx)
                                bulkCopy.BatchSize = 1000
                                bulkCopy.BulkCopyTimeout = 999999999
                                bulkCopy.DestinationTableName = "PROMOCION_MOTOR_FORMA_PAGO"
                                bulkCopy.WriteToServer(dt_Forma_pago)
                            End Using

                            ' ACTIVO is dropped from copies of the combo and group tables, as with
                            ' convenio, before they go to their destination tables.
                            TBCombo.AcceptChanges()
                            Dim dt_Combo As DataTable
                            dt_Combo = TBCombo.Copy
                            dt_Combo.Columns.Remove("ACTIVO")
                            dt_Combo.AcceptChanges()
                            Using bulkCopy As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tx)
                                bulkCopy.BatchSize = 1000
                                bulkCopy.BulkCopyTimeout = 999999999
                                bulkCopy.DestinationTableName = "PROMOCION_MOTOR_COMBO"
                                bulkCopy.WriteToServer(dt_Combo)
                            End Using

                            TBGrupo.AcceptChanges()
                            Dim dt_Grupo As DataTable
                            dt_Grupo = TBGrupo.Copy
                            dt_Grupo.Columns.Remove("ACTIVO")
                            dt_Grupo.AcceptChanges()
                            Using bulkCopy As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tx)
                                bulkCopy.BatchSize = 1000
                                bulkCopy.BulkCopyTimeout = 999999999
                                bulkCopy.DestinationTableName = "PROMOCION_MOTOR_GRUPO"
                                bulkCopy.WriteToServer(dt_Grupo)
                            End Using

                            ' The commit is reached only after the header insert and every bulk
                            ' copy succeed. Any earlier exception goes to the Catch below and
                            ' rolls the whole operation back.
                            tx.Commit()
                            res = True
                        Else
                            ' A non-positive identity means no usable header id, so nothing is
                            ' written and the method returns False.
                            res = False
                            tx.Rollback()
                        End If
                    End If
                End If


            Catch ex As Exception
                ' The rollback undoes the audit records, the header and any detail rows already
                ' copied. The rethrown Exception keeps only the message.
                tx.Rollback()
                Throw New Exception(ex.Message)
            End Try

        Finally
            ' The connection is disposed on every path, including after a rethrow.
            If cn IsNot Nothing Then cn.Dispose()

        End Try
        ' res stays False unless the commit branch was reached, so an audit failure also returns
        ' False.
        Return res
    End Function
End Class
