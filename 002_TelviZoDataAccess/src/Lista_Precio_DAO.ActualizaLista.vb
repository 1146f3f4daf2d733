Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data

Partial Public Class Lista_Precio_DAO

    ''' <summary>
    ''' Saves edits to a price list in one database transaction. It first updates the header row in
    ''' cabecera_lista_precios, then turns the pending row changes of four DataTables into SQL
    ''' batches: product and generic price rows, line discounts and season links. Each table is read
    ''' by RowState, so the caller must pass tables whose changes have not yet been accepted. New
    ''' price rows get sequence numbers that continue from the highest secuencia already stored for
    ''' the list. The batches run in a fixed order, each one only if the previous step's
    ''' affected-row count passes its check, and any failed check rolls everything back and returns
    ''' False. True comes only after a commit; an exception is rolled back and rethrown carrying
    ''' only its message.
    ''' </summary>
    Public Shared Function Actualiza(BE As Lista_Precio_BE, TablaPro As DataTable, TablaGen As DataTable, TablaLinea As DataTable, TablaTemp As DataTable) As Boolean

        ' The SqlDatabase wrapper builds the commands, adds the parameters and runs them. Its
        ' connection string comes from General.Conexion, and the transaction below is opened on a
        ' connection that this wrapper creates.
        Dim objconexion As New SqlDatabase(General.Conexion)
        ' Used twice: first for the query that finds the last secuencia, then for the combined
        ' product and generic batch.
        Dim objcommand As DbCommand
        ' Carries the parameterized header update. It is the only command in this method that uses
        ' parameters instead of concatenated text.
        Dim objcommandcabe As DbCommand
        ' Runs the batch of line-discount statements, and only after the product and generic batch
        ' has passed its count check.
        Dim objcommandcabe2 As DbCommand
        ' Runs the batch of season statements, which is the last step before the commit.
        Dim objcommandcabe3 As DbCommand
        ' cont holds the rows affected by the product and generic batch. conthijoLine and
        ' conthijoTemp hold the rows affected by the line and season batches. Each is compared
        ' against the matching row counter below.
        Dim cont, conthijoLine, conthijoTemp As Integer
        ' sentencia collects the statements for both products and generics, because both go to
        ' detalle_lista_precios. The other two strings hold the line and season statements, so
        ' each table's changes run as a separate command.
        Dim sentencia, sentenciaDetalleFamilia, sentenciaDetalleTemporada, sentenciaCabe As String
        Dim objtransaction As DbTransaction
        ' Each cantidad counter counts the rows visited in one table, whatever their RowState:
        ' Maestro for products, Hijo1 for generics, Hijo2 for lines and Hijo3 for seasons.
        ' ultsecuencia is the next sequence number to assign.
        Dim cantidadMaestro, cantidadHijo1, cantidadHijo2, cantidadHijo3, ultsecuencia As Integer

        ' Counters start at zero, so a table passed as Nothing adds nothing to the count checks.
        cantidadMaestro = 0 : cantidadHijo1 = 0 : cantidadHijo2 = 0 : cantidadHijo3 = 0 : ultsecuencia = 0
        Try
            ' The Using block closes the connection on every exit path, including the Return
            ' statements and the rethrows, after the commit or rollback has already run.
            Using objconexion2 As DbConnection = objconexion.CreateConnection
                objconexion2.Open()
                ' Every command below is executed with this transaction, so the header update and
                ' all detail batches commit or roll back as one unit.
                objtransaction = objconexion2.BeginTransaction()
                Try

                    ' The header is matched by the list code from BE plus the company code from
                    ' AppSettings. Only descriptive fields, flags, the warehouse and the update
                    ' audit columns change; the key columns stay as they are.
                    sentenciaCabe = "UPDATE cabecera_lista_precios SET " _
                                    & "lista=@lista," _
                                    & "abreviado=@abreviado," _
                                    & "codigo_moneda=@codigo_moneda," _
                                    & "flag_vigente=@flag_vigente," _
                                    & "flag_puntoventa=@flag_puntoventa," _
                                    & "flag_exportacion=@flag_exportacion," _
                                    & "flag_precio_editable=@flag_precio_editable," _
                                    & "flag_descuento_editable=@flag_descuento_editable," _
                                    & "codigo_almacen=@codigo_almacen," _
                                    & "fecha_actualiza=@fecha_actualiza," _
                                    & "usuario_actualiza=@usuario_actualiza," _
                                    & "maquina_actualiza=@maquina_actualiza " _
                                    & "WHERE codigo_lista=@codigo_lista AND " _
                                    & "codigo_empresa=@codigo_empresa"
                    ' The header command is built on the wrapper, not on objconexion2, and it is
                    ' tied to the open connection only when it runs with objtransaction.
                    objcommandcabe = objconexion.GetSqlStringCommand(sentenciaCabe)
                    ' Appending "" turns a Nothing property into an empty string, so these
                    ' parameters send "" to the database instead of NULL. The same pattern is used
                    ' on every parameter below.
                    objconexion.AddInParameter(objcommandcabe, "@lista", DbType.String, BE.lista & "")
                    objconexion.AddInParameter(objcommandcabe, "@abreviado", DbType.String, BE.abreviado & "")
                    objconexion.AddInParameter(objcommandcabe, "@codigo_moneda", DbType.String, BE.codigo_moneda & "")
                    objconexion.AddInParameter(objcommandcabe, "@flag_vigente", DbType.String, BE.flag_vigente & "")
                    objconexion.AddInParameter(objcommandcabe, "@flag_puntoventa", DbType.String, BE.flag_puntoventa & "")
                    objconexion.AddInParameter(objcommandcabe, "@flag_exportacion", DbType.String, BE.flag_exportacion & "")
                    ' Flag_Precio_Editable and flag_precio_editable name the same member, because
                    ' Visual Basic is case-insensitive. The detail statements copy these same
                    ' header flags into every price row they write.
                    objconexion.AddInParameter(objcommandcabe, "@flag_precio_editable", DbType.String, BE.Flag_Precio_Editable & "")
                    objconexion.AddInParameter(objcommandcabe, "@flag_descuento_editable", DbType.String, BE.Flag_Descuento_Editable & "")
                    objconexion.AddInParameter(objcommandcabe, "@codigo_almacen", DbType.String, BE.codigo_almacen & "")
                    ' The update date is passed as the string that Definiciones.MiFecha returns
                    ' for the current time. The detail statements embed the same helper's output
                    ' as text.
                    objconexion.AddInParameter(objcommandcabe, "@fecha_actualiza", DbType.String, Definiciones.MiFecha(Now) & "")
                    ' The acting user comes from the usuario_id application setting, not from BE.
                    ' The same setting fills the audit columns of every detail statement.
                    objconexion.AddInParameter(objcommandcabe, "@usuario_actualiza", DbType.String, System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "")
                    ' The machine name comes from Definiciones.Maquina, which is also called again
                    ' for each detail statement.
                    objconexion.AddInParameter(objcommandcabe, "@maquina_actualiza", DbType.String, Definiciones.Maquina() & "")
                    objconexion.AddInParameter(objcommandcabe, "@codigo_lista", DbType.String, BE.Codigo_Lista & "")
                    ' The codigo_empresa setting scopes this update and every detail statement, so
                    ' one company's lists are never matched by another company's list codes.
                    objconexion.AddInParameter(objcommandcabe, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "")
                    ' CommandTimeout is in seconds, so this value lets the command wait
                    ' practically without limit. Every command in the method uses the same value.
                    objcommandcabe.CommandTimeout = 100000000

                    'proceodo el maestro cabecera
                    If objconexion.ExecuteNonQuery(objcommandcabe, objtransaction) = 1 Then
                        ' Reaching this point requires the header update to affect exactly one
                        ' row. Zero rows (no such list for the company) or more than one skips all
                        ' detail work and falls through to the rollback that returns False. The
                        ' TOP 1 with ORDER BY secuencia DESC returns only the highest sequence
                        ' stored for the list.
                        sentencia = "SELECT TOP 1 secuencia FROM detalle_lista_precios WHERE codigo_lista=@codigo_lista AND codigo_empresa=@codigo_empresa ORDER BY secuencia DESC"
                        objcommand = objconexion.GetSqlStringCommand(sentencia)
                        ' Uses the same list and company values as the header update, so the
                        ' sequence lookup and the new rows refer to the same list.
                        objconexion.AddInParameter(objcommand, "@codigo_lista", DbType.String, BE.Codigo_Lista & "")
                        objconexion.AddInParameter(objcommand, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "")
                        objcommand.CommandTimeout = 100000000
                        ' The reader runs inside the transaction, so it reads through the same
                        ' connection that has just updated the header.
                        Using dr As DbDataReader = objconexion.ExecuteReader(objcommand, objtransaction)
                            ' HasRows tells apart a list that already has detail rows from one
                            ' that has none.
                            If dr.HasRows Then
                                While dr.Read
                                    ' Because of TOP 1 this loop runs at most once. For example,
                                    ' if the highest stored secuencia is 7, ultsecuencia becomes
                                    ' 8; the first added product or generic then gets 8, the next
                                    ' one 9, and so on.
                                    ultsecuencia = dr("secuencia") + 1
                                End While
                            Else
                                ' A list with no detail rows yet starts its numbering at 1.
                                ultsecuencia = 1
                            End If
                            ' The reader must be closed before the next command runs on the same
                            ' connection, because SqlClient allows no second command while a
                            ' reader is still open on a connection without multiple active result
                            ' sets.
                            dr.Close()
                        End Using
                        objcommand.Dispose()

                        ' The three batch strings start empty, so the emptiness tests before
                        ' execution can tell whether any statement was built at all.
                        sentencia = "" : sentenciaDetalleFamilia = "" : sentenciaDetalleTemporada = ""
                        ' A product table passed as Nothing is skipped, and cantidadMaestro stays
                        ' 0.
                        If IsNothing(TablaPro) = False Then
                            'proceso los productos
                            For Each filapro As DataRow In TablaPro.Rows
                                ' This count includes rows in every state, Unchanged ones too,
                                ' although only Added, Deleted and Modified rows produce a
                                ' statement. The check after the batch depends on this count.
                                cantidadMaestro += 1
                                ' Rows are handled by RowState. Unchanged rows fall through every
                                ' case and add nothing to sentencia.
                                Select Case filapro.RowState
                                    Case DataRowState.Added
                                        ' An added product becomes a new detail row keyed by
                                        ' codigo_producto, with codigo_estado '01', both
                                        ' fixed-discount flags set to 'N', and editable flags
                                        ' taken from the header BE, not from the row. If
                                        ' BE.codigo_moneda is "01", row prices are stored as they
                                        ' are and the _me columns get them divided by
                                        ' tipo_cambio_pos. Otherwise the base and _mn columns get
                                        ' the price multiplied by the rate, and the _me column
                                        ' gets the row value. Example: precio_unitario 100 at a
                                        ' rate of 4 gives 100/25/100 with "01", else 400/100/400.
                                        sentencia &= "INSERT INTO detalle_lista_precios (" _
                                                        & "codigo_empresa,codigo_lista," _
                                                        & "secuencia,codigo_producto," _
                                                        & "codigo_estado,flag_precio_editable,flag_descuento_editable," _
                                                        & "precio_unitario," _
                                                        & "porc_descuento,flag_oferta_distribuidor," _
                                                        & "precio_oferta_distribuidor," _
                                                        & "precio_unitario_me," _
                                                        & "precio_unitario_mn," _
                                                        & "precio_oferta_distribuidor_me," _
                                                        & "precio_publico," _
                                                        & "porc_descuento_publico,flag_precio_oferta," _
                                                        & "precio_oferta," _
                                                        & "precio_publico_me," _
                                                        & "precio_oferta_me," _
                                                        & "flag_descuento_publico_fijo,flag_descuento_distribuidor_fijo," _
                                                        & "fecha_creacion,usuario_creacion,maquina_creacion) " _
                                            & "VALUES ('" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "','" & TextoSql(BE.Codigo_Lista) & "'," _
                                                        & "'" & ultsecuencia & "','" & TextoSql(filapro("codigo")) & "'," _
                                                        & "'01','" & TextoSql(BE.Flag_Precio_Editable) & "','" & TextoSql(BE.Flag_Descuento_Editable) & "'," _
                                                        & "" _
                                                        & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_unitario") & "'", "'" & filapro("precio_unitario") * System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'") _
                                                        & "," _
                                                        & "'" & filapro("porc_descuento") & "','" & TextoSql(filapro("flag_oferta_distribuidor")) & "'," _
                                                        & "" _
                                                        & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_oferta_distribuidor") & "'", "'" & filapro("precio_oferta_distribuidor") * System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'") _
                                                        & "," _
                                                        & "" _
                                                        & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_unitario") / System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'", "'" & filapro("precio_unitario") & "'") _
                                                        & "," _
                                                        & "" _
                                                        & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_unitario") & "'", "'" & filapro("precio_unitario") * System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'") _
                                                        & "," _
                                                        & "" _
                                                        & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_oferta_distribuidor") / System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'", "'" & filapro("precio_oferta_distribuidor") & "'") _
                                                        & "," _
                                                        & "" _
                                                        & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_publico") & "'", "'" & filapro("precio_publico") * System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'") _
                                                        & "," _
                                                        & "'" & filapro("porc_descuento_publico") & "','" & TextoSql(filapro("flag_precio_oferta")) & "'," _
                                                        & "" _
                                                        & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_oferta") & "'", "'" & filapro("precio_oferta") * System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'") _
                                                        & "," _
                                                        & "" _
                                                        & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_publico") / System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'", "'" & filapro("precio_publico") & "'") _
                                                        & "," _
                                                        & "" _
                                                        & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_oferta") / System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'", "'" & filapro("precio_oferta") & "'") _
                                                        & "," _
                                                        & "'N','N'," _
                                                        & "'" & Definiciones.MiFecha(Now) & "','" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina() & "'); "
                                        ' Only added rows use up a sequence number. The counter is
                                        ' shared with the generics loop, so generics continue the
                                        ' numbering after the last product.
                                        ultsecuencia += 1
                                    ' A deleted row's field values cannot be read through its
                                    ' current version, which is why the next line restores the row
                                    ' before reading it.
                                    Case DataRowState.Deleted
                                        ' RejectChanges brings back the row's original values, so
                                        ' filapro("codigo") can be read for the DELETE statement.
                                        filapro.RejectChanges()
                                        ' The DELETE matches on company, list and product code,
                                        ' not on secuencia, so every detail row of that product in
                                        ' this list is removed. A single statement can therefore
                                        ' affect more than one row.
                                        sentencia &= "DELETE FROM detalle_lista_precios " _
                                                    & "WHERE codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND " _
                                                    & "codigo_lista='" & TextoSql(BE.Codigo_Lista) & "' AND codigo_producto='" & TextoSql(filapro("codigo")) & "'; "
                                        ' Marking the row deleted again leaves the table in the
                                        ' state the caller passed in, with the deletion still
                                        ' pending in the DataTable.
                                        filapro.Delete()
                                    ' A modified product rewrites every price column using the
                                    ' same currency rule as the insert. It copies the editable
                                    ' flags from BE and stamps the update audit columns. The row
                                    ' is matched by product code; secuencia and the creation
                                    ' columns are left unchanged.
                                    Case DataRowState.Modified
                                        sentencia &= "UPDATE detalle_lista_precios SET " _
                                                    & "flag_precio_editable='" & TextoSql(BE.flag_precio_editable) & "'," _
                                                    & "flag_descuento_editable='" & TextoSql(BE.flag_descuento_editable) & "'," _
                                                    & "precio_unitario=" _
                                                    & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_unitario") & "'", "'" & filapro("precio_unitario") * System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'") _
                                                    & "," _
                                                    & "porc_descuento='" & filapro("porc_descuento") & "'," _
                                                    & "flag_oferta_distribuidor='" & TextoSql(filapro("flag_oferta_distribuidor")) & "'," _
                                                    & "precio_oferta_distribuidor=" _
                                                    & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_oferta_distribuidor") & "'", "'" & filapro("precio_oferta_distribuidor") * System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'") _
                                                    & "," _
                                                    & "precio_unitario_me=" _
                                                    & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_unitario") / System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'", "'" & filapro("precio_unitario") & "'") _
                                                    & "," _
                                                    & "precio_unitario_mn=" _
                                                    & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_unitario") & "'", "'" & filapro("precio_unitario") * System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'") _
                                                    & "," _
                                                    & "precio_oferta_distribuidor_me=" _
                                                    & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_oferta_distribuidor") / System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'", "'" & filapro("precio_oferta_distribuidor") & "'") _
                                                    & "," _
                                                    & "precio_publico=" _
                                                    & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_publico") & "'", "'" & filapro("precio_publico") * System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'") _
                                                    & "," _
                                                    & "porc_descuento_publico='" & filapro("porc_descuento_publico") & "'," _
                                                    & "flag_precio_oferta='" & TextoSql(filapro("flag_precio_oferta")) & "'," _
                                                    & "precio_oferta=" _
                                                    & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_oferta") & "'", "'" & filapro("precio_oferta") * System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'") _
                                                    & "," _
                                                    & "precio_publico_me=" _
                                                    & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_publico") / System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'", "'" & filapro("precio_publico") & "'") _
                                                    & "," _
                                                    & "precio_oferta_me=" _
                                                    & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_oferta") / System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'", "'" & filapro("precio_oferta") & "'") _
                                                    & "," _
                                                    & "fecha_actualiza='" & Definiciones.MiFecha(Now) & "'," _
                                                    & "usuario_actualiza='" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "'," _
                                                    & "maquina_actualiza='" & Definiciones.Maquina() & "' " _
                                                    & "WHERE codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND " _
                                                    & "codigo_lista='" & TextoSql(BE.Codigo_Lista) & "' AND codigo_producto='" & TextoSql(filapro("codigo")) & "'; "
                                End Select
                            Next
                        End If

                        ' Generic rows follow the product logic exactly, except that their code
                        ' goes into codigo_generico instead of codigo_producto. Their statements
                        ' are appended to the same sentencia batch.
                        If IsNothing(TablaGen) = False Then
                            'proceso los genericos
                            For Each filapro As DataRow In TablaGen.Rows
                                ' Counted in every state, like products. The check after the batch
                                ' adds this count to cantidadMaestro.
                                cantidadHijo1 += 1
                                Select Case filapro.RowState
                                    Case DataRowState.Added
                                        ' Same column list, fixed values and currency rule as the
                                        ' product insert. filapro("codigo") is written to
                                        ' codigo_generico, and secuencia continues from the value
                                        ' left by the products loop.
                                        sentencia &= "INSERT INTO detalle_lista_precios (" _
                                                        & "codigo_empresa,codigo_lista," _
                                                        & "secuencia,codigo_generico," _
                                                        & "codigo_estado,flag_precio_editable,flag_descuento_editable," _
                                                        & "precio_unitario," _
                                                        & "porc_descuento,flag_oferta_distribuidor," _
                                                        & "precio_oferta_distribuidor," _
                                                        & "precio_unitario_me," _
                                                        & "precio_unitario_mn," _
                                                        & "precio_oferta_distribuidor_me," _
                                                        & "precio_publico," _
                                                        & "porc_descuento_publico,flag_precio_oferta," _
                                                        & "precio_oferta," _
                                                        & "precio_publico_me," _
                                                        & "precio_oferta_me," _
                                                        & "flag_descuento_publico_fijo,flag_descuento_distribuidor_fijo," _
                                                        & "fecha_creacion,usuario_creacion,maquina_creacion) " _
                                            & "VALUES ('" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "','" & TextoSql(BE.Codigo_Lista) & "'," _
                                                        & "'" & ultsecuencia & "','" & TextoSql(filapro("codigo")) & "'," _
                                                        & "'01','" & TextoSql(BE.Flag_Precio_Editable) & "','" & TextoSql(BE.Flag_Descuento_Editable) & "'," _
                                                        & "" _
                                                        & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_unitario") & "'", "'" & filapro("precio_unitario") * System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'") _
                                                        & "," _
                                                        & "'" & filapro("porc_descuento") & "','" & TextoSql(filapro("flag_oferta_distribuidor")) & "'," _
                                                        & "" _
                                                        & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_oferta_distribuidor") & "'", "'" & filapro("precio_oferta_distribuidor") * System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'") _
                                                        & "," _
                                                        & "" _
                                                        & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_unitario") / System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'", "'" & filapro("precio_unitario") & "'") _
                                                        & "," _
                                                        & "" _
                                                        & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_unitario") & "'", "'" & filapro("precio_unitario") * System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'") _
                                                        & "," _
                                                        & "" _
                                                        & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_oferta_distribuidor") / System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'", "'" & filapro("precio_oferta_distribuidor") & "'") _
                                                        & "," _
                                                        & "" _
                                                        & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_publico") & "'", "'" & filapro("precio_publico") * System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'") _
                                                        & "," _
                                                        & "'" & filapro("porc_descuento_publico") & "','" & TextoSql(filapro("flag_precio_oferta")) & "'," _
                                                        & "" _
                                                        & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_oferta") & "'", "'" & filapro("precio_oferta") * System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'") _
                                                        & "," _
                                                        & "" _
                                                        & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_publico") / System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'", "'" & filapro("precio_publico") & "'") _
                                                        & "," _
                                                        & "" _
                                                        & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_oferta") / System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'", "'" & filapro("precio_oferta") & "'") _
                                                        & "," _
                                                        & "'N','N'," _
                                                        & "'" & Definiciones.MiFecha(Now) & "','" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina() & "'); "
                                        ' Generics share the same running sequence, so products
                                        ' and generics added in one call never receive the same
                                        ' secuencia from this method.
                                        ultsecuencia += 1
                                    Case DataRowState.Deleted
                                        filapro.RejectChanges()
                                        ' Removes every detail row of this list whose
                                        ' codigo_generico matches, whatever its secuencia.
                                        sentencia &= "DELETE FROM detalle_lista_precios " _
                                                    & "WHERE codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND " _
                                                    & "codigo_lista='" & TextoSql(BE.Codigo_Lista) & "' AND codigo_generico='" & TextoSql(filapro("codigo")) & "'; "
                                        ' Puts the row back into the Deleted state after its code
                                        ' has been read.
                                        filapro.Delete()
                                    Case DataRowState.Modified
                                        ' Same update as for modified products, but matched on
                                        ' codigo_generico.
                                        sentencia &= "UPDATE detalle_lista_precios SET " _
                                                    & "flag_precio_editable='" & TextoSql(BE.flag_precio_editable) & "'," _
                                                    & "flag_descuento_editable='" & TextoSql(BE.flag_descuento_editable) & "'," _
                                                    & "precio_unitario=" _
                                                    & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_unitario") & "'", "'" & filapro("precio_unitario") * System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'") _
                                                    & "," _
                                                    & "porc_descuento='" & filapro("porc_descuento") & "'," _
                                                    & "flag_oferta_distribuidor='" & TextoSql(filapro("flag_oferta_distribuidor")) & "'," _
                                                    & "precio_oferta_distribuidor=" _
                                                    & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_oferta_distribuidor") & "'", "'" & filapro("precio_oferta_distribuidor") * System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'") _
                                                    & "," _
                                                    & "precio_unitario_me=" _
                                                    & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_unitario") / System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'", "'" & filapro("precio_unitario") & "'") _
                                                    & "," _
                                                    & "precio_unitario_mn=" _
                                                    & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_unitario") & "'", "'" & filapro("precio_unitario") * System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'") _
                                                    & "," _
                                                    & "precio_oferta_distribuidor_me=" _
                                                    & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_oferta_distribuidor") / System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'", "'" & filapro("precio_oferta_distribuidor") & "'") _
                                                    & "," _
                                                    & "precio_publico=" _
                                                    & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_publico") & "'", "'" & filapro("precio_publico") * System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'") _
                                                    & "," _
                                                    & "porc_descuento_publico='" & filapro("porc_descuento_publico") & "'," _
                                                    & "flag_precio_oferta='" & TextoSql(filapro("flag_precio_oferta")) & "'," _
                                                    & "precio_oferta=" _
                                                    & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_oferta") & "'", "'" & filapro("precio_oferta") * System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'") _
                                                    & "," _
                                                    & "precio_publico_me=" _
                                                    & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_publico") / System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'", "'" & filapro("precio_publico") & "'") _
                                                    & "," _
                                                    & "precio_oferta_me=" _
                                                    & IIf(BE.codigo_moneda = "01", "'" & filapro("precio_oferta") / System.Configuration.ConfigurationManager.AppSettings("tipo_cambio_pos") & "'", "'" & filapro("precio_oferta") & "'") _
                                                    & "," _
                                                    & "fecha_actualiza='" & Definiciones.MiFecha(Now) & "'," _
                                                    & "usuario_actualiza='" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "'," _
                                                    & "maquina_actualiza='" & Definiciones.Maquina() & "' " _
                                                    & "WHERE codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND " _
                                                    & "codigo_lista='" & TextoSql(BE.Codigo_Lista) & "' AND codigo_generico='" & TextoSql(filapro("codigo")) & "'; "
                                End Select
                            Next
                        End If

                        ' Line discounts go into their own batch and table, keyed by the pair of
                        ' codigo_categoria and codigo_linea within the list.
                        If IsNothing(TablaLinea) = False Then
                            'proceso las lineas
                            For Each filafam As DataRow In TablaLinea.Rows
                                cantidadHijo2 += 1
                                Select Case filafam.RowState
                                    Case DataRowState.Added
                                        ' An added line stores only the two discount percentages
                                        ' and the creation audit columns. There is no sequence
                                        ' number and no currency conversion for these rows.
                                        sentenciaDetalleFamilia &= "INSERT INTO lista_precios_descuentos_linea (" _
                                                                        & "codigo_empresa,codigo_lista," _
                                                                        & "codigo_categoria,codigo_linea," _
                                                                        & "porc_descuento,porc_descuento_publico," _
                                                                        & "fecha_creacion,usuario_creacion,maquina_creacion) " _
                                                                        & "VALUES ('" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "','" & TextoSql(BE.Codigo_Lista) & "'," _
                                                                        & "'" & TextoSql(filafam("codigo_categoria")) & "','" & TextoSql(filafam("codigo_linea")) & "'," _
                                                                        & "'" & filafam("porc_descuento") & "'," _
                                                                        & "'" & filafam("porc_descuento_publico") & "'," _
                                                                        & "'" & Definiciones.MiFecha(Now) & "','" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina() & "'); "
                                    Case DataRowState.Deleted
                                        filafam.RejectChanges()
                                        ' The delete needs both codigo_categoria and codigo_linea,
                                        ' because together they identify one line discount in the
                                        ' list.
                                        sentenciaDetalleFamilia &= "DELETE FROM lista_precios_descuentos_linea " _
                                                            & "WHERE codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND " _
                                                            & "codigo_lista='" & TextoSql(BE.Codigo_Lista) & "' AND " _
                                                            & "codigo_categoria='" & TextoSql(filafam("codigo_categoria")) & "' AND codigo_linea='" & TextoSql(filafam("codigo_linea")) & "'; "
                                        filafam.Delete()
                                    Case DataRowState.Modified
                                        ' A modified line changes only its two percentages and the
                                        ' update audit columns. The category and line key is used
                                        ' only in the WHERE clause.
                                        sentenciaDetalleFamilia &= "UPDATE lista_precios_descuentos_linea SET " _
                                                      & "porc_descuento='" & filafam("porc_descuento") & "'," _
                                                      & "porc_descuento_publico='" & filafam("porc_descuento_publico") & "'," _
                                                      & "fecha_actualiza='" & Definiciones.MiFecha(Now) & "'," _
                                                      & "usuario_actualiza='" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "'," _
                                                      & "maquina_actualiza='" & Definiciones.Maquina() & "' " _
                                                      & "WHERE codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND " _
                                                      & "codigo_lista='" & TextoSql(BE.Codigo_Lista) & "' AND " _
                                                            & "codigo_categoria='" & TextoSql(filafam("codigo_categoria")) & "' AND codigo_linea='" & TextoSql(filafam("codigo_linea")) & "'; "
                                End Select
                            Next
                        End If

                        ' Seasons get their own batch. Each row only links a codigotemporada to
                        ' the list.
                        If IsNothing(TablaTemp) = False Then
                            'proceso las temporadas
                            For Each filatemp As DataRow In TablaTemp.Rows
                                cantidadHijo3 += 1
                                ' Only the Added and Deleted cases exist here, so a Modified or
                                ' Unchanged season row builds no statement but is still counted.
                                Select Case filatemp.RowState
                                    Case DataRowState.Added
                                        ' The insert stores only company, list and season code,
                                        ' with no audit columns.
                                        sentenciaDetalleTemporada &= "INSERT INTO lista_precios_descuentos_temporada (" _
                                                                        & "codigo_empresa,codigo_lista," _
                                                                        & "codigotemporada) " _
                                            & "VALUES ('" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "','" & TextoSql(BE.Codigo_Lista) & "'," _
                                                        & "'" & TextoSql(filatemp("codigotemporada")) & "'); "
                                    Case DataRowState.Deleted
                                        ' Same pattern as the other tables: restore the row, read
                                        ' codigotemporada, then delete it again.
                                        filatemp.RejectChanges()
                                        sentenciaDetalleTemporada &= "DELETE FROM lista_precios_descuentos_temporada " _
                                                            & "WHERE codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND " _
                                                            & "codigo_lista='" & TextoSql(BE.Codigo_Lista) & "' AND " _
                                                            & "codigotemporada='" & TextoSql(filatemp("codigotemporada")) & "'; "
                                        ' Puts the season row back into the Deleted state once the
                                        ' DELETE text has been built.
                                        filatemp.Delete()
                                End Select
                            Next
                        End If

                        ' cont stays 0 when no product or generic statement was built, so an empty
                        ' batch is never sent.
                        cont = 0
                        If sentencia <> "" Then
                            ' All product and generic INSERT, UPDATE and DELETE statements,
                            ' separated by semicolons, are sent as one command. ExecuteNonQuery
                            ' then returns the total rows affected by all of them.
                            objcommand = objconexion.GetSqlStringCommand(sentencia)
                            objcommand.CommandTimeout = 100000000
                            cont = objconexion.ExecuteNonQuery(objcommand, objtransaction)
                        End If

                        ' The batch must affect at least as many rows as were counted in both
                        ' tables. Example: three product rows (two Added, one Modified) and one
                        ' Deleted generic give 4; a batch touching one row each returns 4 and
                        ' passes. With both tables empty or Nothing, 0 >= 0 passes and the method
                        ' goes on to the line discounts.
                        If cont >= cantidadMaestro + cantidadHijo1 Then
                            conthijoLine = 0
                            ' The line batch runs only when at least one line row produced a
                            ' statement; otherwise conthijoLine stays 0.
                            If sentenciaDetalleFamilia <> "" Then
                                objcommandcabe2 = objconexion.GetSqlStringCommand(sentenciaDetalleFamilia)
                                objcommandcabe2.CommandTimeout = 100000000
                                ' The line statements run in the same transaction, after the
                                ' detail batch has passed its check.
                                conthijoLine = objconexion.ExecuteNonQuery(objcommandcabe2, objtransaction)
                            End If
                            ' Here the match must be exact. For example, two Added lines and one
                            ' Deleted line give cantidadHijo2 = 3, so the batch must report
                            ' exactly 3 affected rows.
                            If conthijoLine = cantidadHijo2 Then
                                conthijoTemp = 0
                                ' With no season statements, conthijoTemp stays 0, which passes
                                ' only if TablaTemp had no rows or was Nothing.
                                If sentenciaDetalleTemporada <> "" Then
                                    objcommandcabe3 = objconexion.GetSqlStringCommand(sentenciaDetalleTemporada)
                                    objcommandcabe3.CommandTimeout = 100000000
                                    ' The season batch is the last command run inside the
                                    ' transaction.
                                    conthijoTemp = objconexion.ExecuteNonQuery(objcommandcabe3, objtransaction)
                                End If
                                ' Again an exact match. Only Added and Deleted season rows produce
                                ' statements, so any other row in TablaTemp leaves the count short
                                ' and leads to the rollback below.
                                If conthijoTemp = cantidadHijo3 Then

                                    ' The commit happens only here, after the header and all three
                                    ' batches have passed their checks. This is the only path that
                                    ' returns True.
                                    objtransaction.Commit()
                                    Return True
                                End If
                            End If
                        End If

                    End If

                    ' Reached when the header update did not affect exactly one row or when any
                    ' count check failed. Statements that already ran inside the transaction are
                    ' undone.
                    objtransaction.Rollback()
                    Return False
                Catch ex As Exception
                    ' Any exception raised while building or running the statements rolls back the
                    ' transaction before the rethrow. The new Exception keeps only the message,
                    ' not the original type or stack trace.
                    objtransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' The outer handler also catches failures to open the connection or start the
            ' transaction. It wraps the inner rethrow once more, with the message unchanged.
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
