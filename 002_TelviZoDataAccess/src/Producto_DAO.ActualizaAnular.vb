' Updates and voids product records inside one database transaction, with each change first logged
' as an audit movement. Actualiza updates the main productos row. Then, for each child collection
' that is not Nothing (purchases, characteristics, price lists, technical sheet, recipe), it
' deletes that product's existing rows and inserts them again from the entity. It commits only if
' the checked row counts match. Most statements are built as text with placeholders @p0, @p1… that
' ParametroSql produces while filling a list, and AgregarParametrosSql must then be called with
' that same list so each placeholder gets its value. anular only changes the product's state code,
' using the same sequence of audit, update, count check and commit.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports System.Data.SqlClient


Partial Public Class Producto_DAO


    ''' <summary>
    ''' Returns True only when the audit movement is recorded, exactly one productos row is updated
    ''' and every queued purchase insert lands. Every False path rolls back the whole transaction,
    ''' audit rows included. Any exception is rolled back and rethrown as a new Exception that
    ''' carries only the original message, so the inner exception and stack trace are lost.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As BusinessEntities.Producto_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        Dim dbCommand2 As DbCommand
        Dim dbCommand3 As DbCommand

        Dim oComprasBE As New Producto_BE.CompraBE
        Dim oListaPreciosBE As New Producto_BE.ListaPreciosBE
        Try
            Using dbConnection As DbConnection = db.CreateConnection()
                dbConnection.Open()
                Dim dbTransaction As DbTransaction = dbConnection.BeginTransaction()
                Try
                    ' An IdAuditoria of Nothing (0 for a numeric property) means there is no audit
                    ' header yet. One is created inside the same transaction and stored on the
                    ' entity, so it is undone by any later rollback.
                    If BE.IdAuditoria = Nothing Then
                        BE.IdAuditoria = Auditoria_DAO.nuevo("PRODUCTOS", dbTransaction)
                    End If
                    ' A non-positive audit id falls through to the rollback and a False result.
                    ' Movement 2 "MODIFICADO" is logged before any product row is touched.
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, "MODIFICADO", dbTransaction) = True Then
                            Dim Resultado As Integer
                            Dim sComando As String
                            Dim sComandoDelete As String
                            Dim sComandoCaracteristicas As String
                            Dim parametros As New List(Of Object)
                            Dim parametrosCompras As New List(Of Object)
                            ' Each ParametroSql call appends a value and returns the next
                            ' placeholder. The first field becomes @p0, and the WHERE key is
                            ' appended last, so it gets the highest index. Empty strings and zero
                            ' or Nothing numerics are mapped to DBNull so the column stores NULL,
                            ' which means a real zero weight, tolerance, idpersona or idgrupo
                            ' cannot be saved. flag_requiere_lote defaults to "N" instead.
                            sComando = "UPDATE productos SET " &
                        "producto=" & ParametroSql(parametros, BE.Producto) & "," &
                        "codigo_barras=" & ParametroSql(parametros, IIf(BE.Codigo_Barras = "", DBNull.Value, BE.Codigo_Barras)) & "," &
                        "codigo_estado=" & ParametroSql(parametros, BE.Codigo_Estado) & "," &
                        "codigo_unimed=" & ParametroSql(parametros, IIf(BE.Codigo_UniMed = "", DBNull.Value, BE.Codigo_UniMed)) & "," &
                        "idcategoria=" & ParametroSql(parametros, IIf(BE.Idcategoria = Nothing, DBNull.Value, BE.Idcategoria)) & "," &
                        "idlinea=" & ParametroSql(parametros, IIf(BE.Idlinea = Nothing, DBNull.Value, BE.Idlinea)) & "," &
                        "idsublinea=" & ParametroSql(parametros, IIf(BE.Idsublinea = Nothing, DBNull.Value, BE.Idsublinea)) & "," &
                        "codigo_padre=" & ParametroSql(parametros, IIf(BE.Codigo_Padre = "", DBNull.Value, BE.Codigo_Padre)) & "," &
                        "codigo_marca=" & ParametroSql(parametros, IIf(BE.Codigo_Marca = Nothing, DBNull.Value, BE.Codigo_Marca)) & "," &
                        "tipo_producto=" & ParametroSql(parametros, IIf(BE.Tipo_Producto = Nothing, DBNull.Value, BE.Tipo_Producto)) & "," &
                        "flag_inafecto=" & ParametroSql(parametros, BE.Flag_Inafecto) & "," &
                        "flag_donacion=" & ParametroSql(parametros, BE.flag_donacion) & "," &
                        "FLAG_ICBPER=" & ParametroSql(parametros, BE.flag_icbper) & "," &
                        "codigo_amarre=" & ParametroSql(parametros, BE.codigo_amarre) & "," &
                        "flag_percepcion=" & ParametroSql(parametros, BE.Flag_Percepcion) & "," &
                        "flag_no_kardex=" & ParametroSql(parametros, BE.Flag_No_Kardex) & "," &
                        "idauditoria=" & ParametroSql(parametros, BE.IdAuditoria) & "," &
                        "producto2=" & ParametroSql(parametros, BE.Producto2) & ", " &
                         "flag_planificacion=" & ParametroSql(parametros, BE.Flag_planificacion) & ", " &
                        "codigo_botella=" & ParametroSql(parametros, BE.Codigo_botella) & ", " &
                        "codigo_caja=" & ParametroSql(parametros, BE.Codigo_caja) & ", " &
                        "flag_retornable=" & ParametroSql(parametros, BE.Flag_retornable) & ", " &
                        "factor=" & ParametroSql(parametros, BE.Factor) & ", " &
                        "flag_maquinaria=" & ParametroSql(parametros, BE.Flag_maquinaria) & ", " &
                        "flag_padre=" & ParametroSql(parametros, BE.Flag_Padre) & ", " &
                        "comision=" & ParametroSql(parametros, BE.Comision) & ", " &
                        "idpersona=" & ParametroSql(parametros, IIf(BE.Idpersona = 0, DBNull.Value, BE.Idpersona)) & ", " &
                        "tolerancia_ingreso=" & ParametroSql(parametros, IIf(BE.Tolerancia_ingreso = 0, DBNull.Value, BE.Tolerancia_ingreso)) & ", " &
                        "idgrupo=" & ParametroSql(parametros, IIf(BE.Idgrupo = 0, DBNull.Value, BE.Idgrupo)) & ", " &
                        "flag_requiere_lote=" & ParametroSql(parametros, IIf(BE.flag_requiere_lote = Nothing, "N", BE.flag_requiere_lote)) & ", " &
                        "peso_neto=" & ParametroSql(parametros, IIf(BE.peso_neto = 0, DBNull.Value, BE.peso_neto)) & ", " &
                        "peso_bruto=" & ParametroSql(parametros, IIf(BE.peso_bruto = 0, DBNull.Value, BE.peso_bruto)) & ", " &
                        "nombre_producto=" & ParametroSql(parametros, BE.nombre_producto) & " ," &
                        "coleccion=" & ParametroSql(parametros, BE.Coleccion) & " " &
                       "WHERE codigo_producto=" & ParametroSql(parametros, BE.Codigo_Producto)
                            dbCommand = db.GetSqlStringCommand(sComando)
                            dbCommand.CommandTimeout = 100000000
                            AgregarParametrosSql(dbCommand, parametros)
                            ' Exactly one affected row is required. An unknown codigo_producto
                            ' updates 0 rows, and the whole call rolls back and returns False.
                            If db.ExecuteNonQuery(dbCommand, dbTransaction) = 1 Then
                                sComandoDelete = ""
                                ' For purchases, the delete runs at once, but the inserts are only
                                ' accumulated in sComandoDelete with their own list
                                ' parametrosCompras. They run at the end, where their row count is
                                ' checked.
                                If Not IsNothing(BE.Compras) Then
                                    'borramos todo y insertamos de nuevo
                                    parametros = New List(Of Object)
                                    sComandoDelete = "DELETE FROM productos_compras WHERE codigo_producto=" & ParametroSql(parametros, BE.Codigo_Producto)
                                    dbCommand2 = db.GetSqlStringCommand(sComandoDelete)
                                    dbCommand2.CommandTimeout = 100000000
                                    AgregarParametrosSql(dbCommand2, parametros)
                                    ' The delete's row count is not checked, so a product with no
                                    ' previous purchase rows passes.
                                    db.ExecuteNonQuery(dbCommand2, dbTransaction)
                                    sComandoDelete = ""
                                    dbCommand2.Dispose()
                                    parametrosCompras.Clear()
                                    ' Example: two purchases build two INSERT statements using
                                    ' @p0..@p3, with the product code repeated in @p0 and @p2. An
                                    ' empty Compras list leaves sComandoDelete as "", so old rows
                                    ' are removed and none are reinserted.
                                    For Each oComprasBE In BE.Compras
                                        sComandoDelete = sComandoDelete & "INSERT INTO productos_compras (codigo_producto,codigo_compra) " &
                                        "VALUES (" & ParametroSql(parametrosCompras, BE.Codigo_Producto) & "," &
                                        "" & ParametroSql(parametrosCompras, IIf(oComprasBE.Codigo_Compra = "", DBNull.Value, oComprasBE.Codigo_Compra)) & "); "
                                    Next
                                End If
                                If Not IsNothing(BE.Caracteristicas) Then
                                    parametros = New List(Of Object)
                                    ' Delete and inserts go out as one batch with one parameter
                                    ' list, and that batch's row count is not checked. An empty
                                    ' Caracteristicas list just clears the product's
                                    ' characteristics.
                                    sComandoCaracteristicas = "delete from productos_caracteristicas where codigo_producto=" & ParametroSql(parametros, BE.Codigo_Producto) & ";"
                                    For Each oCaracteristicasBE In BE.Caracteristicas
                                        sComandoCaracteristicas = sComandoCaracteristicas & "insert into productos_caracteristicas(codigo_producto,iditem) values(" & ParametroSql(parametros, BE.Codigo_Producto) & "," & ParametroSql(parametros, oCaracteristicasBE.Iditem) & "); "
                                    Next
                                    dbCommand3 = db.GetSqlStringCommand(sComandoCaracteristicas)
                                    dbCommand3.CommandTimeout = 100000000
                                    AgregarParametrosSql(dbCommand3, parametros)
                                    db.ExecuteNonQuery(dbCommand3, dbTransaction)
                                End If
                                If Not IsNothing(BE.ListaPrecios) Then
                                    parametros = New List(Of Object)
                                    ' Item rows are deleted before header rows. In the inserts,
                                    ' each header is written before its items in the same batch.
                                    sComando = "delete from lista_precios_detalle_item where codigo_producto=" & ParametroSql(parametros, BE.Codigo_Producto) & "; delete from lista_precios_detalle where codigo_producto=" & ParametroSql(parametros, BE.Codigo_Producto) & ";"
                                    Dim idlista As Integer = 0
                                    For Each oListaPreciosBE In BE.ListaPrecios
                                        ' A header row is added only when Idlista differs from the
                                        ' previous item's, so items of one list must be
                                        ' consecutive. Example: Idlista 3, 3, 5 gives headers for
                                        ' 3 and 5 plus three item rows. Because idlista starts at
                                        ' 0, a first item with Idlista 0 gets no header.
                                        If idlista <> oListaPreciosBE.Idlista Then
                                            sComando = sComando & "insert into lista_precios_detalle(idlista,codigo_producto) values(" & ParametroSql(parametros, oListaPreciosBE.Idlista) & "," & ParametroSql(parametros, BE.Codigo_Producto) & ");"
                                        End If
                                        sComando = sComando & "insert into lista_precios_detalle_item(idlista,idprecio,codigo_producto,precio,porc_descuento) values(" & ParametroSql(parametros, oListaPreciosBE.Idlista) & "," & ParametroSql(parametros, oListaPreciosBE.Idprecio) & "," & ParametroSql(parametros, BE.Codigo_Producto) & "," & ParametroSql(parametros, oListaPreciosBE.Precio) & "," & ParametroSql(parametros, oListaPreciosBE.Descuento) & ");"
                                        idlista = oListaPreciosBE.Idlista
                                    Next
                                    ' The earlier command is disposed before the variable is
                                    ' reused for the price-list batch.
                                    dbCommand.Dispose()
                                    dbCommand = db.GetSqlStringCommand(sComando)
                                    AgregarParametrosSql(dbCommand, parametros)
                                    db.ExecuteNonQuery(dbCommand, dbTransaction)
                                End If
                                '' DATOS FICHA TÉCNICA
                                If Not IsNothing(BE.FichaTecnica) Then
                                    dbCommand.Dispose()
                                    ' The technical sheet uses fixed placeholders @1..@7 instead
                                    ' of ParametroSql. @1 appears in both the delete and the
                                    ' insert, so both hit the same product and exactly one sheet
                                    ' row is rewritten.
                                    sComando = "delete from productos_ficha_tecnica where codigo_producto=@1; " & _
                                    "insert into productos_ficha_tecnica(codigo_producto,ancho,densidad,rendimiento,tubular_abierta,codigo_insumos_linea_proveedor,observacion) values(@1,@2,@3,@4,@5,@6,@7)"
                                    dbCommand = db.GetSqlStringCommand(sComando)
                                    dbCommand.CommandTimeout = 100000000
                                    dbCommand.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.VarChar))
                                    dbCommand.Parameters("@1").Value = BE.Codigo_Producto
                                    dbCommand.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                                    dbCommand.Parameters("@2").Value = IIf(BE.FichaTecnica.Ancho = "", DBNull.Value, BE.FichaTecnica.Ancho)
                                    dbCommand.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.VarChar))
                                    dbCommand.Parameters("@3").Value = IIf(BE.FichaTecnica.Densidad = "", DBNull.Value, BE.FichaTecnica.Densidad)
                                    dbCommand.Parameters.Add(New SqlClient.SqlParameter("@4", SqlDbType.VarChar))
                                    dbCommand.Parameters("@4").Value = IIf(BE.FichaTecnica.Rendimiento = "", DBNull.Value, BE.FichaTecnica.Rendimiento)
                                    dbCommand.Parameters.Add(New SqlClient.SqlParameter("@5", SqlDbType.VarChar))
                                    dbCommand.Parameters("@5").Value = IIf(BE.FichaTecnica.Tubular_abierta = "", DBNull.Value, BE.FichaTecnica.Tubular_abierta)
                                    dbCommand.Parameters.Add(New SqlClient.SqlParameter("@6", SqlDbType.Int))
                                    ' This is the only parameter here typed Int; a zero code is
                                    ' stored as NULL.
                                    dbCommand.Parameters("@6").Value = IIf(BE.FichaTecnica.Codigo_insumos_linea_proveedor = 0, DBNull.Value, BE.FichaTecnica.Codigo_insumos_linea_proveedor)
                                    dbCommand.Parameters.Add(New SqlClient.SqlParameter("@7", SqlDbType.VarChar))
                                    dbCommand.Parameters("@7").Value = IIf(BE.FichaTecnica.Observacion = "", DBNull.Value, BE.FichaTecnica.Observacion)
                                    db.ExecuteNonQuery(dbCommand, dbTransaction)
                                End If

                                '' RECETA US
                                If Not IsNothing(BE.Receta) Then
                                    parametros = New List(Of Object)
                                    sComando = ""
                                    ' Recipe rows are keyed by idproducto, which holds the product
                                    ' being updated, while codigo_producto in each row is the
                                    ' component product.
                                    sComando = "delete from productos_receta_produccion where idproducto=" & ParametroSql(parametros, BE.Codigo_Producto) & ";"
                                    dbCommand.Dispose()
                                    Dim orecetaBE As New Producto_BE.RecetaBE
                                    For Each orecetaBE In BE.Receta

                                        sComando = sComando & "insert into productos_receta_produccion (idproducto,codigo_producto,codigo_unimed,cantidad) values(" & ParametroSql(parametros, BE.Codigo_Producto) & "," & ParametroSql(parametros, orecetaBE.codigo_producto) & "," & ParametroSql(parametros, orecetaBE.codigo_unimed) & "," & ParametroSql(parametros, orecetaBE.cantidad) & ");"

                                    Next
                                    dbCommand = db.GetSqlStringCommand(sComando)
                                    dbCommand.CommandTimeout = 100000000
                                    AgregarParametrosSql(dbCommand, parametros)
                                    db.ExecuteNonQuery(dbCommand, dbTransaction)
                                End If

                                ' Resultado starts at 1 so that, when no purchase inserts were
                                ' queued, the earlier steps alone decide the commit.
                                Resultado = 1
                                If Not sComandoDelete = "" Then
                                    dbCommand3 = db.GetSqlStringCommand(sComandoDelete)
                                    dbCommand3.CommandTimeout = 100000000
                                    AgregarParametrosSql(dbCommand3, parametrosCompras)
                                    ' The batch's ExecuteNonQuery result is the sum of rows from
                                    ' all its INSERTs, one per purchase. Example: 3 purchases must
                                    ' report 3 rows; any other count sets 0 and leads to rollback.
                                    Resultado = If(db.ExecuteNonQuery(dbCommand3, dbTransaction) = BE.Compras.Count, 1, 0)
                                End If

                                If Resultado = 1 Then
                                    dbTransaction.Commit()
                                    Return True
                                End If

                            End If
                        End If
                    End If
                    ' Reached when the audit id is not positive, the audit movement fails, the
                    ' update does not touch exactly one row, or the purchase count mismatches.
                    dbTransaction.Rollback()
                    Return False
                Catch ex As Exception
                    dbTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Private Shared Function ParametroSql(ByVal parametros As List(Of Object), ByVal valor As Object) As String
        parametros.Add(valor)
        Return "@p" & (parametros.Count - 1)
    End Function

    ''' <summary>
    ''' Every parameter is typed VarChar, and non-null values are turned into text with CStr, so
    ''' numbers and flags reach SQL Server as strings for it to convert to the column types.
    ''' </summary>
    Private Shared Sub AgregarParametrosSql(ByVal dbCommand As DbCommand, ByVal parametros As List(Of Object))
        For i As Integer = 0 To parametros.Count - 1
            Dim parametro As New SqlClient.SqlParameter("@p" & i, SqlDbType.VarChar)
            ' Only DBNull.Value yields NULL. A value of Nothing becomes "" through CStr and the
            ' concatenation, which is why callers map empty or zero inputs to DBNull themselves.
            If parametros(i) Is DBNull.Value Then
                parametro.Value = DBNull.Value
            Else
                parametro.Value = CStr(parametros(i)) & ""
            End If
            dbCommand.Parameters.Add(parametro)
        Next
    End Sub

    ''' <summary>
    ''' Voids a product by setting codigo_estado to '05' under an "ANULADO" audit movement. It
    ''' returns True only when exactly one row changed. It returns False, with the audit rows rolled
    ''' back, when the code matches no product or the audit step fails. Exceptions are rethrown as a
    ''' new Exception holding only the message.
    ''' </summary>
    Public Shared Function anular(ByVal codigo_producto As String, ByVal idauditoria As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand

        Dim oComprasBE As New Producto_BE.CompraBE

        Try
            Using dbConnection As DbConnection = db.CreateConnection()
                dbConnection.Open()
                Dim dbTransaction As DbTransaction = dbConnection.BeginTransaction()
                Try
                    ' An idauditoria of Nothing (0) creates a new audit header in the transaction.
                    ' Since the parameter is ByVal, the new id stays local to this call.
                    If idauditoria = Nothing Then
                        idauditoria = Auditoria_DAO.nuevo("PRODUCTOS", dbTransaction)
                    End If
                    If idauditoria > 0 Then
                        ' Movement type 2 is also used for modifications here, so only the
                        ' "ANULADO" text sets this movement apart.
                        If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 2, "ANULADO", dbTransaction) = True Then
                            Dim Resultado As Integer

                            Dim sComando As String
                            sComando = " update productos set " &
                                "codigo_estado='05'" &
                                " where codigo_producto=@1"


                            dbCommand = db.GetSqlStringCommand(sComando)

                            dbCommand.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.VarChar))
                            dbCommand.Parameters("@1").Value = codigo_producto
                            dbCommand.CommandTimeout = 100000000
                            ' The row count is kept so that a code matching zero rows, or more
                            ' than one, is rolled back rather than committed.
                            Resultado = db.ExecuteNonQuery(dbCommand, dbTransaction)

                            If Resultado = 1 Then
                                dbTransaction.Commit()
                                Return True
                            End If

                        End If
                    End If
                    dbTransaction.Rollback()
                    Return False
                Catch ex As Exception
                    ' Rolling back here also undoes the audit header and movement created earlier
                    ' in this transaction.
                    dbTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function



End Class
