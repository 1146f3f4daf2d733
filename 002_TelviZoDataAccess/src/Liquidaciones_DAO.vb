' Reads and writes two families of records: promotion settlements (promocion_liquidaciones with
' their product and branch child tables) and settlements built from sales documents
' (LIQUIDACION_CABECERA with LIQUIDACION_DETALLE). Every write opens one connection and one
' transaction. Inside it, the code records audit entries through Auditoria_DAO where used, takes a
' new header id as the locked maximum plus one, writes the header, stamps that id on every row of
' the caller's child DataTables, and bulk-copies them with SqlBulkCopy on the same connection and
' transaction. Nothing is committed until every step has succeeded. Reads build SQL text and
' return the first table of ExecuteDataSet. Every method rethrows failures as a plain Exception
' that carries only the original message.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data

''' <summary>
''' Holds no fields, so calls share no state. Each method builds its own SqlDatabase from
''' General.Conexion, and the write methods open and dispose their own connection.
''' </summary>
Public Class Liquidaciones_DAO
    ''' <summary>
    ''' Returns True only after the commit. It returns False when the header insert does not affect
    ''' exactly one row, and also when an audit step does not succeed, in which case no header or
    ''' child rows are written.
    ''' </summary>
    Function nuevo(BE As Liquidaciones_BE, TBDetalle As DataTable, TBSucursal As DataTable) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim Sql As String = ""
        Dim cmd As DbCommand
        Dim res As Integer
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()
                Try
                    ' Forcing the audit id to 0 makes the next check always create a fresh audit
                    ' record, whatever id the caller's entity held.
                    BE.idauditoria = 0
                    If BE.idauditoria = 0 Then
                        ' The audit record is created inside tr, so a later rollback also discards
                        ' it.
                        BE.idauditoria = Auditoria_DAO.Nuevo("promocion_liquidaciones", tr)
                    End If
                    If BE.idauditoria > 0 Then
                        ' Only when the audit movement is recorded do the header and child writes
                        ' run.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, Type_Accion.Nuevo, , tr) Then
                            ' The next id is the current maximum plus one, and an empty table
                            ' gives 1. This read runs inside tr and holds its lock until commit.
                            Sql = "SELECT isnull(max(idliquidacion),0)+1 FROM promocion_liquidaciones WITH (UPDLOCK, HOLDLOCK) "
                            cmd = db.GetSqlStringCommand(Sql)
                            cmd.CommandTimeout = 100000000
                            ' ExecuteScalar returns an Object that is converted to Integer. For
                            ' example, an existing maximum of 41 gives res = 42.
                            res = db.ExecuteScalar(cmd, tr)
                            cmd.Dispose()

                            ' res, the audit id and the MiFecha texts are placed into the SQL as
                            ' quoted literals, which SQL Server converts to the column types. The
                            ' three text fields go in as parameters, with Nothing sent as an empty
                            ' string.
                            Sql = "insert into promocion_liquidaciones (idliquidacion,descripcion,abreviado,fecha_inicio,codigo_estado,idauditoria, fecha_fin)" & _
                            " values( '" & res & "', @descripcion, @abreviado, '" & MiFecha(BE.fecha_inicio) & "', @codigo_estado,'" & BE.idauditoria & "','" & MiFecha(BE.fecha_fin) & "');"

                            cmd = db.GetSqlStringCommand(Sql)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.Add(New SqlParameter("@descripcion", If(BE.descripcion, "")))
                            cmd.Parameters.Add(New SqlParameter("@abreviado", If(BE.abreviado, "")))
                            cmd.Parameters.Add(New SqlParameter("@codigo_estado", If(BE.codigo_estado, "")))
                            ' Child rows are written only when the header insert reports exactly
                            ' one affected row.
                            If db.ExecuteNonQuery(cmd, tr) = 1 Then
                                ' The caller's own DataTable is modified here: every row gets the
                                ' new header id.
                                For Each fila As DataRow In TBDetalle.Rows
                                    fila.Item("idliquidacion") = res
                                Next
                                ' AcceptChanges commits pending edits, so rows marked as deleted
                                ' are dropped from the table before the copy.
                                TBDetalle.AcceptChanges()
                                ' A copy is taken so that removing columns leaves the caller's
                                ' table intact. Remove throws if producto or ACTIVO is absent, so
                                ' the caller's table must have both columns.
                                Dim TBtemp = TBDetalle.Copy
                                TBtemp.Columns.Remove("producto")
                                TBtemp.Columns.Remove("ACTIVO")
                                TBtemp.AcceptChanges()

                                ' No ColumnMappings are set, so SqlBulkCopy maps columns by
                                ' position. The columns left in TBtemp must line up in order with
                                ' promocion_liquidaciones_detalle. Passing tr makes the copy
                                ' commit or roll back together with the header.
                                Using bulkInsert As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tr)
                                    ' Rows go to the server 1000 per batch. Because of the outer
                                    ' transaction, a failure in any batch is undone with all the
                                    ' others.
                                    bulkInsert.BatchSize = 1000
                                    bulkInsert.BulkCopyTimeout = 999999999
                                    bulkInsert.DestinationTableName = "promocion_liquidaciones_detalle"
                                    bulkInsert.WriteToServer(TBtemp)
                                End Using

                                ' The branch table is copied without removing any column, so all
                                ' of its columns must match PROMOCION_LIQUIDACIONES_SUCURSAL by
                                ' position.
                                For Each fila As DataRow In TBSucursal.Rows
                                    fila.Item("idliquidacion") = res
                                Next
                                TBSucursal.AcceptChanges()

                                Using bulkInsert As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tr)
                                    bulkInsert.BatchSize = 1000
                                    bulkInsert.BulkCopyTimeout = 999999999
                                    bulkInsert.DestinationTableName = "PROMOCION_LIQUIDACIONES_SUCURSAL"
                                    bulkInsert.WriteToServer(TBSucursal)
                                End Using

                                ' The commit comes only after both bulk copies, so a header is
                                ' never left without its children.
                                tr.Commit()
                                Return True
                            Else
                                nuevo = False
                                tr.Rollback()
                            End If
                        End If
                    End If
                Catch ex As Exception
                    nuevo = False
                    tr.Rollback()
                    ' The transaction is rolled back first. The error is then rethrown as a new
                    ' Exception holding only the message, so its original type and stack trace are
                    ' lost.
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' This outer handler also wraps failures from creating or opening the connection,
            ' before any transaction exists.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Replaces one promotion settlement in full. The header is updated, all its detail and branch
    ''' rows are deleted, and both child tables are then bulk-inserted again, all under one
    ''' transaction.
    ''' </summary>
    Function actualizar(BE As Liquidaciones_BE, TBDetalle As DataTable, TBSucursal As DataTable) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim Sql As String = ""
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()
                Try
                    ' Unlike nuevo, a nonzero audit id from the caller is reused here, and a new
                    ' audit record is created only when it is 0.
                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("promocion_liquidaciones", tr)
                    End If
                    If BE.idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, Type_Accion.Modificacion, , tr) Then
                          ' One command runs the UPDATE and both DELETEs in a batch. The dates
                          ' keep only the first 8 characters of the MiFecha text, and the header
                          ' id is written into the SQL as a quoted literal.
                          Sql = "UPDATE promocion_liquidaciones SET  " & _
                            "descripcion=@descripcion," & _
                            "abreviado=@abreviado," & _
                            "fecha_inicio='" & Left(MiFecha(BE.fecha_inicio), 8) & "'," & _
                            "codigo_estado=@codigo_estado," & _
                            "idauditoria='" & BE.idauditoria & "', " & _
                            "fecha_fin='" & Left(MiFecha(BE.fecha_fin), 8) & "' " & _
                            "WHERE idliquidacion='" & BE.idliquidacion & "';" & _
                            "delete from promocion_liquidaciones_detalle where idliquidacion='" & BE.idliquidacion & "';" & _
                            "delete from PROMOCION_LIQUIDACIONES_SUCURSAL  where idliquidacion='" & BE.idliquidacion & "' "
                            cmd = db.GetSqlStringCommand(Sql)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.Add(New SqlParameter("@descripcion", If(BE.descripcion, "")))
                            cmd.Parameters.Add(New SqlParameter("@abreviado", If(BE.abreviado, "")))
                            cmd.Parameters.Add(New SqlParameter("@codigo_estado", If(BE.codigo_estado, "")))
                            ' The affected count covers the whole batch, so any row touched by the
                            ' update or by either delete lets the re-insert go ahead.
                            If db.ExecuteNonQuery(cmd, tr) >= 1 Then
                                ' Existing child rows were removed by the batch, so stamping
                                ' BE.idliquidacion and copying again gives a complete replacement,
                                ' not a merge.
                                For Each fila As DataRow In TBDetalle.Rows
                                    fila.Item("idliquidacion") = BE.idliquidacion
                                Next
                                TBDetalle.AcceptChanges()
                                ' The same column removals and positional mapping rules as in
                                ' nuevo apply here.
                                Dim TBtemp = TBDetalle.Copy
                                TBtemp.Columns.Remove("producto")
                                TBtemp.Columns.Remove("ACTIVO")
                                TBtemp.AcceptChanges()

                                Using bulkInsert As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tr)
                                    bulkInsert.BatchSize = 1000
                                    bulkInsert.BulkCopyTimeout = 999999999
                                    bulkInsert.DestinationTableName = "promocion_liquidaciones_detalle"
                                    bulkInsert.WriteToServer(TBtemp)
                                End Using

                                For Each fila As DataRow In TBSucursal.Rows
                                    fila.Item("idliquidacion") = BE.idliquidacion
                                Next
                                TBSucursal.AcceptChanges()

                                Using bulkInsert As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tr)
                                    bulkInsert.BatchSize = 1000
                                    bulkInsert.BulkCopyTimeout = 999999999
                                    bulkInsert.DestinationTableName = "PROMOCION_LIQUIDACIONES_SUCURSAL"
                                    bulkInsert.WriteToServer(TBSucursal)
                                End Using


                                ' The deletes and the re-inserts become visible together only at
                                ' this commit.
                                tr.Commit()
                                Return True
                            Else
                                ' When nothing was affected, the rollback also undoes the audit
                                ' movement recorded earlier in tr.
                                tr.Rollback()
                                Return False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    tr.Rollback()
                    actualizar = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a header row by id through a typed Int parameter. It commits only when exactly one
    ''' row was removed, and rolls back and returns False when none matched.
    ''' </summary>
    Function eliminar(id As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim Sql As String
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()
                Try
                    Sql = "DELETE FROM promocion_liquidaciones WHERE idliquidacion=@1"
                    cmd = db.GetSqlStringCommand(Sql)
                    cmd.CommandTimeout = 100000000

                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))

                    cmd.Parameters("@1").Value = id

                    If db.ExecuteNonQuery(cmd, tr) = 1 Then

                        tr.Commit()
                        Return True
                    Else
                        tr.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sets codigo_estado to '02' and stores the audit id on a promotion settlement header. It
    ''' returns True only after a commit where at least one row was updated, and any other path ends
    ''' in False.
    ''' </summary>
    Function Anula(Id As Integer, IdAuditoria As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim Sql As String
        Dim TB As New DataTable
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()
                Try
                    ' A caller passing 0 gets a new audit record, and a nonzero value is reused as
                    ' given.
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("promocion_liquidaciones", tr)
                    End If
                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, Type_Accion.Anulacion, , tr) Then
                            ' Id and IdAuditoria are Integers placed into the SQL as quoted
                            ' literals.
                            Sql = "UPDATE promocion_liquidaciones SET idauditoria='" & IdAuditoria & "',codigo_estado='02' WHERE idliquidacion='" & Id & "'"
                            cmd = db.GetSqlStringCommand(Sql)
                            cmd.CommandTimeout = 100000000

                            If db.ExecuteNonQuery(cmd, tr) >= 1 Then
                                tr.Commit()
                                Return True
                            End If
                        End If
                    End If
                    Return False
                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' This overload works on LIQUIDACION_CABECERA instead, setting estado to '05' with no audit
    ''' step. It returns True only when exactly one row matched.
    ''' </summary>
    Function Anula(Id As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim Sql As String
        Dim TB As New DataTable
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()
                Try
                    Sql = "UPDATE LIQUIDACION_CABECERA SET estado='05'" & _
                        " WHERE idliquidacion='" & Id & "'"
                    cmd = db.GetSqlStringCommand(Sql)
                    cmd.CommandTimeout = 100000000

                    If db.ExecuteNonQuery(cmd, tr) = 1 Then
                        tr.Commit()
                        Return True
                    Else
                        Return False
                    End If
                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Filters by a typed Int parameter and returns an entity filled by Util.llenaEntidad from the
    ''' result table.
    ''' </summary>
    Public Function traerPorID(ByVal id As Integer) As Liquidaciones_BE
        Dim BE As New Liquidaciones_BE
        Dim Sql As String = "select idliquidacion,descripcion,abreviado,fecha_inicio, fecha_fin, codigo_estado from promocion_liquidaciones  where idliquidacion=@1"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(Sql)
        Dim TB As New DataTable

        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = id

            TB = db.ExecuteDataSet(cmd).Tables(0)
            BE = Util.llenaEntidad(BE, TB)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return BE
    End Function

    ''' <summary>
    ''' Returns every header row of promocion_liquidaciones, with no WHERE clause.
    ''' </summary>
    Public Function traerTodos(desde As Date, hasta As Date) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim Sql As String = "SELECT idliquidacion,descripcion,abreviado,fecha_inicio,fecha_fin, codigo_estado FROM promocion_liquidaciones"
        Dim cmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The LEFT JOIN keeps detail rows whose product code has no match in productos, with producto
    ''' returned as NULL. The integer id is appended directly to the SQL text.
    ''' </summary>
    Function traerDetalle(idliquidacion As Integer) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim Sql As String = "SELECT idliquidacion,secuencia,a.codigo_producto,precio,porc_descuento,producto FROM promocion_liquidaciones_detalle a left join productos b on a.codigo_producto = b.codigo_producto where idliquidacion = " & idliquidacion
        Dim cmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns only the id pairs that link a promotion settlement to its branches.
    ''' </summary>
    Function traerSucursales(idliquidacion As Integer) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim Sql As String = "SELECT IDLIQUIDACION,IDSUCURSAL FROM PROMOCION_LIQUIDACIONES_SUCURSAL WHERE IDLIQUIDACION = " & idliquidacion
        Dim cmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the product lines of promotions in state '01' whose date window contains the
    ''' server's current time. Because the test on idsucursal sits in the WHERE clause, a promotion
    ''' with no branch row drops out. In effect, only promotions linked to this branch are returned.
    ''' NOLOCK lets the read see uncommitted rows, and a NULL abreviado comes back as an empty
    ''' string.
    ''' </summary>
    Function traerLiquidacionesAbiertasPorMarca(idsucursal As Integer) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim Sql As String = "select a.idliquidacion,codigo_producto,precio,porc_descuento,c.idsucursal, abreviado=isnull(abreviado,'') from promocion_liquidaciones a with (nolock) left join promocion_liquidaciones_detalle b with (nolock) on a.idliquidacion = b.idliquidacion " & _
            "left join promocion_liquidaciones_sucursal c with (nolock) on a.idliquidacion=c.idliquidacion where GETDATE()>=a.fecha_inicio and GETDATE()<=a.fecha_fin and a.codigo_estado='01' and idsucursal = '" & idsucursal & "'"
        Dim cmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    Function traerDatosParaLiquidar(FechaInicio As String, FechaFin As String, idempresa As Integer, idproveedor As Integer, idtipo_consignacion As Integer) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        ' Document codes '067', '068' and '069' get the prefixes shown, and other codes use
        ' ABREVIADO. The serial is padded to 3 digits and the number to 6, so serial 1 and number
        ' 245 give 'F 001-000245'. Only CANTIDAD is negated for codes '003', '026' and '069',
        ' while the money columns use the raw b.CANTIDAD. The date parameters are strings, so
        ' style 23 has no effect on them and FECHAINICIO/FECHAFIN hold the first 10 characters of
        ' the text passed in.
        Dim Sql As String = "select '' as IDLIQUIDACION ,CONVERT(CHAR(10), @fechainicio, 23) AS FECHAINICIO, CONVERT(CHAR(10), @fechafin, 23) AS FECHAFIN ,CONVERT(CHAR(10), a.FECHA_DOCUMENTO, 23) as FECHA,D.IDEMPRESA,D.IDSUCURSAL,d.SUCURSAL, " & _
            "(case e.CODIGO_DOCUMENTO when '067' then 'F' when '068' then 'B' when '069' then 'NCE'else  e.ABREVIADO end ) +' '+right('000' + CONVERT(VARCHAR,a.NUMERO_SERIE),3) +'-'+ right('000000' + CONVERT(VARCHAR,a.NUMERO_DOCUMENTO),6) as DOCUMENTO," & vbTab & " b.CODIGO_PRODUCTO, c.PRODUCTO,  CASE WHEN E.CODIGO_DOCUMENTO IN ( '003', '026', '069' ) THEN ( CONVERT(numeric,b.CANTIDAD)) *-1 ELSE CONVERT(numeric,b.CANTIDAD) END as CANTIDAD, CONVERT(DECIMAL(11,2),b.PRECIO_UNITARIO) as PVP, CONVERT(DECIMAL(11,2),(b.PRECIO_UNITARIO*B.CANTIDAD) " & _
            "-(((b.PRECIO_UNITARIO*B.CANTIDAD)*(1-(b.PORC_DESCUENTO/100)))*(1-(a.PORC_DESCUENTO/100)))) as DESCUENTO, CONVERT(DECIMAL(11,2),((b.PRECIO_UNITARIO*B.CANTIDAD)  " & _
            "-((b.PRECIO_UNITARIO*B.CANTIDAD) -(((b.PRECIO_UNITARIO*B.CANTIDAD)*(1-(b.PORC_DESCUENTO/100)))*(1-(a.PORC_DESCUENTO/100)))))/1.18) as SUB_TOTAL, " & _
            "CONVERT(DECIMAL(11,2),(((b.PRECIO_UNITARIO*B.CANTIDAD)  -((b.PRECIO_UNITARIO*B.CANTIDAD) -(((b.PRECIO_UNITARIO*B.CANTIDAD)*(1-(b.PORC_DESCUENTO/100)))*(1-(a.PORC_DESCUENTO/100)))))/1.18)*0.18) as IGV, " & _
            "CONVERT(DECIMAL(11,2),(b.PRECIO_UNITARIO*B.CANTIDAD) " & _
            " -((b.PRECIO_UNITARIO*B.CANTIDAD) -(((b.PRECIO_UNITARIO*B.CANTIDAD)*(1-(b.PORC_DESCUENTO/100)))*(1-(a.PORC_DESCUENTO/100)))))  AS IMPORTE_TOTAL, " & _
            "isnull(f.PORC_ASEGURADO,0.0) as [%_ACUERDO], CONVERT(DECIMAL(11,2),(((b.PRECIO_UNITARIO*B.CANTIDAD)  -((b.PRECIO_UNITARIO*B.CANTIDAD) " & _
            "-(((b.PRECIO_UNITARIO*B.CANTIDAD)*(1-(b.PORC_DESCUENTO/100)))*(1-(a.PORC_DESCUENTO/100)))))*(isnull(f.PORC_ASEGURADO,0.0)/100))/1.18) AS SUB_TOTAL_LIQUI, " & _
            "CONVERT(DECIMAL(11,2),((((b.PRECIO_UNITARIO*B.CANTIDAD)  -((b.PRECIO_UNITARIO*B.CANTIDAD) -(((b.PRECIO_UNITARIO*B.CANTIDAD)*(1-(b.PORC_DESCUENTO/100)))*(1-(a.PORC_DESCUENTO/100)))))*(isnull(f.PORC_ASEGURADO,0.0)/100))/1.18)*0.18) AS IGV_LIQUI, " & _
            "CONVERT(DECIMAL(11,2),((b.PRECIO_UNITARIO*B.CANTIDAD)  -((b.PRECIO_UNITARIO*B.CANTIDAD) -(((b.PRECIO_UNITARIO*B.CANTIDAD)*(1-(b.PORC_DESCUENTO/100)))*(1-(a.PORC_DESCUENTO/100)))))*(isnull(f.PORC_ASEGURADO,0.0)/100)) AS TOTAL_LIQUI " & _
            "from  CABECERA_DOCUMENTO a with(nolock) " & _
            " inner join detalle_documento b with(nolock) on b.IDTRANSACCION=a.IDTRANSACCION " & _
            " inner join productos c with(nolock) on c.CODIGO_PRODUCTO=b.CODIGO_PRODUCTO " & _
            " inner join M_SUCURSALES d with(nolock) on a.idsucursal=d.IDSUCURSAL" & _
            " inner join DOCUMENTOS e with(nolock) on a.CODIGO_DOCUMENTO=e.CODIGO_DOCUMENTO " & _
            " inner join CONSIGNACION_PARAMETRO_PERSONA f with(nolock) on c.idpersona=f.IDPERSONA " & _
            " where a.CODIGO_ESTADO in ('12','03') " & _
            "  and d.IDEMPRESA='" & idempresa & "' " & _
            " and  CONVERT(date, a.FECHA_DOCUMENTO) BETWEEN  CONVERT(date, @fechainicio, 103)  " & _
            " and  CONVERT(date, @fechafin, 103)  " & _
            " "

        ' Supplier and consignment-type filters are added only for a nonzero idproveedor. With 0,
        ' every supplier is included and idtipo_consignacion plays no part.
        If Not idproveedor = 0 Then
            Sql = Sql & " and c.idpersona='" & idproveedor & "' and F.IDTIPO_CONSIGNACION=" & idtipo_consignacion & " "
        End If

        ' The sort is by column position: 7 SUCURSAL, 4 FECHA, 8 DOCUMENTO and 9 CODIGO_PRODUCTO.
        ' Adding or moving any earlier column changes the sort.
        Sql = Sql + " ORDER BY 7,4,8,9 "

        Dim cmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            cmd.CommandTimeout = 100000000
            ' These strings are parsed with style 103 (dd/mm/yyyy) in the WHERE clause, and a
            ' Nothing date is sent as an empty string.
            cmd.Parameters.Add(New SqlParameter("@fechainicio", If(FechaInicio, "")))
            cmd.Parameters.Add(New SqlParameter("@fechafin", If(FechaFin, "")))
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists settlement headers for a company, newest id first. TIPO is derived from
    ''' f.IDTIPO_CONSIGNACION (0 or 1, anything else giving 'SIN ASIGNAR') and not from the header's
    ''' own TIPO column.
    ''' </summary>
    Function listarLiquidaciones(FechaInicio As String, FechaFin As String, idempresa As Integer, idproveedor As Integer) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim Sql As String = "select [IDLIQUIDACION],[FECHAINICIO],[FECHAFIN],[IDPROVEEDOR],b.PERSONA,case when f.IDTIPO_CONSIGNACION = 0 then 'CONSIGNADO' " & _
            "when f.IDTIPO_CONSIGNACION = 1 then 'CONSIGNATARIO' else 'SIN ASIGNAR' end as [TIPO],c.[CODIGO_ESTADO],c.[ESTADO],[IDEMPRESA]  " & _
            "from LIQUIDACION_CABECERA a " & _
            "with (nolock) " & _
            "inner join M_PERSONAS b with (nolock) on a.idproveedor=b.IDPERSONA" & _
            " inner join M_ESTADOS C with (nolock) on  A.ESTADO=c.CODIGO_ESTADO" & _
            " inner join CONSIGNACION_PARAMETRO_PERSONA F  with(nolock) on b.idpersona=f.IDPERSONA" & _
            " where idempresa='" & idempresa & "'  "

        If Not idproveedor = 0 Then
            Sql = Sql & " and a.idPROVEEDOR='" & idproveedor & "' "
        End If

        ' In VB, Nothing compares equal to "", so a missing date skips the date filter just as an
        ' empty one does. Both parameters are still added, which is harmless when the clause is
        ' absent.
        If Not FechaInicio = "" And Not FechaFin = "" Then
            Sql = Sql & " and fechainicio >= @fechainicio and fechafin <= @fechafin  "
        End If

        Sql = Sql + " ORDER BY 1 DESC "

        Dim cmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@fechainicio", If(FechaInicio, "")))
            cmd.Parameters.Add(New SqlParameter("@fechafin", If(FechaFin, "")))
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' DISTINCT collapses fully identical lines. The inner joins drop lines whose product or branch
    ''' has no match. Here ORDER BY 7,4,8,9 means DOCUMENTO, FECHA, CODIGO_PRODUCTO and PRODUCTO,
    ''' because this select list differs from the one in traerDatosParaLiquidar.
    ''' </summary>
    Function listarLiquidacionesDetalles(idLiquidacion As String) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim Sql As String = "select distinct [IDLIQUIDACION],[FECHAINICIO],[FECHAFIN],[FECHA],a.[IDSUCURSAL],c.SUCURSAL,[DOCUMENTO],a.[CODIGO_PRODUCTO],b.PRODUCTO, " & _
            "[CANTIDAD],[PVP],[DESCUENTO],[SUB_TOTAL],[IGV] " & _
            ",[IMPORTE_TOTAL],[%_ACUERDO],[SUB_TOTAL_LIQUI],[IGV_LIQUI],[TOTAL_LIQUI] " & _
            "from LIQUIDACION_DETALLE a with (nolock)" & _
            " inner join PRODUCTOS b with (nolock) on a.codigo_producto=b.CODIGO_PRODUCTO " & _
            "inner join M_SUCURSALES c with (nolock) on a.idsucursal=c.IDSUCURSAL " & _
            "where idliquidacion=@idliquidacion ORDER BY 7,4,8,9 "

        Dim cmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@idliquidacion", If(idLiquidacion, "")))
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a LIQUIDACION_CABECERA header with estado '01' and a locked maximum-plus-one id. It
    ''' then bulk-copies the detail table under the same transaction, with no audit step.
    ''' </summary>
    Function nuevaLiquidacion(TBDetalle As DataTable, fechainicio As Date, fechafin As Date, idproveedor As String, tipo As String, idempresa As String) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim res As Integer
        Dim Sql As String = ""
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()
                Try
                    ' UPDLOCK with HOLDLOCK keeps the range locked until commit, so a concurrent
                    ' call waits instead of reading the same maximum.
                    Sql = "SELECT isnull(max(idliquidacion),0)+1 FROM LIQUIDACION_CABECERA WITH (UPDLOCK, HOLDLOCK) "
                    cmd = db.GetSqlStringCommand(Sql)
                    cmd.CommandTimeout = 100000000
                    res = db.ExecuteScalar(cmd, tr)
                    cmd.Dispose()

                    ' The Date values are turned into text with MiFecha, the same format used
                    ' for the promotion dates.
                    Sql = "insert into LIQUIDACION_CABECERA ([IDLIQUIDACION],[FECHAINICIO],[FECHAFIN],[IDPROVEEDOR],[TIPO],[ESTADO],[IDEMPRESA]) " & _
                    " values( '" & res & "', '" & MiFecha(fechainicio) & "', '" & MiFecha(fechafin) & "', @idproveedor, @tipo,'01',@idempresa);"
                    cmd = db.GetSqlStringCommand(Sql)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@idproveedor", If(idproveedor, "")))
                    cmd.Parameters.Add(New SqlParameter("@tipo", If(tipo, "")))
                    cmd.Parameters.Add(New SqlParameter("@idempresa", If(idempresa, "")))
                    ' Detail rows are written only when the header insert reports exactly one
                    ' affected row. Otherwise the function rolls back and returns False.
                    If db.ExecuteNonQuery(cmd, tr) = 1 Then
                        For Each fila As DataRow In TBDetalle.Rows
                            fila.Item("idliquidacion") = res
                        Next
                        TBDetalle.AcceptChanges()
                        Dim TBtemp = TBDetalle.Copy
                        ' After removing IDEMPRESA, SUCURSAL and PRODUCTO, the columns left are
                        ' the set traerDatosParaLiquidar returns minus those three, the same set
                        ' listarLiquidacionesDetalles reads from LIQUIDACION_DETALLE. They map by
                        ' position, so their order must match the destination table.
                        TBtemp.Columns.Remove("IDEMPRESA")
                        TBtemp.Columns.Remove("SUCURSAL")
                        TBtemp.Columns.Remove("PRODUCTO")
                        TBtemp.AcceptChanges()

                        Using bulkInsert As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tr)
                            bulkInsert.BatchSize = 1000
                            bulkInsert.BulkCopyTimeout = 999999999
                            bulkInsert.DestinationTableName = "LIQUIDACION_DETALLE"
                            bulkInsert.WriteToServer(TBtemp)
                        End Using
                        ' Header and details become visible together only at this commit.
                        tr.Commit()
                        Return True
                    Else
                        nuevaLiquidacion = False
                        tr.Rollback()
                    End If
                Catch ex As Exception
                    nuevaLiquidacion = False
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
