' Saves a new product and its related rows inside one database transaction. Nuevo first makes sure
' the product has an audit record and logs a "NUEVO PRODUCTO" movement for it. It then inserts the
' product row. Only if exactly one row was written does it add the purchase codes,
' characteristics, price list and images, each as its own command on the same transaction. Any
' failed step, or any exception, rolls everything back. A shared counter keeps parameter names
' unique across the batched inserts.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities


Partial Public Class Producto_DAO


    ''' <summary>
    ''' Returns True only after the commit. It returns False after a rollback when the audit step or
    ''' the product insert does not succeed. Exceptions are rethrown as a new Exception that carries
    ''' only the original message.
    ''' </summary>
    Public Shared Function Nuevo(BE As Producto_BE) As Boolean
        ' The connection string comes from General.Conexion. The same database object builds every
        ' command below.
        Dim db As New SqlDatabase(General.Conexion)
        Dim CadenaSQL As String
        ' Suffix for batched parameter names. It is never reset, so it keeps counting across
        ' purchases, characteristics and prices. With two purchases, the names are @codigo_compra0
        ' and @codigo_compra1, and the first characteristic gets @iditem2.
        Dim contador As Integer = 0


        ' These instances serve only as loop variables. Each For Each below replaces them with the
        ' items of the matching collection.
        Dim Compra As New Producto_BE.CompraBE
        Dim Caracteristicas As New Producto_BE.CaracteristicasBE
        Dim Precios As New Producto_BE.ListaPreciosBE
        Dim Imagenes As New Producto_BE.GaleriaBE

        Try
            Using oConnection As DbConnection = db.CreateConnection
                Dim oCommand As System.Data.Common.DbCommand
                Dim oCommand_Compras As System.Data.Common.DbCommand
                Dim oCommand_Caracteristicas As System.Data.Common.DbCommand
                Dim oTransaction As DbTransaction
                Dim cadenaComprasAuxiliar As String
                ' The connection has to be open before BeginTransaction. Every command below runs
                ' under this transaction, so one commit or rollback covers all rows.
                oConnection.Open()
                oTransaction = oConnection.BeginTransaction


                Try

                    ' An IdAuditoria of 0 means no audit record exists yet. One is created for
                    ' "PRODUCTOS" with the open transaction, and its id is stored back on the
                    ' caller's object.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("PRODUCTOS", oTransaction)
                    End If


                    ' A non-positive id means the audit record could not be obtained. Control then
                    ' falls through to the rollback and False.
                    If BE.IdAuditoria > 0 Then

                        ' Logs movement type 1 under the audit id. A result other than True skips
                        ' all inserts and leads to the rollback.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, "NUEVO PRODUCTO", oTransaction) = True Then


                            ' The flag_consignacion column is always written as the literal 'N'.
                            ' Every other column takes a named parameter, added one by one below.
                            CadenaSQL = "INSERT INTO productos (codigo_producto,producto,codigo_estado,codigo_unimed,idcategoria,idlinea,idsublinea,codigo_padre,codigo_marca,tipo_producto,flag_inafecto,flag_percepcion,secuencia_producto,flag_no_kardex,idempresa,flag_consignacion,idauditoria,producto2,codigo_barras,flag_planificacion,codigo_botella,codigo_caja,flag_retornable,factor,flag_maquinaria,flag_padre ,comision ,idpersona ,tolerancia_ingreso,idgrupo,flag_requiere_lote,peso_bruto,peso_neto,coleccion,nombre_producto ,flag_donacion ,FLAG_ICBPER ,codigo_amarre ,flag_gratuita ) VALUES (" & _
                            "@codigo_producto,@producto," & _
                            "@codigo_estado,@codigo_unimed," & _
                            "@idcategoria," & _
                            "@idlinea," & _
                            "@idsublinea," & _
                            "@codigo_padre," & _
                            "@codigo_marca," & _
                            "@tipo_producto," & _
                            "@flag_inafecto,@flag_percepcion," & _
                            "@secuencia_producto,@flag_no_kardex," & _
                            "@idempresa," & _
                            "'N',@idauditoria," & _
                            "@producto2," & _
                            "@codigo_barras,@flag_planificacion," & _
                            "@codigo_botella,@codigo_caja," & _
                            "@flag_retornable," & _
                            "@factor," & _
                            "@flag_maquinaria," & _
                            "@flag_padre," & _
                            "@comision, " & _
                            "@idpersona, " & _
                            "@tolerancia_ingreso," & _
                            "@idgrupo,@flag_requiere_lote," & _
                             "@peso_bruto," & _
                             "@peso_neto," & _
                             "@coleccion," & _
                             "@nombre_producto," & _
                             "@flag_donacion," & _
                             "@flag_icbper," & _
                             "@codigo_amarre," & _
                             "@flag_gratuita" & _
                            ")"

                            oCommand = db.GetSqlStringCommand(CadenaSQL)
                            ' A very large timeout, so long batches are not cut off by the default
                            ' command timeout.
                            oCommand.CommandTimeout = 100000000

                            ' Prefixing "" turns a Nothing value into an empty string, so the
                            ' parameter never receives Nothing. The same prefix is used on many of
                            ' the parameters below.
                            db.AddInParameter(oCommand, "@codigo_producto", DbType.String, "" & BE.Codigo_Producto)
                            db.AddInParameter(oCommand, "@producto", DbType.String, "" & BE.Producto)
                            db.AddInParameter(oCommand, "@codigo_estado", DbType.String, "" & BE.Codigo_Estado)
                            ' In Visual Basic, a Nothing string compares equal to "". Both an
                            ' empty and a missing unit code are therefore stored as DBNull.
                            db.AddInParameter(oCommand, "@codigo_unimed", DbType.String, IIf(BE.Codigo_UniMed = "", DBNull.Value, BE.Codigo_UniMed))
                            ' Comparing with Nothing tests for the type's default value (0 for a
                            ' numeric, "" for a string). That default is stored as DBNull, and any
                            ' other value is sent as text.
                            db.AddInParameter(oCommand, "@idcategoria", DbType.String, IIf(BE.Idcategoria = Nothing, DBNull.Value, "" & BE.Idcategoria))
                            db.AddInParameter(oCommand, "@idlinea", DbType.String, IIf(BE.Idlinea = Nothing, DBNull.Value, "" & BE.Idlinea))
                            db.AddInParameter(oCommand, "@idsublinea", DbType.String, IIf(BE.Idsublinea = Nothing, DBNull.Value, "" & BE.Idsublinea))
                            db.AddInParameter(oCommand, "@codigo_padre", DbType.String, IIf(BE.Codigo_Padre = "", DBNull.Value, BE.Codigo_Padre))
                            db.AddInParameter(oCommand, "@codigo_marca", DbType.String, IIf(BE.Codigo_Marca = Nothing, DBNull.Value, "" & BE.Codigo_Marca))
                            db.AddInParameter(oCommand, "@tipo_producto", DbType.String, IIf(BE.Tipo_Producto = Nothing, DBNull.Value, "" & BE.Tipo_Producto))
                            db.AddInParameter(oCommand, "@flag_inafecto", DbType.String, "" & BE.Flag_Inafecto)
                            db.AddInParameter(oCommand, "@flag_percepcion", DbType.String, "" & BE.Flag_Percepcion)
                            db.AddInParameter(oCommand, "@secuencia_producto", DbType.String, "" & BE.Secuencia_Producto)
                            db.AddInParameter(oCommand, "@flag_no_kardex", DbType.String, "" & BE.Flag_No_Kardex)
                            ' The company id is read from the idempresa appSettings key. If the
                            ' key is missing, the "" prefix sends an empty string.
                            db.AddInParameter(oCommand, "@idempresa", DbType.String, "" & System.Configuration.ConfigurationManager.AppSettings.Item("idempresa"))
                            db.AddInParameter(oCommand, "@idauditoria", DbType.Int64, BE.IdAuditoria)
                            db.AddInParameter(oCommand, "@producto2", DbType.String, "" & BE.Producto2)
                            db.AddInParameter(oCommand, "@codigo_barras", DbType.String, IIf(BE.Codigo_Barras = "", DBNull.Value, BE.Codigo_Barras))
                            db.AddInParameter(oCommand, "@flag_planificacion", DbType.String, "" & BE.Flag_planificacion)
                            ' An empty value sends DBNull, as the neighbouring parameters do.
                            db.AddInParameter(oCommand, "@codigo_botella", DbType.String, IIf(BE.Codigo_botella = "", DBNull.Value, BE.Codigo_botella))
                            db.AddInParameter(oCommand, "@codigo_caja", DbType.String, IIf(BE.Codigo_caja = "", DBNull.Value, BE.Codigo_caja))
                            db.AddInParameter(oCommand, "@flag_retornable", DbType.String, IIf(BE.Flag_retornable = "", DBNull.Value, BE.Flag_retornable))
                            ' A factor equal to its type's default, such as 0 for a Decimal, is
                            ' stored as DBNull rather than as 0.
                            db.AddInParameter(oCommand, "@factor", DbType.Decimal, IIf(BE.Factor = Nothing, DBNull.Value, BE.Factor))
                            db.AddInParameter(oCommand, "@flag_maquinaria", DbType.String, "" & BE.Flag_maquinaria)
                            ' An empty parent flag is stored as "N". The same value is tested
                            ' later to decide whether the price list is saved.
                            db.AddInParameter(oCommand, "@flag_padre", DbType.String, "" & IIf(BE.Flag_Padre = "", "N", BE.Flag_Padre))
                            db.AddInParameter(oCommand, "@comision", DbType.Decimal, IIf(BE.Comision = Nothing, DBNull.Value, BE.Comision))
                            db.AddInParameter(oCommand, "@idpersona", DbType.Int64, IIf(BE.Idpersona = Nothing, DBNull.Value, BE.Idpersona))
                            db.AddInParameter(oCommand, "@tolerancia_ingreso", DbType.Decimal, IIf(BE.Tolerancia_ingreso = Nothing, DBNull.Value, BE.Tolerancia_ingreso))
                            db.AddInParameter(oCommand, "@idgrupo", DbType.Int64, IIf(BE.Idgrupo = Nothing, DBNull.Value, BE.Idgrupo))
                            ' A flag_requiere_lote equal to its type's default is stored as "N".
                            db.AddInParameter(oCommand, "@flag_requiere_lote", DbType.String, "" & IIf(BE.flag_requiere_lote = Nothing, "N", BE.flag_requiere_lote))
                            db.AddInParameter(oCommand, "@peso_bruto", DbType.Decimal, IIf(BE.peso_bruto = Nothing, DBNull.Value, BE.peso_bruto))
                            db.AddInParameter(oCommand, "@peso_neto", DbType.Decimal, IIf(BE.peso_neto = Nothing, DBNull.Value, BE.peso_neto))
                            db.AddInParameter(oCommand, "@coleccion", DbType.String, IIf(BE.Coleccion = "", DBNull.Value, BE.Coleccion))
                            db.AddInParameter(oCommand, "@nombre_producto", DbType.String, IIf(BE.nombre_producto = "", DBNull.Value, BE.nombre_producto))
                            ' Empty donation and ICBPER flags both default to "N".
                            db.AddInParameter(oCommand, "@flag_donacion", DbType.String, "" & IIf(BE.flag_donacion = "", "N", BE.flag_donacion))
                            db.AddInParameter(oCommand, "@flag_icbper", DbType.String, "" & IIf(BE.flag_icbper = "", "N", BE.flag_icbper))
                            db.AddInParameter(oCommand, "@codigo_amarre", DbType.String, IIf(BE.codigo_amarre = "", DBNull.Value, BE.codigo_amarre))
                            ' A flag_gratuita equal to its type's default is stored as "N".
                            db.AddInParameter(oCommand, "@flag_gratuita", DbType.String, "" & IIf(BE.flag_gratuita = Nothing, "N", BE.flag_gratuita))

                            ' Child rows are written only when the product insert reports exactly
                            ' one affected row. Any other count goes to the rollback.
                            If db.ExecuteNonQuery(oCommand, oTransaction) = 1 Then

                                cadenaComprasAuxiliar = ""
                                ' The purchase command is created even when there are no
                                ' purchases. It only runs if at least one INSERT was appended to
                                ' it.
                                oCommand_Compras = oConnection.CreateCommand()
                                If Not IsNothing(BE.Compras) Then


                                    For Each Compra In BE.Compras

                                        ' Each purchase adds one INSERT to a single batch. All of
                                        ' them share @codigo_producto, and each has its own
                                        ' numbered purchase-code parameter.
                                        cadenaComprasAuxiliar = cadenaComprasAuxiliar & "" &
                                        "INSERT INTO productos_compras (codigo_producto,codigo_compra) VALUES (" &
                                           "@codigo_producto," &
                                            "@codigo_compra" & contador &
                                        "); "
                                        ' An empty purchase code is stored as DBNull.
                                        db.AddInParameter(oCommand_Compras, "@codigo_compra" & contador, DbType.String, IIf(Compra.Codigo_Compra = "", DBNull.Value, Compra.Codigo_Compra))
                                        contador += 1
                                    Next
                                End If

                                If cadenaComprasAuxiliar <> "" Then

                                    oCommand_Compras.CommandText = cadenaComprasAuxiliar
                                    ' @codigo_producto is added once for the whole batch. Every
                                    ' statement in the batch refers to that one parameter.
                                    db.AddInParameter(oCommand_Compras, "@codigo_producto", DbType.String, "" & BE.Codigo_Producto)
                                    oCommand_Compras.CommandTimeout = 100000000
                                    db.ExecuteNonQuery(oCommand_Compras, oTransaction)

                                End If


                                'CARACTERISTICAS
                                If Not IsNothing(BE.Caracteristicas) Then

                                    ' CadenaSQL is reused here as the characteristics batch, after
                                    ' holding the product INSERT.
                                    CadenaSQL = ""
                                    oCommand_Caracteristicas = oConnection.CreateCommand()

                                    For Each Caracteristicas In BE.Caracteristicas
                                        CadenaSQL = CadenaSQL & "" &
                                        "insert into productos_caracteristicas(codigo_producto,iditem) " &
                                        "values(@codigo_producto,@iditem" & contador & "); "
                                        ' Item ids are sent as text. Numbering continues from
                                        ' where the purchases left off.
                                        db.AddInParameter(oCommand_Caracteristicas, "@iditem" & contador, DbType.String, "" & Caracteristicas.Iditem)
                                        contador += 1

                                    Next



                                    ' An empty Caracteristicas collection leaves CadenaSQL empty,
                                    ' so no command runs.
                                    If CadenaSQL <> "" Then

                                        oCommand_Caracteristicas.CommandText = CadenaSQL
                                        db.AddInParameter(oCommand_Caracteristicas, "@codigo_producto", DbType.String, "" & BE.Codigo_Producto)
                                        oCommand_Caracteristicas.CommandTimeout = 100000000
                                        db.ExecuteNonQuery(oCommand_Caracteristicas, oTransaction)

                                    End If

                                End If



                                ' The price list is saved only for parent products ("S") or when
                                ' General.CredencialSistema is not 149. In every other case it is
                                ' skipped.
                                If BE.Flag_Padre = "S" Or General.CredencialSistema <> 149 Then
                                    'LISTA DE PRECIOS
                                    If Not IsNothing(BE.ListaPrecios) Then

                                        CadenaSQL = ""

                                        Dim primerPrecio As Boolean
                                        primerPrecio = True

                                        ' The product INSERT command is no longer needed, so the
                                        ' same variable is reused for the price batch on a new
                                        ' command.
                                        oCommand.Dispose()
                                        oCommand = oConnection.CreateCommand()

                                        For Each Precios In BE.ListaPrecios

                                            ' The first price entry also inserts the header row in
                                            ' lista_precios_detalle, using that entry's Idlista.
                                            ' For three prices under list L1, the batch holds one
                                            ' header INSERT and three item INSERTs.
                                            If primerPrecio = True Then
                                                CadenaSQL = " insert into lista_precios_detalle(idlista,codigo_producto) " &
                                                        " values(@idlista_detalle,@codigo_producto);"
                                                db.AddInParameter(oCommand, "@idlista_detalle", DbType.String, "" & Precios.Idlista)

                                            End If

                                            ' Each price adds one item INSERT with its own
                                            ' numbered idlista, idprecio, precio and
                                            ' porc_descuento parameters. The product code
                                            ' parameter is shared by all of them.
                                            CadenaSQL = CadenaSQL & " insert into lista_precios_detalle_item(idlista,idprecio,codigo_producto,precio,porc_descuento) " &
                                                        " values(@idlista" & contador & ",@idprecio" & contador & ",@codigo_producto,@precio" & contador & ",@porc_descuento" & contador & ");"
                                            db.AddInParameter(oCommand, "@idlista" & contador, DbType.String, "" & Precios.Idlista)
                                            db.AddInParameter(oCommand, "@idprecio" & contador, DbType.String, "" & Precios.Idprecio)
                                            ' Price and discount are passed as strings. The
                                            ' database has to convert them to the column types.
                                            db.AddInParameter(oCommand, "@precio" & contador, DbType.String, "" & Precios.Precio)
                                            db.AddInParameter(oCommand, "@porc_descuento" & contador, DbType.String, "" & Precios.Descuento)
                                            contador += 1


                                            primerPrecio = False

                                        Next

                                        If CadenaSQL <> "" Then
                                            oCommand.CommandText = CadenaSQL
                                            db.AddInParameter(oCommand, "@codigo_producto", DbType.String, "" & BE.Codigo_Producto)
                                            ' This batch runs without an explicit timeout, unlike
                                            ' the purchase and characteristics batches.
                                            db.ExecuteNonQuery(oCommand, oTransaction)
                                        End If

                                    End If
                                End If

                                'IMAGENES a guardar, en caso sea necesario
                                If Not IsNothing(BE.listaImagenes) Then

                                    CadenaSQL = ""

                                    For Each Imagenes In BE.listaImagenes

                                        ' Disposes the previous command: the price batch, or the
                                        ' product INSERT if the price list was skipped. Each image
                                        ' then gets a fresh single-row command.
                                        oCommand.Dispose()
                                        CadenaSQL = "insert into productos_imagenes(codigo_producto,imagen) values(@1,@2);"
                                        oCommand = db.GetSqlStringCommand(CadenaSQL)

                                        ' Parameters are built directly as SQL Server parameters.
                                        ' This lets the image be typed as SqlDbType.Image for
                                        ' binary data.
                                        oCommand.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.VarChar))
                                        oCommand.Parameters("@1").Value = BE.Codigo_Producto
                                        oCommand.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.Image))
                                        oCommand.Parameters("@2").Value = Imagenes.imagen


                                        ' Images are inserted one statement per image rather than
                                        ' in a batch. A failure on any image still rolls back the
                                        ' whole product.
                                        db.ExecuteNonQuery(oCommand, oTransaction)
                                    Next

                                End If

                                ' The commit comes last, after all child inserts. A product is
                                ' therefore never saved without its purchases, characteristics,
                                ' prices and images.
                                oTransaction.Commit()

                                Return True


                            End If

                        End If
                    End If
                    ' Reached when the audit id is not positive, the movement log fails, or the
                    ' product insert did not affect exactly one row.
                    oTransaction.Rollback()
                    Return False

                Catch exInsert As Exception
                    ' Any exception in the inserts undoes all rows written so far. The exception
                    ' is then rethrown with only its message; its type and stack trace are not
                    ' carried over.
                    oTransaction.Rollback()
                    Throw New Exception(exInsert.Message)
                End Try

            End Using

        Catch ex As Exception
            ' Also catches failures from opening the connection or starting the transaction. The
            ' error is wrapped again, keeping only the message.
            Throw New Exception(ex.Message)
        End Try

    End Function


End Class
