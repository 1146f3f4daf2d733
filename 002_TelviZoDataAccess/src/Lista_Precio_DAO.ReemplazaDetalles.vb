Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities.Definiciones
Imports System.Configuration
Imports System.Data.Common
Imports System.Data.SqlServerCe

Partial Public Class Lista_Precio_DAO

    ''' <summary>
    ''' Replaces every price-list detail, line discount and season discount of list Codigo_Lista for
    ''' the company in the codigo_empresa setting, all in one transaction. It deletes the old rows,
    ''' builds one INSERT batch per target table from the passed tables, and runs the batches in
    ''' order. It commits only if each batch reports the expected row count; otherwise it rolls back
    ''' and returns False. Any of the four tables may be Nothing or empty, in which case no rows are
    ''' written to that table. Errors roll back and are rethrown.
    ''' </summary>
    Public Shared Function Actualiza(ByVal Codigo_Lista As Integer, ByVal TablaPro As DataTable, ByVal TablaGen As DataTable, ByVal TablaLinea As DataTable, ByVal TablaTemp As DataTable) As Boolean

        ' Commands are built from this Database object but always executed with _tx, so they run
        ' on the connection opened below rather than on a new one.
        Dim _cn1 As Database = New SqlDatabase(General.Conexion)

        ' _cm1 to _cm3 are used twice: first for the deletes, then for the insert batches of the
        ' same tables. _cm0 only carries the extra batch built for one configuration.
        Dim _cm0, _cm1, _cm2, _cm3 As DbCommand

        ' Each string first holds a delete and is later reused to collect the INSERT batch for its
        ' table. SQLTempo1 is for detalle_lista_precios, SQLTempo2 for line discounts and
        ' SQLTempo3 for season discounts.
        Dim SQLTempo1 As String = ""
        Dim SQLTempo2 As String = ""
        Dim SQLTempo3 As String = ""
        Dim SQLTempo4 As String = ""

        ' Counters of rows queued per table: cantidad1 for product rows, cantidad2 for generic
        ' rows, cantidad3 for line rows and cantidad4 for season rows. They are compared with the
        ' affected-row counts returned later.
        Dim cantidad1 As Integer = 0
        Dim cantidad2 As Integer = 0
        Dim cantidad3 As Integer = 0
        Dim cantidad4 As Integer = 0

        ' One sequence is shared by product and generic rows, so both kinds get distinct numbers
        ' in detalle_lista_precios. With 3 product rows and 2 generic rows, products get 1 to 3
        ' and generics get 4 and 5.
        Dim secuencia As Integer = 1
        Try

            Using _cn As DbConnection = _cn1.CreateConnection
                _cn.Open()
                Dim _tx As DbTransaction = _cn.BeginTransaction

                Try

                    ' Movements and details of the list are removed in one batch. Both deletes are
                    ' filtered by list and company, so other lists and companies are not touched,
                    ' and nothing is visible to other sessions until the commit.
                    SQLTempo1 = "DELETE FROM movimiento_lista_precios WHERE codigo_lista='" & Codigo_Lista & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "'; " & _
                    "DELETE FROM detalle_lista_precios WHERE codigo_lista='" & Codigo_Lista & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "

                    _cm1 = _cn1.GetSqlStringCommand(SQLTempo1)
                    _cm1.CommandTimeout = 100000000
                    _cn1.ExecuteNonQuery(_cm1, _tx)

                    SQLTempo2 = "DELETE FROM lista_precios_descuentos_linea WHERE codigo_lista='" & Codigo_Lista & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "

                    _cm2 = _cn1.GetSqlStringCommand(SQLTempo2)
                    _cm2.CommandTimeout = 100000000
                    _cn1.ExecuteNonQuery(_cm2, _tx)

                    SQLTempo3 = "DELETE FROM lista_precios_descuentos_temporada WHERE codigo_lista='" & Codigo_Lista & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "

                    _cm3 = _cn1.GetSqlStringCommand(SQLTempo3)
                    _cm3.CommandTimeout = 100000000
                    _cn1.ExecuteNonQuery(_cm3, _tx)

                    ' The delete commands are disposed here, before their variables are pointed at
                    ' the insert commands.
                    _cm1.Dispose()
                    _cm2.Dispose()
                    _cm3.Dispose()

                    ' Clearing the strings is required because the loops below append to them.
                    ' Without it, the old DELETE text would run again ahead of the inserts.
                    SQLTempo1 = ""
                    SQLTempo2 = ""
                    SQLTempo3 = ""

                    Dim SQLTempo0 As String = ""

                    ' Each product row becomes one INSERT keyed by codigo_producto, with state
                    ' '01' and both fixed-discount flags set to 'N'. Creation date, user setting
                    ' and machine are added to each row.
                    If Not IsNothing(TablaPro) Then
                        For Each row1 As DataRow In TablaPro.Rows
                            cantidad1 = cantidad1 + 1
                            SQLTempo1 = SQLTempo1 & "INSERT INTO detalle_lista_precios (" & _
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
                    "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & Codigo_Lista & "'," & _
                    "'" & secuencia & "','" & TextoSql(row1("codigo")) & "'," & _
                    "'01','" & TextoSql(row1("flag_precio_editable")) & "','" & TextoSql(row1("flag_descuento_editable")) & "'," & _
                    "'" & NumeroSql(row1("precio_unitario")) & "'," & _
                    "'" & NumeroSql(row1("porc_descuento")) & "','" & TextoSql(row1("flag_oferta_distribuidor")) & "'," & _
                    "'" & NumeroSql(row1("precio_oferta_distribuidor")) & "'," & _
                    "'" & NumeroSql(row1("precio_unitario_me")) & "'," & _
                    "'" & NumeroSql(row1("precio_unitario_mn")) & "'," & _
                    "'" & NumeroSql(row1("precio_oferta_distribuidor_me")) & "'," & _
                    "'" & NumeroSql(row1("precio_publico")) & "'," & _
                    "'" & NumeroSql(row1("porc_descuento_publico")) & "','" & TextoSql(row1("flag_precio_oferta")) & "'," & _
                    "'" & NumeroSql(row1("precio_oferta")) & "'," & _
                    "'" & NumeroSql(row1("precio_publico_me")) & "'," & _
                    "'" & NumeroSql(row1("precio_oferta_me")) & "'," & _
                    "'N','N'," & _
                    "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'); "

                            secuencia = secuencia + 1

                        Next
                    End If

                    ' Generic rows go to the same detail table with the same columns, except that
                    ' the row's codigo fills codigo_generico instead of codigo_producto. secuencia
                    ' continues from where the product loop stopped.
                    If Not IsNothing(TablaGen) Then
                        For Each row1 As DataRow In TablaGen.Rows
                            cantidad2 = cantidad2 + 1
                            SQLTempo1 = SQLTempo1 & "INSERT INTO detalle_lista_precios (" & _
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
                    "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & Codigo_Lista & "'," & _
                    "'" & secuencia & "','" & TextoSql(row1("codigo")) & "'," & _
                    "'01','" & TextoSql(row1("flag_precio_editable")) & "','" & TextoSql(row1("flag_descuento_editable")) & "'," & _
                    "'" & NumeroSql(row1("precio_unitario")) & "'," & _
                    "'" & NumeroSql(row1("porc_descuento")) & "','" & TextoSql(row1("flag_oferta_distribuidor")) & "'," & _
                    "'" & NumeroSql(row1("precio_oferta_distribuidor")) & "'," & _
                    "'" & NumeroSql(row1("precio_unitario_me")) & "'," & _
                    "'" & NumeroSql(row1("precio_unitario_mn")) & "'," & _
                    "'" & NumeroSql(row1("precio_oferta_distribuidor_me")) & "'," & _
                    "'" & NumeroSql(row1("precio_publico")) & "'," & _
                    "'" & NumeroSql(row1("porc_descuento_publico")) & "','" & TextoSql(row1("flag_precio_oferta")) & "'," & _
                    "'" & NumeroSql(row1("precio_oferta")) & "'," & _
                    "'" & NumeroSql(row1("precio_publico_me")) & "'," & _
                    "'" & NumeroSql(row1("precio_oferta_me")) & "'," & _
                    "'N','N'," & _
                    "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'); "

                            secuencia = secuencia + 1

                        Next
                    End If

                    ' Only the category, line and the two discount percentages come from each row.
                    ' Company, list and creation data are filled in the same way as for details.
                    If Not IsNothing(TablaLinea) Then
                        For Each row2 As DataRow In TablaLinea.Rows
                            cantidad3 = cantidad3 + 1
                            SQLTempo2 = SQLTempo2 & "INSERT INTO lista_precios_descuentos_linea (" & _
                            "codigo_empresa,codigo_lista," & _
                            "codigo_categoria,codigo_linea," & _
                            "porc_descuento,porc_descuento_publico," & _
                            "fecha_creacion,usuario_creacion,maquina_creacion) " & _
                    "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & Codigo_Lista & "'," & _
                    "'" & TextoSql(row2("codigo_categoria")) & "','" & TextoSql(row2("codigo_linea")) & "'," & _
                    "'" & NumeroSql(row2("porc_descuento")) & "','" & NumeroSql(row2("porc_descuento_publico")) & "'," & _
                    "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'); "
                        Next
                    End If

                    ' Season rows carry only codigotemporada, and no creation data is stored for
                    ' them.
                    If Not IsNothing(TablaTemp) Then
                        For Each row3 As DataRow In TablaTemp.Rows
                            cantidad4 = cantidad4 + 1
                            SQLTempo3 = SQLTempo3 & "INSERT INTO lista_precios_descuentos_temporada (" & _
                            "codigo_empresa,codigo_lista," & _
                            "codigotemporada) " & _
                    "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & Codigo_Lista & "'," & _
                    "'" & TextoSql(row3("codigotemporada")) & "'); "
                        Next
                    End If

                    ' Only when both configuration values equal the compared literals is an extra
                    ' batch prepared. It deletes the line and season discounts just inserted and
                    ' sets porc_descuento_publico to 0 on every detail row of the list. It runs
                    ' last, after the checks below, so in that configuration the list ends with no
                    ' line or season discounts.
                    If ConfigurationManager.AppSettings("credencial") = "MILAVAN" And ConfigurationManager.AppSettings("codigo_almacen_central") = "17" Then
                        SQLTempo0 = "DELETE FROM lista_precios_descuentos_linea WHERE codigo_lista='" & Codigo_Lista & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "'; " & _
                                    "DELETE FROM lista_precios_descuentos_temporada WHERE codigo_lista='" & Codigo_Lista & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "'; " & _
                                    "UPDATE detalle_lista_precios SET porc_descuento_publico=0.0 WHERE codigo_lista='" & Codigo_Lista & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
                    End If

                    Dim intcantidad1 As Integer = 0
                    ' When no detail rows were queued, the batch is skipped and intcantidad1 stays
                    ' 0. That still passes the check below, since 0 >= 0 + 0.
                    If SQLTempo1 <> "" Then
                        _cm1 = _cn1.GetSqlStringCommand(SQLTempo1)
                        _cm1.CommandTimeout = 100000000
                        intcantidad1 = _cn1.ExecuteNonQuery(_cm1, _tx)
                    End If

                    ' The detail batch must affect at least as many rows as the product and
                    ' generic rows queued. With 3 and 2 rows, a result of 5 or more continues,
                    ' while 4 falls through to the rollback.
                    If intcantidad1 >= (cantidad1 + cantidad2) Then

                        Dim intcantidad2 As Integer = 0
                        If SQLTempo2 <> "" Then
                            _cm2 = _cn1.GetSqlStringCommand(SQLTempo2)
                            _cm2.CommandTimeout = 100000000
                            intcantidad2 = _cn1.ExecuteNonQuery(_cm2, _tx)
                        End If

                        ' Unlike the detail check, line discounts need an exact match. A Nothing
                        ' or empty TablaLinea gives 0 = 0 and continues.
                        If intcantidad2 = cantidad3 Then
                            Dim intcantidad3 As Integer = 0
                            If SQLTempo3 <> "" Then
                                _cm3 = _cn1.GetSqlStringCommand(SQLTempo3)
                                _cm3.CommandTimeout = 100000000
                                intcantidad3 = _cn1.ExecuteNonQuery(_cm3, _tx)
                            End If

                            ' Season discounts also need an exact match before anything is
                            ' committed.
                            If intcantidad3 = cantidad4 Then
                                ' The extra batch's row count is not checked. Only an exception
                                ' from it prevents the commit.
                                If SQLTempo0 <> "" Then
                                    _cm0 = _cn1.GetSqlStringCommand(SQLTempo0)
                                    _cm0.CommandTimeout = 100000000
                                    _cn1.ExecuteNonQuery(_cm0, _tx)
                                    _tx.Commit()
                                    Return True
                                Else
                                    _tx.Commit()
                                    Return True
                                End If
                            End If
                        End If
                    End If

                    ' Reached when any count check fails. All deletes and inserts done so far are
                    ' undone, and the caller gets False instead of an exception.
                    _tx.Rollback()
                    Return False

                Catch ex As Exception
                    ' The transaction is rolled back before rethrowing. The new exception keeps
                    ' only the message, not the original type or stack trace, and the outer
                    ' handler wraps it once more.
                    _tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            'solo para produccion
            Throw New Exception(ex.Message)
        End Try

    End Function


End Class
