' Bulk loading and product maintenance on SQL Server, through Enterprise Library's SqlDatabase and
' ADO.NET SqlBulkCopy. Each writing method opens its own connection and runs every step in one
' transaction: it clears or deletes target rows, bulk copies the caller's DataTable, and may run a
' follow-up batch or stored procedure. It commits only if every step succeeds. On failure it rolls
' back and rethrows a plain Exception carrying only the message, except DetalleProductos, which
' returns False instead. ActualizaAtributos uses AgrupaCodigos to build its audit text, and the
' two read methods return the first table of a query.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Partial Public Class Producto_DAO

    ''' <summary>
    ''' Replaces report data by key: for tipo "1", "3" and "4" it deletes existing rows whose key
    ''' column matches any key present in TB, then appends TB. So reloading a period overwrites it
    ''' instead of duplicating it. Tipo "2" only appends. Any other tipo writes nothing but still
    ''' commits and returns True. SqlBulkCopy is given no column mappings, so TB's columns must line
    ''' up by position with the destination table.
    ''' </summary>
    Public Shared Function CargaProductoOESCHLE(ByRef TB As DataTable, tipo As String) As Boolean
        Dim Proceso As Boolean
        Dim QueryString As String = ""
        Dim Comando As DbCommand
        Dim db As New SqlDatabase(General.ConexionBI)
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim TR As DbTransaction = cn.BeginTransaction()
                Try
                    If tipo = "1" Then
                        ' Distinct key values build the IN list. For PERIODO values P1, P1 and
                        ' O'B, this gives 'P1','O''B'. An empty TB yields no keys, so the delete
                        ' is skipped and the bulk copy inserts nothing.
                        Dim ar As List(Of String) = (From row In TB Select x = CType(row("PERIODO"), String)).Distinct.ToList
                        If ar.Count > 0 Then
                            Dim strpRODUCTOS As String = ""
                            For Each p In ar
                                strpRODUCTOS += "'" + Replace(p, "'", "''") + "',"
                            Next
                            ' Drops the trailing comma left by the loop. This is only reached when
                            ' at least one key exists, so the string is never empty here.
                            strpRODUCTOS = strpRODUCTOS.Substring(0, strpRODUCTOS.Length - 1)
                            QueryString = "DELETE FROM oeschslereportb2b WHERE PERIODO IN(" & strpRODUCTOS & ")"
                            Comando = db.GetSqlStringCommand(QueryString)
                            Comando.CommandTimeout = 100000000
                            ' The delete runs on TR, so a failed bulk copy later also restores the
                            ' deleted rows.
                            db.ExecuteNonQuery(Comando, TR)
                        End If
                        ' The bulk copy must join the same transaction (TR) as the delete. Without
                        ' it, the copy would run outside the pending transaction and the delete
                        ' and insert would no longer commit together.
                        Using Bulk As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, TR)
                            Bulk.BatchSize = 1000
                            Bulk.BulkCopyTimeout = 999999999
                            Bulk.DestinationTableName = "oeschslereportb2b"
                            Bulk.WriteToServer(TB)
                        End Using
                        QueryString = ""
                        If Comando IsNot Nothing Then Comando.Dispose()
                    End If
                    If tipo = "2" Then
                        Using Bulk As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, TR)
                            Bulk.BatchSize = 1000
                            Bulk.BulkCopyTimeout = 999999999
                            Bulk.DestinationTableName = "DATAMART_LOGISTICA_PRODUCTOS_TXD"
                            Bulk.WriteToServer(TB)
                        End Using
                    End If
                    If tipo = "3" Then
                        ' Same replace-by-key pattern as tipo "1", keyed on FECHA and targeting
                        ' ripleyreportb2b.
                        Dim ar As List(Of String) = (From row In TB Select x = CType(row("FECHA"), String)).Distinct.ToList
                        If ar.Count > 0 Then
                            Dim strpRODUCTOS As String = ""
                            For Each p In ar
                                strpRODUCTOS += "'" + Replace(p, "'", "''") + "',"
                            Next
                            strpRODUCTOS = strpRODUCTOS.Substring(0, strpRODUCTOS.Length - 1)
                            QueryString = "DELETE FROM ripleyreportb2b WHERE FECHA IN(" & strpRODUCTOS & ")"
                            Comando = db.GetSqlStringCommand(QueryString)
                            Comando.CommandTimeout = 100000000
                            db.ExecuteNonQuery(Comando, TR)
                        End If
                        Using Bulk As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, TR)
                            Bulk.BatchSize = 1000
                            Bulk.BulkCopyTimeout = 999999999
                            Bulk.DestinationTableName = "ripleyreportb2b"
                            Bulk.WriteToServer(TB)
                        End Using
                    End If
                    If tipo = "4" Then
                        ' Same replace-by-key pattern, keyed on DATEINFO and targeting
                        ' sagareportb2b.
                        Dim ar As List(Of String) = (From row In TB Select x = CType(row("DATEINFO"), String)).Distinct.ToList
                        If ar.Count > 0 Then
                            Dim strpRODUCTOS As String = ""
                            For Each p In ar
                                strpRODUCTOS += "'" + Replace(p, "'", "''") + "',"
                            Next
                            strpRODUCTOS = strpRODUCTOS.Substring(0, strpRODUCTOS.Length - 1)
                            QueryString = "DELETE FROM sagareportb2b WHERE DATEINFO IN(" & strpRODUCTOS & ")"
                            Comando = db.GetSqlStringCommand(QueryString)
                            Comando.CommandTimeout = 100000000
                            db.ExecuteNonQuery(Comando, TR)
                        End If
                        Using Bulk As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, TR)
                            Bulk.BatchSize = 1000
                            Bulk.BulkCopyTimeout = 999999999
                            Bulk.DestinationTableName = "sagareportb2b"
                            Bulk.WriteToServer(TB)
                        End Using
                    End If
                    QueryString = ""
                    ' Reached only when no step threw. The deletes and inserts of the chosen tipo
                    ' become visible together.
                    TR.Commit()
                    Proceso = True

                Catch ex As Exception
                    ' Rollback runs before rethrowing, so a failed load leaves the target table as
                    ' it was.
                    TR.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return Proceso
    End Function


    ''' <summary>
    ''' Stages TB into PRODUCTOS_CODIGOS_MASIVOS, then runs a stored procedure over the staging
    ''' table. TipoCarga 1 selects USP_CODIGOS_MASIVOS, and any other value selects
    ''' USP_CODIGOS_MASIVOS_ARROW. The truncate, copy and procedure share one transaction, so a
    ''' failing procedure also undoes the truncate and the staged rows.
    ''' </summary>
    Public Shared Function CargaProductoMasivo(ByRef TB As DataTable, TipoCarga As Integer) As Boolean
        Dim Proceso As Boolean
        Dim QueryString As String = ""
        Dim Comando As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim TR As DbTransaction = cn.BeginTransaction()
                Try

                    ' Emptying the staging table first means the procedure sees only this call's
                    ' rows. Inside a SQL Server transaction the truncate is rolled back with the
                    ' rest.
                    QueryString = "TRUNCATE TABLE PRODUCTOS_CODIGOS_MASIVOS "
                    Comando = db.GetSqlStringCommand(QueryString)
                    Comando.CommandTimeout = 100000000
                    db.ExecuteNonQuery(Comando, TR)

                    Using Bulk As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, TR)
                        Bulk.BatchSize = 1000
                        Bulk.BulkCopyTimeout = 999999999
                        Bulk.DestinationTableName = "PRODUCTOS_CODIGOS_MASIVOS"
                        ' Columns map by ordinal, so TB must match the staging table's column
                        ' order.
                        Bulk.WriteToServer(TB)
                    End Using
                    QueryString = ""
                    Comando.Dispose()

                    If TipoCarga = 1 Then
                        QueryString = "EXEC USP_CODIGOS_MASIVOS "
                    Else
                        QueryString = "EXEC USP_CODIGOS_MASIVOS_ARROW "
                    End If


                    Comando = db.GetSqlStringCommand(QueryString)
                    Comando.CommandTimeout = 100000000
                    ' The procedure runs on TR after the bulk copy, so it reads the rows just
                    ' staged even though they are not yet committed.
                    db.ExecuteNonQuery(Comando, TR)
                    TR.Commit()
                    Proceso = True

                Catch ex As Exception
                    TR.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return Proceso
    End Function


    ''' <summary>
    ''' Returns one row per product in PRODUCTOS_GENERA_CODIGOS, joined to its lookup tables.
    ''' Missing lookups become placeholder text, for example 'SIN CATEGORIA' or 'NO DEFINIDO'.
    ''' codigo_padre is blank when flag_padre is 'S'. cantidad is always 0.0. tipo_prod and origen
    ''' take the first item of the characteristics identified as 'TIPO PRODUCTO' and 'HECHO EN'. A
    ''' product with several productos_compras_masivo rows appears once per such row. The NOLOCK
    ''' hints read without taking shared locks, so uncommitted data can appear.
    ''' </summary>
    Public Shared Function Listar_Codigos_Masivos() As DataTable
        Dim Cadena_SQL As String = "SELECT a.codigo_producto,a.producto as descripcion_padre,a.producto2 as descripcion,codigo_padre=(case when isnull(flag_padre,'N')='S' then '' else isnull(a.codigo_padre,'NO DEFINIDO') end) ,ISNULL(b.abreviado,'SIN U.M.') AS unidad_medida ,ISNULL(c.categoria,'SIN CATEGORIA') AS categoria,ISNULL(d.linea,'SIN LINEA') AS linea,ISNULL(e.sublinea,'SIN SUB-LINEA') AS sublinea,ISNULL(a.idauditoria,0) AS idauditoria ,ISNULL(f.codigo_compra,'NO DEFINIDO') AS codigo_compra,0.0 AS cantidad ,ISNULL(a.codigo_barras,'NO DEFINIDO') AS codigo_barras,a.CODIGO_REFERENCIA,g.marca,ISNULL(a.coleccion,'') as coleccion ,tipo_prod=(select top 1 bx.item from PRODUCTOS_CARACTERISTICAS_MASIVO ax  WITH (nolock) left join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='TIPO PRODUCTO')) ,origen=(select top 1 bx.item from PRODUCTOS_CARACTERISTICAS_MASIVO ax  WITH (nolock) left join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='HECHO EN')) ,i.grupo ,tipo_producto = j.descripcion FROM PRODUCTOS_GENERA_CODIGOS a  with (nolock) LEFT JOIN m_unidadmedida b  with (nolock) ON a.codigo_unimed=b.codigo_unimed LEFT JOIN familia_categorias c  with (nolock) ON a.idcategoria=c.idcategoria LEFT JOIN familia_lineas d  with (nolock) ON a.idcategoria=d.idcategoria AND a.idlinea=d.idlinea LEFT JOIN familia_sublineas e  with (nolock) ON a.idcategoria=e.idcategoria AND a.idlinea=e.idlinea AND a.idsublinea=e.idsublinea LEFT JOIN familia_grupos i  with (nolock) ON a.idcategoria=i.idcategoria AND a.idlinea=i.idlinea AND a.idsublinea=i.idsublinea and a.idgrupo=i.idgrupo LEFT JOIN productos_compras_masivo f  with (nolock) ON a.codigo_producto=f.codigo_producto LEFT JOIN m_marcas g  with (nolock) ON a.codigo_marca=g.codigo_marca Left join auditoria_movimientos h  with (nolock) on a.idauditoria = h.idauditoria and idestado=1 left join m_tipo_producto j  with (nolock) on j.tipo_producto = a.tipo_producto "
        Dim db As New SqlDatabase(General.Conexion)
        Dim Comando As DbCommand = db.GetSqlStringCommand(Cadena_SQL)
        Dim TB As New DataTable
        Try
            Comando.CommandTimeout = 100000000
            ' ExecuteDataSet builds a DataSet, and only its first table is returned.
            TB = db.ExecuteDataSet(Comando).Tables(0)
            Return TB
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Runs USP_INSERTA_CODIGOS_MASIVOS with the user id and system version from appSettings, the
    ''' machine from Definiciones.Maquina, and Flag_Tipo_Carga. Each argument is passed as a quoted
    ''' string literal.
    ''' </summary>
    Public Shared Function Inserta_Codigos_Masivo(Flag_Tipo_Carga As Integer) As Boolean
        Dim Proceso As Boolean
        Dim Cadena_SQL As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        Dim Comando As DbCommand
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim TR As DbTransaction = cn.BeginTransaction()
                Try
                    ' Single quotes inside the values are doubled, so a value such as O'B reaches
                    ' the procedure as the literal 'O''B'.
                    Cadena_SQL = "EXEC USP_INSERTA_CODIGOS_MASIVOS '" & Replace(Configuration.ConfigurationManager.AppSettings("usuario_id"), "'", "''") & "', '" & Replace(TelviZo.BusinessEntities.Definiciones.Maquina, "'", "''") & "', '" & Replace(Configuration.ConfigurationManager.AppSettings("version_sistema"), "'", "''") & "','" & Flag_Tipo_Carga & "'"
                    Comando = db.GetSqlStringCommand(Cadena_SQL)
                    Comando.CommandTimeout = 100000000
                    db.ExecuteNonQuery(Comando, TR)
                    TR.Commit()
                    Proceso = True
                Catch ex As Exception
                    TR.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return Proceso
    End Function

    ''' <summary>
    ''' Updates category, line, subline and brand for each row of TBAtributos and deletes that
    ''' product's characteristics. It then bulk inserts TBCaracteristicas as the replacement set.
    ''' The audit movements, updates, deletes and inserts all run on TR.
    ''' </summary>
    Public Shared Function ActualizaAtributos(BE As Producto_BE, TBAtributos As DataTable, TBCaracteristicas As DataTable) As Boolean
        Dim Proceso As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim COM As DbCommand
        Dim Produc_BE As New Producto_BE

        Dim strActualizacion As String = ""
        Dim strAuditoria As String = ""

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim TR As DbTransaction = cn.BeginTransaction
                Try


                    ' Starts at 0, so the first row with a positive audit id always logs a
                    ' movement.
                    Dim IDAuditoriaAnterior As Integer
                    For Each Row1 As DataRow In TBAtributos.Rows

                        ' A row without an audit id gets one from Auditoria_DAO.Nuevo within the
                        ' same transaction. The rollback below therefore also covers it.
                        If Row1("idauditoria") = 0 Then
                            BE.IdAuditoria = Auditoria_DAO.Nuevo("PRODUCTOS", TR)
                        Else
                            BE.IdAuditoria = CInt(Row1("idauditoria"))
                        End If

                        ' Rows whose audit id is not positive add no SQL at all. They still update
                        ' IDAuditoriaAnterior.
                        If BE.IdAuditoria > 0 Then

                            Dim flagSolCodMas As Boolean
                            If Row1("abreviado") = "SOLCODMAS" Then
                                flagSolCodMas = True
                            Else
                                flagSolCodMas = False
                            End If

                            ' A movement is logged each time the audit id differs from the
                            ' previous row's. Rows with the same id logged once only while they
                            ' are consecutive; with ids 5, 5, 7, 5, three movements are written.
                            If Not IDAuditoriaAnterior = BE.IdAuditoria Then
                                strAuditoria = ""
                                If flagSolCodMas Then
                                    ' AgrupaCodigos is passed this row's own stored idauditoria,
                                    ' so at least one row matches and its result is never built
                                    ' from an empty string.
                                    strAuditoria = AgrupaCodigos(TBAtributos, CInt(Row1("idauditoria")))
                                End If
                                Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, "ACTUALIZAR ATRIBUTOS " & strAuditoria, TR)
                            End If


                            strActualizacion += "UPDATE productos SET "

                            ' Each field is set only when its description is not the placeholder
                            ' text. A row with every placeholder still updates idauditoria.
                            If Row1("categoria") <> "SIN CATEGORIA" Then
                                strActualizacion += "idcategoria='" & Row1("idcategoria").ToString().Replace("'", "''") & "', "
                            End If
                            If Row1("linea") <> "SIN LINEA" Then
                                strActualizacion += "idlinea='" & Row1("idlinea").ToString().Replace("'", "''") & "', "
                            End If
                            If Row1("sublinea") <> "SIN SUBLINEA" Then
                                strActualizacion += "idsublinea='" & Row1("idsublinea").ToString().Replace("'", "''") & "', "
                            End If
                            If Row1("marca") <> "SIN MARCA" Then
                                strActualizacion += "codigo_marca='" & Row1("idmarca").ToString().Replace("'", "''") & "', "
                            End If

                            ' When the row had no audit id, the newly obtained one is written back
                            ' to the product. The quote closing the literal lets WHERE follow
                            ' without a space.
                            strActualizacion += "idauditoria='" & IIf(Row1("idauditoria") = 0, BE.IdAuditoria, Row1("idauditoria")) & "'WHERE codigo_producto='" & Row1("codigo_producto").ToString().Replace("'", "''") & "'; "

                            strActualizacion += "delete from productos_caracteristicas where codigo_producto='" & Row1("codigo_producto").ToString().Replace("'", "''") & "'; "

                        End If

                        IDAuditoriaAnterior = BE.IdAuditoria
                    Next

                    ' All rows' UPDATE and DELETE statements run as one batch.
                    COM = db.GetSqlStringCommand(strActualizacion)
                    COM.CommandTimeout = 100000000
                    ' The count is the total rows affected by the batch. If it is 0, nothing is
                    ' copied or committed, the transaction ends uncommitted when the connection
                    ' closes, and False is returned.
                    If db.ExecuteNonQuery(COM, TR) > 0 Then
                        Using Bulk As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, TR)
                            Bulk.BatchSize = 1000
                            Bulk.BulkCopyTimeout = 999999999
                            Bulk.DestinationTableName = "productos_caracteristicas"
                            ' The copy follows the deletes, so TBCaracteristicas replaces each
                            ' updated product's characteristics rather than adding to them.
                            Bulk.WriteToServer(TBCaracteristicas)

                        End Using
                        TR.Commit()
                        Proceso = True
                    End If
                Catch ex As Exception
                    TR.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return Proceso
    End Function

    ''' <summary>
    ''' Joins the codigo_producto of every row whose idauditoria equals intIdAuditoria. Only the
    ''' last character is trimmed, so codes A1 and B2 give "A1, B2, " and then "A1, B2,". With no
    ''' matching row, Substring receives length -1 and throws.
    ''' </summary>
    Public Shared Function AgrupaCodigos(TBProductos As DataTable, intIdAuditoria As Integer) As String

        Dim strCodGen As String = ""
        For Each ROWP As DataRow In TBProductos.Rows
            If ROWP("idauditoria") = intIdAuditoria Then
                strCodGen = strCodGen & ROWP("codigo_producto") & ", "
            End If
        Next
        strCodGen = (strCodGen.Substring(0, strCodGen.Length - 1))
        Return strCodGen
    End Function

    ''' <summary>
    ''' Replaces the contents of tmp_PRODUCTOS with TB in one transaction. Unlike the other writers,
    ''' it reports failure by returning False instead of throwing, so the cause is not passed to the
    ''' caller.
    ''' </summary>
    Public Shared Function DetalleProductos(ByVal TB As DataTable) As Boolean
        Dim Cadena_SQL As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        Dim Comando As DbCommand
        Using cn As DbConnection = db.CreateConnection
            cn.Open()
            Dim TR As DbTransaction = cn.BeginTransaction
            Try

                Cadena_SQL = "TRUNCATE TABLE  tmp_PRODUCTOS "
                Comando = db.GetSqlStringCommand(Cadena_SQL)
                Comando.CommandTimeout = 100000000
                db.ExecuteNonQuery(Comando, TR)

                Using Bulk As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, TR)
                    Bulk.BatchSize = 1000
                    Bulk.BulkCopyTimeout = 999999999
                    Bulk.DestinationTableName = "tmp_PRODUCTOS"
                    Bulk.WriteToServer(TB)

                    ' The commit happens inside the bulk copy's Using block, right after
                    ' WriteToServer. Return True is reached only after a successful commit.
                    TR.Commit()
                End Using


                Return True
            Catch ex As Exception
                ' Rollback restores the truncated rows, since the truncate ran on the same
                ' transaction.
                TR.Rollback()
                Return False
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns every row and column of vw_detalle_productos as the first table of the result.
    ''' </summary>
    Public Shared Function TraerDetalleProductos() As DataTable
        Dim QueryString As String = " SELECT * FROM vw_detalle_productos"
        Dim Comando As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Comando = db.GetSqlStringCommand(QueryString)
        Dim TB As New DataTable
        Try
            Comando.CommandTimeout = 100000000
            TB = db.ExecuteDataSet(Comando).Tables(0)
            Return TB
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
