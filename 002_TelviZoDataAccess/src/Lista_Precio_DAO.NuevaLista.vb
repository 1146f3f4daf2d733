Imports System.Configuration
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class Lista_Precio_DAO


    ''' <summary>
    ''' Creates a new price list in one local transaction: it picks the next code, inserts the
    ''' header, then runs up to three batches of INSERTs built from the four tables. It returns True
    ''' only after a commit and False after a rollback when a row count does not match. Any
    ''' exception rolls back and is rethrown. Each of the four tables may be Nothing, and Nothing
    ''' adds no rows for that part.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Lista_Precio_BE, ByVal TablaPro As DataTable, ByVal TablaGen As DataTable, ByVal TablaLinea As DataTable, ByVal TablaTemp As DataTable) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd, cmd1, cmd2, cmd3 As System.Data.Common.DbCommand
        ' Starts at 0 and is always replaced by the code read under lock (max + 1, or 1). This
        ' value is then written into the header and into every child row.
        Dim codigo As Integer = 0
        Dim lineasPro As Integer = 0
        Dim lineasGen As Integer = 0
        Dim lineasLinea As Integer = 0
        Dim lineasTemp As Integer = 0
        ' Numbers the secuencia column across product and generic rows together, so it is not
        ' reset between the two tables.
        Dim cantidad As Integer = 0
        Try
            Using cnx As DbConnection = db.CreateConnection
                cnx.Open()
                Dim tx As DbTransaction = cnx.BeginTransaction
                Try
                    Dim Str As String
                    ' UPDLOCK with HOLDLOCK keeps the lock on the read range until commit or
                    ' rollback. A second caller running the same query in its own transaction
                    ' waits here, so two lists of the same company cannot both take the same next
                    ' code.
                    Str = "SELECT TOP 1 codigo_lista FROM cabecera_lista_precios WITH (UPDLOCK, HOLDLOCK) WHERE codigo_empresa=@codigo_empresa ORDER BY codigo_lista DESC"
                    cmd = db.GetSqlStringCommand(Str)
                    cmd.CommandTimeout = 100000000
                    ' A missing codigo_empresa setting becomes an empty string here rather than
                    ' Nothing. The same coalescing is used for every header parameter below.
                    db.AddInParameter(cmd, "@codigo_empresa", DbType.String, If(ConfigurationManager.AppSettings("codigo_empresa"), ""))
                    Using dr As DbDataReader = db.ExecuteReader(cmd, tx)
                        ' With no existing list for the company, numbering starts at 1. Otherwise
                        ' TOP 1 yields a single row, so the loop runs once. For example, a highest
                        ' code of 41 gives 42.
                        If dr.HasRows Then
                            While dr.Read
                                codigo = dr.Item("codigo_lista") + 1
                            End While
                        Else
                            codigo = 1
                        End If
                        ' The reader is closed before the next command runs on the same connection
                        ' and transaction. A connection with an open data reader cannot execute
                        ' another command.
                        dr.Close()
                    End Using
                    cmd.Dispose()

                    Str = ""
                    ' The header fixes codigo_estado to '01' and flag_precio_imponible,
                    ' flag_autorizado and flag_generico to 'N'. All the other columns come from
                    ' BE, configuration, MiFecha(Now) or Maquina().
                    Str = "INSERT INTO cabecera_lista_precios " & _
                            "(codigo_empresa,codigo_lista,lista,abreviado,codigo_estado," & _
                            "flag_precio_imponible,flag_autorizado,flag_generico," & _
                            "codigo_moneda,flag_vigente,flag_precio_editable,flag_descuento_editable,flag_puntoventa,flag_exportacion,codigo_almacen," & _
                            "fecha_creacion,usuario_creacion,maquina_creacion) " & _
                            "VALUES (@codigo_empresa,@codigo_lista," & _
                            "@lista,@abreviado,'01','N','N','N'," & _
                            "@codigo_moneda,@flag_vigente,@flag_precio_editable," & _
                            "@flag_descuento_editable,@flag_puntoventa,@flag_exportacion,@codigo_almacen,@fecha_creacion,@usuario_creacion,@maquina_creacion)"

                    ' These hold three separate batches. STR1 holds the detail lines for products
                    ' and generics, STR2 the line discounts and STR3 the seasons. Each batch is
                    ' sent as one command so its total row count can be checked.
                    Dim STR1 As String = ""
                    Dim STR2 As String = ""
                    Dim STR3 As String = ""

                    cmd = db.GetSqlStringCommand(Str)
                    cmd.CommandTimeout = 100000000
                    db.AddInParameter(cmd, "@codigo_empresa", DbType.String, If(ConfigurationManager.AppSettings("codigo_empresa"), ""))
                    ' The integer code is sent as text, the same way the child INSERTs below write
                    ' it inside quotes.
                    db.AddInParameter(cmd, "@codigo_lista", DbType.String, CStr(codigo))
                    db.AddInParameter(cmd, "@lista", DbType.String, If(BE.Lista, ""))
                    db.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                    db.AddInParameter(cmd, "@codigo_moneda", DbType.String, If(BE.Codigo_Moneda, ""))
                    db.AddInParameter(cmd, "@flag_vigente", DbType.String, If(BE.Flag_Vigente, ""))
                    db.AddInParameter(cmd, "@flag_precio_editable", DbType.String, If(BE.Flag_Precio_Editable, ""))
                    db.AddInParameter(cmd, "@flag_descuento_editable", DbType.String, If(BE.Flag_Descuento_Editable, ""))
                    db.AddInParameter(cmd, "@flag_puntoventa", DbType.String, If(BE.Flag_PuntoVenta, ""))
                    db.AddInParameter(cmd, "@flag_exportacion", DbType.String, If(BE.Flag_Exportacion, ""))
                    db.AddInParameter(cmd, "@codigo_almacen", DbType.String, If(BE.Codigo_Almacen, ""))
                    db.AddInParameter(cmd, "@fecha_creacion", DbType.String, If(MiFecha(Now), ""))
                    db.AddInParameter(cmd, "@usuario_creacion", DbType.String, If(ConfigurationManager.AppSettings("usuario_id"), ""))
                    db.AddInParameter(cmd, "@maquina_creacion", DbType.String, If(Maquina(), ""))
                    ' The children are built only if the header insert reports exactly one row.
                    ' Any other count skips straight to the rollback and the False result below.
                    If db.ExecuteNonQuery(cmd, tx) = 1 Then

                        ' Each product row becomes one detail line keyed by codigo_producto. For
                        ' example, 3 products and 2 generics give secuencia 1 to 3 for the
                        ' products and 4 to 5 for the generics.
                        If Not IsNothing(TablaPro) Then
                            For Each fila As DataRow In TablaPro.Rows
                                cantidad += 1
                                lineasPro += 1
                                ' Prices depend on the list currency. With Codigo_Moneda "01" and
                                ' tipo_cambio_pos 3.5, a price of 7 stores precio_unitario 7, _mn
                                ' 7 and _me 2. With any other code, a price of 2 stores
                                ' precio_unitario 7, _mn 7 and _me 2. IIf evaluates both branches,
                                ' so tipo_cambio_pos is parsed and used in arithmetic for every
                                ' row whatever the currency. Both fixed-discount flags are set to
                                ' 'N'.
                                STR1 = STR1 & "INSERT INTO detalle_lista_precios (" & _
                                            "codigo_empresa,codigo_lista," & _
                                            "secuencia,codigo_producto," & _
                                            "codigo_estado,flag_precio_editable,flag_descuento_editable," & _
                                            "precio_unitario," & _
                                            "porc_descuento,flag_oferta_distribuidor," & _
                                            "precio_oferta_distribuidor," & _
                                            "precio_unitario_me," & _
                                            "precio_unitario_mn," & _
                                            "precio_oferta_distribuidor_me," & _
                                            "precio_publico," & _
                                            "porc_descuento_publico,flag_precio_oferta," & _
                                            "precio_oferta," & _
                                            "precio_publico_me," & _
                                            "precio_oferta_me," & _
                                            "flag_descuento_publico_fijo,flag_descuento_distribuidor_fijo," & _
                                            "fecha_creacion,usuario_creacion,maquina_creacion) " & _
                                            "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & codigo & "'," & _
                                            "'" & cantidad & "','" & TextoSql(fila("codigo")) & "'," & _
                                            "'01','" & TextoSql(BE.Flag_Precio_Editable) & "','" & TextoSql(BE.Flag_Descuento_Editable) & "'," & _
                                            "" & IIf(BE.Codigo_Moneda = "01", "'" & NumeroSql(fila("precio_unitario")) & "'", "'" & NumeroSql(fila("precio_unitario") * ConfigurationManager.AppSettings("tipo_cambio_pos")) & "'") & "," & _
                                            "'" & NumeroSql(fila("porc_descuento")) & "','" & TextoSql(fila("flag_oferta_distribuidor")) & "'," & _
                                            "" & IIf(BE.Codigo_Moneda = "01", "'" & NumeroSql(fila("precio_oferta_distribuidor")) & "'", "'" & NumeroSql(fila("precio_oferta_distribuidor") * ConfigurationManager.AppSettings("tipo_cambio_pos")) & "'") & "," & _
                                            "" & IIf(BE.Codigo_Moneda = "01", "'" & NumeroSql(fila("precio_unitario") / ConfigurationManager.AppSettings("tipo_cambio_pos")) & "'", "'" & NumeroSql(fila("precio_unitario")) & "'") & "," & _
                                            "" & IIf(BE.Codigo_Moneda = "01", "'" & NumeroSql(fila("precio_unitario")) & "'", "'" & NumeroSql(fila("precio_unitario") * ConfigurationManager.AppSettings("tipo_cambio_pos")) & "'") & "," & _
                                            "" & IIf(BE.Codigo_Moneda = "01", "'" & NumeroSql(fila("precio_oferta_distribuidor") / ConfigurationManager.AppSettings("tipo_cambio_pos")) & "'", "'" & NumeroSql(fila("precio_oferta_distribuidor")) & "'") & "," & _
                                            "" & IIf(BE.Codigo_Moneda = "01", "'" & NumeroSql(fila("precio_publico")) & "'", "'" & NumeroSql(fila("precio_publico") * ConfigurationManager.AppSettings("tipo_cambio_pos")) & "'") & "," & _
                                            "'" & NumeroSql(fila("porc_descuento_publico")) & "','" & TextoSql(fila("flag_precio_oferta")) & "'," & _
                                            "" & IIf(BE.Codigo_Moneda = "01", "'" & NumeroSql(fila("precio_oferta")) & "'", "'" & NumeroSql(fila("precio_oferta") * ConfigurationManager.AppSettings("tipo_cambio_pos")) & "'") & "," & _
                                            "" & IIf(BE.Codigo_Moneda = "01", "'" & NumeroSql(fila("precio_publico") / ConfigurationManager.AppSettings("tipo_cambio_pos")) & "'", "'" & NumeroSql(fila("precio_publico")) & "'") & "," & _
                                            "" & IIf(BE.Codigo_Moneda = "01", "'" & NumeroSql(fila("precio_oferta") / ConfigurationManager.AppSettings("tipo_cambio_pos")) & "'", "'" & NumeroSql(fila("precio_oferta")) & "'") & "," & _
                                            "'N','N'," & _
                                            "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'); "

                            Next
                        End If


                        ' Generic rows produce the same INSERT as product rows, except that the
                        ' code goes into codigo_generico. They also continue the shared secuencia
                        ' count and are counted separately in lineasGen.
                        If Not IsNothing(TablaGen) Then
                            For Each fila As DataRow In TablaGen.Rows
                                cantidad += 1
                                lineasGen += 1
                                STR1 = STR1 & "INSERT INTO detalle_lista_precios (" & _
                                                "codigo_empresa,codigo_lista," & _
                                                "secuencia,codigo_generico," & _
                                                "codigo_estado,flag_precio_editable,flag_descuento_editable," & _
                                                "precio_unitario," & _
                                                "porc_descuento,flag_oferta_distribuidor," & _
                                                "precio_oferta_distribuidor," & _
                                                "precio_unitario_me," & _
                                                "precio_unitario_mn," & _
                                                "precio_oferta_distribuidor_me," & _
                                                "precio_publico," & _
                                                "porc_descuento_publico,flag_precio_oferta," & _
                                                "precio_oferta," & _
                                                "precio_publico_me," & _
                                                "precio_oferta_me," & _
                                                "flag_descuento_publico_fijo,flag_descuento_distribuidor_fijo," & _
                                                "fecha_creacion,usuario_creacion,maquina_creacion) " & _
                                              "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & codigo & "'," & _
                                              "'" & cantidad & "','" & TextoSql(fila("codigo")) & "'," & _
                                              "'01','" & TextoSql(BE.Flag_Precio_Editable) & "','" & TextoSql(BE.Flag_Descuento_Editable) & "'," & _
                                              "" & IIf(BE.Codigo_Moneda = "01", "'" & NumeroSql(fila("precio_unitario")) & "'", "'" & NumeroSql(fila("precio_unitario") * ConfigurationManager.AppSettings("tipo_cambio_pos")) & "'") & "," & _
                                              "'" & NumeroSql(fila("porc_descuento")) & "','" & TextoSql(fila("flag_oferta_distribuidor")) & "'," & _
                                              "" & IIf(BE.Codigo_Moneda = "01", "'" & NumeroSql(fila("precio_oferta_distribuidor")) & "'", "'" & NumeroSql(fila("precio_oferta_distribuidor") * ConfigurationManager.AppSettings("tipo_cambio_pos")) & "'") & "," & _
                                              "" & IIf(BE.Codigo_Moneda = "01", "'" & NumeroSql(fila("precio_unitario") / ConfigurationManager.AppSettings("tipo_cambio_pos")) & "'", "'" & NumeroSql(fila("precio_unitario")) & "'") & "," & _
                                              "" & IIf(BE.Codigo_Moneda = "01", "'" & NumeroSql(fila("precio_unitario")) & "'", "'" & NumeroSql(fila("precio_unitario") * ConfigurationManager.AppSettings("tipo_cambio_pos")) & "'") & "," & _
                                              "" & IIf(BE.Codigo_Moneda = "01", "'" & NumeroSql(fila("precio_oferta_distribuidor") / ConfigurationManager.AppSettings("tipo_cambio_pos")) & "'", "'" & NumeroSql(fila("precio_oferta_distribuidor")) & "'") & "," & _
                                              "" & IIf(BE.Codigo_Moneda = "01", "'" & NumeroSql(fila("precio_publico")) & "'", "'" & NumeroSql(fila("precio_publico") * ConfigurationManager.AppSettings("tipo_cambio_pos")) & "'") & "," & _
                                              "'" & NumeroSql(fila("porc_descuento_publico")) & "','" & TextoSql(fila("flag_precio_oferta")) & "'," & _
                                              "" & IIf(BE.Codigo_Moneda = "01", "'" & NumeroSql(fila("precio_oferta")) & "'", "'" & NumeroSql(fila("precio_oferta") * ConfigurationManager.AppSettings("tipo_cambio_pos")) & "'") & "," & _
                                              "" & IIf(BE.Codigo_Moneda = "01", "'" & NumeroSql(fila("precio_publico") / ConfigurationManager.AppSettings("tipo_cambio_pos")) & "'", "'" & NumeroSql(fila("precio_publico")) & "'") & "," & _
                                              "" & IIf(BE.Codigo_Moneda = "01", "'" & NumeroSql(fila("precio_oferta") / ConfigurationManager.AppSettings("tipo_cambio_pos")) & "'", "'" & NumeroSql(fila("precio_oferta")) & "'") & "," & _
                                              "'N','N'," & _
                                              "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'); "
                            Next
                        End If


                        ' Line discounts copy their percentages unchanged, with no currency
                        ' conversion. They take no secuencia.
                        If Not IsNothing(TablaLinea) Then
                            For Each fila As DataRow In TablaLinea.Rows
                                lineasLinea += 1
                                STR2 = STR2 & "INSERT INTO lista_precios_descuentos_linea (" & _
                                              "codigo_empresa,codigo_lista," & _
                                              "codigo_categoria,codigo_linea," & _
                                              "porc_descuento,porc_descuento_publico," & _
                                              "fecha_creacion,usuario_creacion,maquina_creacion) " & _
                                              "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & codigo & "'," & _
                                              "'" & TextoSql(fila("codigo_categoria")) & "','" & TextoSql(fila("codigo_linea")) & "'," & _
                                              "'" & NumeroSql(fila("porc_descuento")) & "','" & NumeroSql(fila("porc_descuento_publico")) & "'," & _
                                              "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'); "
                            Next
                        End If


                        ' Season rows store only the company, the new list code and
                        ' codigotemporada.
                        If Not IsNothing(TablaTemp) Then
                            For Each fila As DataRow In TablaTemp.Rows
                                lineasTemp += 1
                                STR3 = STR3 & "INSERT INTO lista_precios_descuentos_temporada (" & _
                                                "codigo_empresa,codigo_lista," & _
                                                "codigotemporada) " & _
                                                "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & codigo & "'," & _
                                                "'" & TextoSql(fila("codigotemporada")) & "'); "
                            Next
                        End If


                        ' ExecuteNonQuery on a multi-statement batch returns the total rows
                        ' affected by all its INSERTs. That total is compared with the number of
                        ' statements built. An empty batch is not run, so its count stays 0 and
                        ' matches an empty or Nothing table.
                        Dim respuesta1 As Integer = 0
                        If STR1 <> "" Then
                            cmd1 = db.GetSqlStringCommand(STR1)
                            cmd1.CommandTimeout = 100000000
                            respuesta1 = db.ExecuteNonQuery(cmd1, tx)
                        End If
                        ' Using the earlier example, STR1 holds five INSERTs and must report 5. A
                        ' mismatch skips the remaining batches and ends in the rollback below.
                        If respuesta1 = lineasPro + lineasGen Then
                            Dim respuesta2 As Integer = 0
                            If STR2 <> "" Then
                                cmd2 = db.GetSqlStringCommand(STR2)
                                cmd2.CommandTimeout = 100000000
                                respuesta2 = db.ExecuteNonQuery(cmd2, tx)
                            End If
                            ' The line discount batch runs only after the detail count has
                            ' matched, and the season batch only after this one has.
                            If respuesta2 = lineasLinea Then
                                Dim respuesta3 As Integer = 0
                                If STR3 <> "" Then
                                    cmd3 = db.GetSqlStringCommand(STR3)
                                    cmd3.CommandTimeout = 100000000
                                    respuesta3 = db.ExecuteNonQuery(cmd3, tx)
                                End If
                                If respuesta3 = lineasTemp Then
                                    ' The commit happens only when the header and all three counts
                                    ' have matched. It also releases the lock taken on
                                    ' cabecera_lista_precios.
                                    tx.Commit()
                                    Return True
                                End If
                            End If
                        End If
                    End If


                    ' Reached when the header count or any batch count did not match. The header
                    ' and any child rows already inserted are undone, and the caller gets False
                    ' instead of an exception.
                    tx.Rollback()
                    Return False

                Catch ex As Exception
                    ' On any exception the transaction is rolled back before the rethrow. Throw
                    ' without an argument keeps the original exception type and stack.
                    tx.Rollback()
                    Throw
                End Try
            End Using
        Catch ex As Exception
            ' Also rethrows unchanged any failure raised while opening the connection or beginning
            ' the transaction.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, so O'Neil
    ''' becomes O''Neil. Nothing and DBNull both convert to an empty string.
    ''' </summary>
    Private Shared Function TextoSql(ByVal valor As Object) As String
        Return Convert.ToString(valor).Replace("'", "''")
    End Function

    ''' <summary>
    ''' The invariant culture always writes a period as the decimal separator, so 12.5 stays "12.5"
    ''' even when the current culture uses a comma.
    ''' </summary>
    Private Shared Function NumeroSql(ByVal valor As Object) As String
        Return Convert.ToString(valor, System.Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
