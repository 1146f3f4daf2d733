' Replaces one local price list with a copy of a list read from a central database. Actualiza
' opens a local connection and transaction and deletes the local list's movement, detail,
' line-discount and season-discount rows. It then reads the central list's detail, line-discount
' and season-discount rows, relabels them through AsignaCodigoLista, and bulk-copies them into the
' local tables on that same connection and transaction. Under one configuration, a follow-up
' statement strips the copied discounts before commit, and any failure rolls back the local work
' and rethrows only the message.
Imports System.Data.SqlServerCe
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient

Partial Public Class Lista_Precio_DAO

    ''' <summary>
    ''' Codigo_Lista is the local list that is deleted and rewritten, while Codigo_Lista_SC picks
    ''' the central list that is read. Every path that does not throw returns True, so callers learn
    ''' of failure only through an exception.
    ''' </summary>
    Public Shared Function Actualiza(Codigo_Lista As Integer, Codigo_Lista_SC As Integer) As Boolean

        ' The local database comes from General.Conexion and the central one from the
        ' conexion_central app setting. Both are filtered by the same codigo_empresa setting.
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim db_sc As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(System.Configuration.ConfigurationManager.AppSettings("conexion_central"))
        Dim sqlComando As System.Data.Common.DbCommand
        Dim sqlComando_Central As System.Data.Common.DbCommand
        Dim sSQL, sSQL_Central As String
        Dim dtDetalle As New DataTable
        Dim dtDescuentos As New DataTable
        Dim dtTemporada As New DataTable

        Try
            Using cnx As System.Data.Common.DbConnection = db.CreateConnection()
                cnx.Open()
                Dim tx As System.Data.Common.DbTransaction
                ' The transaction wraps the deletions, the three bulk copies and the optional
                ' follow-up statement. A failure anywhere, including in a central read, rolls it
                ' all back and leaves the previous local list in place.
                tx = cnx.BeginTransaction()

                Try

                    ' movimiento_lista_precios is emptied here but nothing is read from central to
                    ' refill it, so the list's movements are gone after each call.
                    sSQL = "DELETE FROM movimiento_lista_precios WHERE codigo_lista=@codigo_lista AND codigo_empresa=@codigo_empresa; " &
                        "DELETE FROM detalle_lista_precios WHERE codigo_lista=@codigo_lista AND codigo_empresa=@codigo_empresa; " &
                        "DELETE FROM lista_precios_descuentos_linea WHERE codigo_lista=@codigo_lista AND codigo_empresa=@codigo_empresa; " &
                        "DELETE FROM lista_precios_descuentos_temporada WHERE codigo_lista=@codigo_lista AND codigo_empresa=@codigo_empresa; "
                    sqlComando = db.GetSqlStringCommand(sSQL)
                    db.AddInParameter(sqlComando, "@codigo_lista", DbType.String, CStr(Codigo_Lista))
                    db.AddInParameter(sqlComando, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
                    sqlComando.CommandTimeout = 100000000
                    db.ExecuteNonQuery(sqlComando, tx)
                    ' Clearing sSQL matters because the check before commit runs a follow-up only
                    ' when sSQL is non-empty. Left set, this delete batch would run again after
                    ' the copy and remove the new rows.
                    sSQL = ""
                    sqlComando.Dispose()

                    sSQL_Central = "SELECT * FROM detalle_lista_precios WHERE codigo_lista=@codigo_lista AND codigo_empresa=@codigo_empresa "
                    sqlComando_Central = db_sc.GetSqlStringCommand(sSQL_Central)
                    ' Central reads use the central code and run outside the local transaction.
                    ' The rows read are given the local codigo_lista before they are copied.
                    db_sc.AddInParameter(sqlComando_Central, "@codigo_lista", DbType.String, CStr(Codigo_Lista_SC))
                    db_sc.AddInParameter(sqlComando_Central, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
                    sqlComando_Central.CommandTimeout = 100000000
                    ' SELECT * keeps the central column order. SqlBulkCopy with no column mappings
                    ' matches columns by position, so the local tables must have the same column
                    ' order as the central ones.
                    dtDetalle = db_sc.ExecuteDataSet(sqlComando_Central).Tables(0)
                    sSQL_Central = ""
                    sqlComando_Central.Dispose()

                    sSQL_Central = "SELECT * FROM lista_precios_descuentos_linea WHERE codigo_lista=@codigo_lista AND codigo_empresa=@codigo_empresa "
                    sqlComando_Central = db_sc.GetSqlStringCommand(sSQL_Central)
                    db_sc.AddInParameter(sqlComando_Central, "@codigo_lista", DbType.String, CStr(Codigo_Lista_SC))
                    db_sc.AddInParameter(sqlComando_Central, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
                    sqlComando_Central.CommandTimeout = 100000000
                    dtDescuentos = db_sc.ExecuteDataSet(sqlComando_Central).Tables(0)
                    sSQL_Central = ""
                    sqlComando_Central.Dispose()

                    sSQL_Central = "SELECT * FROM lista_precios_descuentos_temporada WHERE codigo_lista=@codigo_lista AND codigo_empresa=@codigo_empresa "
                    sqlComando_Central = db_sc.GetSqlStringCommand(sSQL_Central)
                    db_sc.AddInParameter(sqlComando_Central, "@codigo_lista", DbType.String, CStr(Codigo_Lista_SC))
                    db_sc.AddInParameter(sqlComando_Central, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
                    sqlComando_Central.CommandTimeout = 100000000
                    dtTemporada = db_sc.ExecuteDataSet(sqlComando_Central).Tables(0)

                    ' Relabeling must happen before the bulk copies, or the rows would land under
                    ' the central code instead of Codigo_Lista.
                    AsignaCodigoLista(dtDetalle, Codigo_Lista)
                    AsignaCodigoLista(dtDescuentos, Codigo_Lista)
                    AsignaCodigoLista(dtTemporada, Codigo_Lista)

                    ' Passing tx enlists the inserts in the local transaction, so a rollback also
                    ' removes them. With BatchSize 1000, 2500 rows go to the server as batches of
                    ' 1000, 1000 and 500.
                    Using bulkCopy As SqlBulkCopy = New SqlBulkCopy(cnx, SqlBulkCopyOptions.Default, tx)
                        bulkCopy.BatchSize = 1000
                        bulkCopy.BulkCopyTimeout = 999999999
                        bulkCopy.DestinationTableName = "DETALLE_LISTA_PRECIOS"
                        bulkCopy.WriteToServer(dtDetalle)
                    End Using

                    Using bulkCopy As SqlBulkCopy = New SqlBulkCopy(cnx, SqlBulkCopyOptions.Default, tx)
                        bulkCopy.BatchSize = 1000
                        bulkCopy.BulkCopyTimeout = 999999999
                        bulkCopy.DestinationTableName = "LISTA_PRECIOS_DESCUENTOS_LINEA"
                        bulkCopy.WriteToServer(dtDescuentos)
                    End Using

                    Using bulkCopy As SqlBulkCopy = New SqlBulkCopy(cnx, SqlBulkCopyOptions.Default, tx)
                        bulkCopy.BatchSize = 1000
                        bulkCopy.BulkCopyTimeout = 999999999
                        bulkCopy.DestinationTableName = "lista_precios_descuentos_temporada"
                        bulkCopy.WriteToServer(dtTemporada)
                    End Using

                    ' When both settings match, sSQL deletes the line and season discounts just
                    ' copied and sets porc_descuento_publico to 0.0 on the copied details.
                    ' Otherwise sSQL stays empty.
                    If System.Configuration.ConfigurationManager.AppSettings("credencial") = "MILAVAN" And System.Configuration.ConfigurationManager.AppSettings("codigo_almacen_central") = "17" Then
                        'MIENTRAS TANTO ---------------------------------------------------------

                        sSQL = "DELETE FROM lista_precios_descuentos_linea WHERE codigo_lista=@codigo_lista AND codigo_empresa=@codigo_empresa; " &
                        "DELETE FROM lista_precios_descuentos_temporada WHERE codigo_lista=@codigo_lista AND codigo_empresa=@codigo_empresa; " &
                        "UPDATE detalle_lista_precios SET porc_descuento_publico=0.0 WHERE codigo_lista=@codigo_lista AND codigo_empresa=@codigo_empresa "

                    End If

                    ' Both branches commit and return True, and they differ only in whether the
                    ' follow-up statement runs first.
                    If sSQL <> "" Then
                        sqlComando = db.GetSqlStringCommand(sSQL)
                        db.AddInParameter(sqlComando, "@codigo_lista", DbType.String, CStr(Codigo_Lista))
                        db.AddInParameter(sqlComando, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
                        sqlComando.CommandTimeout = 100000000
                        db.ExecuteNonQuery(sqlComando, tx)
                        tx.Commit()

                        Return True
                    Else
                        tx.Commit()
                        Return True
                    End If

                Catch ex As Exception
                    ' Rollback undoes the local deletes and inserts, while the central database
                    ' was only read.
                    tx.Rollback()
                    ' Callers receive a plain Exception with the original message and no inner
                    ' exception attached.
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            ' This outer handler also catches failures to open the connection or begin the
            ' transaction, and rewraps the message again.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' AsignaCodigoLista overwrites codigo_lista in every row, so central rows with code 12 become
    ''' rows for local list 3. An empty table is left unchanged, and a table with no codigo_lista
    ''' column makes the row indexer throw.
    ''' </summary>
    Private Shared Sub AsignaCodigoLista(dt As DataTable, Codigo_Lista As Integer)
        For Each row As DataRow In dt.Rows
            row("codigo_lista") = Codigo_Lista
        Next
    End Sub

End Class
