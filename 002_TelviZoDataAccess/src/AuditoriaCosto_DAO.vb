Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Definiciones
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports SPM = TelviZo.BusinessEntities
Imports System.Configuration
Imports System.Data.SqlClient

Public Class AuditoriaCosto_DAO

#Region "Auditoria de Costo Query"

    ''' <summary>
    ''' Runs sp_GetProductoParaReprocesarCosto with the first eight characters of MiFecha's text for
    ''' each date, the idempresa app setting and the constant 8. Returns the first result table with
    ''' a 1-based "item" column added.
    ''' </summary>
    Public Shared Function GetProductoParaReprocesarCosto(ByVal desde As DateTime, ByVal hasta As DateTime, ByVal filtro As String) As DataTable
        Dim StrSQL As String
        Dim dsData As New DataSet
        Dim dtData As New DataTable
        Dim i As Integer
        StrSQL = "exec sp_GetProductoParaReprocesarCosto '" & Left(MiFecha(desde), 8) & "','" & Left(MiFecha(hasta), 8) & "' ," & ConfigurationManager.AppSettings("idempresa") & ", 8"

        Dim obj As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = obj.GetSqlStringCommand(StrSQL)

        Try
            ' CommandTimeout is in seconds, so this value lets the procedure run for as long as it
            ' needs.
            cmd.CommandTimeout = 100000000
            dsData = obj.ExecuteDataSet(cmd)


            ' Tables(0) throws if the procedure returns no result set. That error reaches the
            ' caller as a new Exception carrying only the message.
            dtData = dsData.Tables(0)

            ' A la columna se le asigna un valor autonumerico (item)
            If dtData.Columns.Contains("item") = False Then dtData.Columns.Add("item", GetType(Integer))
            ' If the procedure already returns an "item" column, its values are overwritten. For
            ' example, three rows are numbered 1, 2 and 3 in returned order.
            For Each Dr As DataRow In dtData.Rows
                i = i + 1
                Dr("item") = i
            Next
            ' AcceptChanges marks the rows Unchanged, so the added numbering is not treated as
            ' pending edits.
            dtData.AcceptChanges()

            Return dtData

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns every result set of sp_GetLogAuditoriaCostoEstadistica as one DataSet, using the
    ''' same date truncation and idempresa setting as GetProductoParaReprocesarCosto.
    ''' </summary>
    Public Shared Function GetLogAuditoriaCostoEstadistica(ByVal desde As DateTime, ByVal hasta As DateTime, ByVal filtro As String) As DataSet
        Dim StrSQL As String
        StrSQL = "exec sp_GetLogAuditoriaCostoEstadistica '" & Left(MiFecha(desde), 8) & "','" & Left(MiFecha(hasta), 8) & "' ," & ConfigurationManager.AppSettings("idempresa") & ""

        Dim obj As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = obj.GetSqlStringCommand(StrSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim dsData = obj.ExecuteDataSet(cmd)
            Return dsData

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function


    ''' <summary>
    ''' Calls sp_updlog_auditoria_costo. The five text fields are sent as parameters, with Nothing
    ''' becoming "". The three decimals are written into the SQL text, and the usuario_id app
    ''' setting is added as a quoted literal. Returns True on success and throws otherwise.
    ''' </summary>
    Public Shared Function Update_log_auditoria_costo(ByVal marca As String,
                                            ByVal categoria As String,
                                            ByVal linea As String,
                                            ByVal codigo_producto As String,
                                            ByVal almacen As String,
                                            ByVal min_costo_oc As Decimal,
                                            ByVal max_costo_oc As Decimal,
                                            ByVal costo_unit_kardex As Decimal) As Boolean
        Dim usuario_id As String = ConfigurationManager.AppSettings("usuario_id")
        Dim StrSQL As String
        StrSQL = "exec sp_updlog_auditoria_costo @marca,@categoria" &
                " ,@linea,@codigo_producto," &
                "@almacen," & min_costo_oc.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & max_costo_oc.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & costo_unit_kardex.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", '" & usuario_id & "'"

        Dim obj As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = obj.GetSqlStringCommand(StrSQL)
        obj.AddInParameter(cmd, "@marca", DbType.AnsiString, If(marca, ""))
        obj.AddInParameter(cmd, "@categoria", DbType.AnsiString, If(categoria, ""))
        obj.AddInParameter(cmd, "@linea", DbType.AnsiString, If(linea, ""))
        obj.AddInParameter(cmd, "@codigo_producto", DbType.AnsiString, If(codigo_producto, ""))
        obj.AddInParameter(cmd, "@almacen", DbType.AnsiString, If(almacen, ""))

        Try
            cmd.CommandTimeout = 100000000
            ' ExecuteDataSet is used only to run the procedure, and any rows it returns are
            ' discarded.
            obj.ExecuteDataSet(cmd)
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists detail rows from sp_GetProductoParaReprocesarCostoDet for one marca, categoria and
    ''' linea, numbered with "item" like GetProductoParaReprocesarCosto. InsertarAuditoriaSaldo
    ''' calls it to capture the state after reprocessing.
    ''' </summary>
    Public Shared Function Listar_Detalle(ByVal desde As DateTime, ByVal hasta As DateTime, ByVal marca As String, ByVal categoria As String, ByVal linea As String) As DataTable
        Dim StrSQL As String
        Dim dsData As New DataSet
        Dim dtData As New DataTable
        Dim i As Integer
        StrSQL = "exec sp_GetProductoParaReprocesarCostoDet '" & Left(MiFecha(desde), 8) & "','" & Left(MiFecha(hasta), 8) & "' ," & _
                                                                 "@marca,@categoria,@linea," & ConfigurationManager.AppSettings("idempresa") & ""
        Dim obj As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = obj.GetSqlStringCommand(StrSQL)
        obj.AddInParameter(cmd, "@marca", DbType.AnsiString, If(marca, ""))
        obj.AddInParameter(cmd, "@categoria", DbType.AnsiString, If(categoria, ""))
        obj.AddInParameter(cmd, "@linea", DbType.AnsiString, If(linea, ""))

        Try
            cmd.CommandTimeout = 100000000
            dsData = obj.ExecuteDataSet(cmd)

            dtData = dsData.Tables(0)

            ' A la columna se le asigna un valor autonumerico (item)
            If dtData.Columns.Contains("item") = False Then dtData.Columns.Add("item", GetType(Integer))
            For Each Dr As DataRow In dtData.Rows
                i = i + 1
                Dr("item") = i
            Next
            dtData.AcceptChanges()
            Return dtData
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Calls USP_ACTUALIZA_COSTOS_UNITARIOS_POR_PROD for one product and warehouse. Of the two
    ''' dates, only hasta is sent, truncated to its first eight characters.
    ''' </summary>
    Public Shared Function ActualizarCostosUnitarios(ByVal desde As DateTime, ByVal hasta As DateTime, ByVal codigo_producto As String, ByVal idalmacen As Integer) As Boolean
        Dim StrSQL As String
        StrSQL = "exec USP_ACTUALIZA_COSTOS_UNITARIOS_POR_PROD" & "  '" & Left(MiFecha(hasta), 8) & "',@codigo_producto ," & idalmacen & "," & ConfigurationManager.AppSettings("idempresa") & ""

        Dim obj As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = obj.GetSqlStringCommand(StrSQL)
        obj.AddInParameter(cmd, "@codigo_producto", DbType.AnsiString, If(codigo_producto, ""))

        Try
            cmd.CommandTimeout = 100000000
            obj.ExecuteDataSet(cmd)

            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Sends one SQL batch that computes the kardex cost with UFN_OBTIENE_COSTOKARDEX_NET for the
    ''' company, product, date and warehouse. A null result becomes 0. The batch then inserts a
    ''' productos_costos_detalle row if none exists for that key, or otherwise updates
    ''' COSTO_UNITARIO_MN.
    ''' </summary>
    Public Shared Function ActualizarCostosProductoDetalle(ByVal Fecha As DateTime, ByVal codigo_producto As String, ByVal idalmacen As Integer) As Boolean
        Dim StrSQL As String
        ' @costo is decimal(18,8), so the stored cost keeps up to eight decimal places. The vbTab
        ' characters further on are only whitespace inside the SQL.
        StrSQL = " declare @costo decimal(18,8)" + _
                 "    =isnull( dbo.UFN_OBTIENE_COSTOKARDEX_NET (" & ConfigurationManager.AppSettings("idempresa") & ",@codigo_producto," & _
                 "'" & Left(MiFecha(Fecha), 8) & "'," & idalmacen & "), 0) " & _
            " if not exists(select idempresa from productos_costos_detalle with(nolock) " &
                    " where codigo_producto = @codigo_producto" &
                     vbTab & vbTab & vbTab & vbTab & vbTab & " and idempresa=  " & ConfigurationManager.AppSettings("idempresa") & vbTab & vbTab & vbTab & vbTab & vbTab &
                    " and idalmacen= " & idalmacen & ") " & " begin" &
                 "    insert into " &
                "productos_costos_detalle(idalmacen, codigo_producto, idempresa, COSTO_UNITARIO_MN)" +
                "    values(" & idalmacen & ",@codigo_producto," & ConfigurationManager.AppSettings("idempresa") & ", @costo )" +
                " End " &
             " Else " &
                    "    begin" &
                "        update productos_costos_detalle" &
                "       set COSTO_UNITARIO_MN = @costo" +
                "        where " & " idempresa=  " & ConfigurationManager.AppSettings("idempresa") &
                "       and codigo_producto= @codigo_producto" &
                "       and idalmacen= " & idalmacen & "  " &
                "  end "

        Dim obj As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = obj.GetSqlStringCommand(StrSQL)
        ' One @codigo_producto parameter serves every place it appears in the batch: the function
        ' call, the existence check, the insert and the update.
        obj.AddInParameter(cmd, "@codigo_producto", DbType.AnsiString, If(codigo_producto, ""))

        Try
            cmd.CommandTimeout = 100000000
            obj.ExecuteDataSet(cmd)

            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Writes a before-and-after audit of product costs to log_auditoria_costo inside one
    ''' transaction. Optionally recalculates kardex for flagged products first, then bulk-inserts
    ''' the incoming rows as "Antes". It then re-reads the detail through Listar_Detalle, marks
    ''' corrected rows, and bulk-inserts them as "Despues" with ids continuing the same sequence.
    ''' dtProductos must already hold nro_proceso, idlog_auditoria_costo, flag_reprocesar, marca,
    ''' categoria, linea, codigo_producto and idalmacen columns.
    ''' </summary>
    Public Shared Function InsertarAuditoriaSaldo(ByVal dtProductos As DataTable,
                                            ByVal Fecha_Incio As Date,
                                            ByVal Fecha_Fin As Date,
                                            ByVal marca As String,
                                            ByVal categoria As String,
                                            ByVal linea As String,
                                            ByVal flag_automatico As String) As Boolean

        Dim obj As SqlDatabase = New SqlDatabase(General.Conexion())

        Try
            Dim StrSQL As String = ""
            Dim cmd As DbCommand
            Dim transaction As DbTransaction

            Using conection As DbConnection = obj.CreateConnection()
                conection.Open()
                transaction = conection.BeginTransaction()

                Try
                    ' EJECUTAR SP DE RECALCULO POR FECHA PARA LOS PRODUCTOS QUE SE REQUIERA

                    If flag_automatico = "S" Then

                        For Each oDr As DataRow In dtProductos.Select("flag_Reprocesar ='S'")
                            'Recalcular 
                            ConsultasStock_DAO.Kardex_Producto_Recalculo(oDr.Item("codigo_producto"), oDr.Item("idalmacen"), Fecha_Incio, Fecha_Fin)
                        Next
                    End If

                    'Obtener numeracion 
                    StrSQL = "SELECT isnull(max(idlog_auditoria_costo),0) FROM log_auditoria_costo WITH (UPDLOCK, HOLDLOCK) "
                    cmd = obj.GetSqlStringCommand(StrSQL)
                    cmd.CommandTimeout = 100000000
                    ' ExecuteScalar runs on the open transaction. Its Object result is converted
                    ' implicitly to Integer.
                    Dim nro As Integer = obj.ExecuteScalar(cmd, transaction)
                    cmd.Dispose()

                    'GUARDAR DATOS ANTES DEL INSERT
                    If dtProductos.Columns.Contains("flag_corregido") = False Then dtProductos.Columns.Add("flag_corregido", GetType(String))
                    If dtProductos.Columns.Contains("fecha_creacion") = False Then dtProductos.Columns.Add("fecha_creacion", GetType(Date))
                    If dtProductos.Columns.Contains("usuario_creacion") = False Then dtProductos.Columns.Add("usuario_creacion", GetType(String))
                    If dtProductos.Columns.Contains("TiempoProceso") = False Then dtProductos.Columns.Add("TiempoProceso", GetType(String))

                    Dim nro_proceso As Integer = 0
                    ' Today has no time part, so every "Antes" row gets the same creation date.
                    Dim fecha As Date = Today
                    For Each oDr As DataRow In dtProductos.Rows
                        ' Ids continue from the locked maximum. For example, a maximum of 40 gives
                        ' three "Antes" rows 41, 42 and 43.
                        nro += 1
                        ' nro_proceso is raised by one per row, so 2 becomes 3. A null value
                        ' cannot be parsed and throws, which rolls the whole transaction back.
                        nro_proceso = Integer.Parse(oDr.Item("nro_proceso"))
                        oDr.Item("nro_proceso") = nro_proceso + 1
                        oDr.Item("usuario_creacion") = ConfigurationManager.AppSettings("usuario_id")
                        oDr.Item("fecha_creacion") = fecha
                        oDr.Item("idlog_auditoria_costo") = nro
                        oDr.Item("TiempoProceso") = "Antes"
                    Next
                    dtProductos.AcceptChanges()

                    ' INSERTAR DATOS ANTERIORES AL POST PROCESO
                    Using bulkCopy = New SqlBulkCopy(conection, SqlBulkCopyOptions.Default, transaction)
                        ' Rows go to the server in batches of 1000, so 2500 rows are sent in three
                        ' batches, all still inside the outer transaction.
                        bulkCopy.BatchSize = 1000
                        bulkCopy.BulkCopyTimeout = 999999999
                        bulkCopy.DestinationTableName = "log_auditoria_costo"

                        bulkCopy.WriteToServer(dtProductos)

                    End Using

                    'POST PROCESO
                    Dim dtData As New DataTable

                    'Listar_prod_por_marca_categoria
                    dtData = Listar_Detalle(Fecha_Incio, Fecha_Fin, marca, categoria, linea)

                    'verificar el flag_corregido
                    'si en el inicial venia marcado flag_reprocesar = N, y se reprocesara automaticamente, significa que fue corregido por el sistema
                    If dtData.Columns.Contains("flag_corregido") = False Then dtData.Columns.Add("flag_corregido", GetType(String))
                    If dtData.Columns.Contains("fecha_creacion") = False Then dtData.Columns.Add("fecha_creacion", GetType(Date))
                    If dtData.Columns.Contains("usuario_creacion") = False Then dtData.Columns.Add("usuario_creacion", GetType(String))
                    If dtData.Columns.Contains("TiempoProceso") = False Then dtData.Columns.Add("TiempoProceso", GetType(String))

                    Dim flag_reprocesar As String = ""
                    For Each oDr As DataRow In dtData.Rows
                        flag_reprocesar = oDr.Item("flag_reprocesar")
                        ' Finds the "Antes" row with the same keys. Apostrophes are doubled so the
                        ' filter expression stays valid, so O'Neil is written as 'O''Neil'.
                        For Each oDr2 As DataRow In dtProductos.Select("marca ='" & oDr.Item("marca").ToString().Replace("'", "''") &
                                                                        "' and categoria ='" & oDr.Item("categoria").ToString().Replace("'", "''") &
                                                                        "' and linea ='" & oDr.Item("linea").ToString().Replace("'", "''") &
                                                                        "' and codigo_producto = '" & oDr.Item("codigo_producto").ToString().Replace("'", "''") &
                                                                        "' and idalmacen = '" & oDr.Item("idalmacen") & "'")

                            'si en el inicial venia marcado flag_reprocesar = N, y se reprocesara automaticamente, significa que fue corregido por el sistema
                            If flag_reprocesar = "N" And oDr2.Item("flag_reprocesar").ToString = "S" Then
                                oDr.Item("flag_corregido") = "S"
                            Else
                                oDr.Item("flag_corregido") = "N"
                            End If
                        Next

                    Next

                    ' The date is read again, so "Despues" rows carry the next day's date if the
                    ' process crosses midnight.
                    fecha = Today
                    For Each oDr As DataRow In dtData.Rows
                        ' nro continues from the last "Antes" id. With 41 to 43 used, two
                        ' "Despues" rows get 44 and 45.
                        nro += 1
                        oDr.Item("usuario_creacion") = ConfigurationManager.AppSettings("usuario_id")
                        oDr.Item("fecha_creacion") = fecha
                        oDr.Item("idlog_auditoria_costo") = nro
                        oDr.Item("TiempoProceso") = "Despues"
                    Next
                    dtData.AcceptChanges()


                    ' INSERTAR DATOS DE DESPUES DEL POST PROCESO
                    Using bulkCopy = New SqlBulkCopy(conection, SqlBulkCopyOptions.Default, transaction)
                        bulkCopy.BatchSize = 1000
                        bulkCopy.BulkCopyTimeout = 999999999
                        bulkCopy.DestinationTableName = "log_auditoria_costo"

                        bulkCopy.WriteToServer(dtData)
                    End Using

                    ' Committing makes both inserts visible together and releases the lock taken
                    ' on log_auditoria_costo.
                    transaction.Commit()
                    Return True
                Catch ex As Exception
                    ' Rollback discards both bulk copies, and the message is rethrown. The outer
                    ' Catch then wraps it once more.
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            ' This outer handler also catches failures to open the connection or start the
            ' transaction.
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region


End Class
